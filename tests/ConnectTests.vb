Public Class ConnectTests
    <Fact>
    Public Sub LoadBuildsTheBarAndExplorerAndUnloadRemovesTheBar()
        fenrodex.My.MySettings.Default("UpdateSite") = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Dim vbe As New VBE()
        vbe.VBProjects.Add().VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule).Activate()
        Dim addIn As IDTExtensibility = New Connect()
        addIn.OnConnection(vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)

        Dim menus = XDocument.Load(Path.Combine(AppSettings.AppPath, "toolbar.xml")).Root.Elements().Count()
        Assert.Equal(menus, vbe.CommandBars("Code VB6").Controls.Count)
        Assert.True(File.Exists(AppSettings.AppPreferencesFile))
        Assert.Contains(vbe.Windows.Cast(Of Window)(), Function(w) TypeOf w.HostedObject Is UserControlHost)

        addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_HostShutdown, Nothing)
        Assert.DoesNotContain(vbe.CommandBars.Cast(Of Office.CommandBar)(), Function(b) b.Name = "Code VB6")
    End Sub
End Class
