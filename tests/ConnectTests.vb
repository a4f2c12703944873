''' <summary>
''' Runs the add-in through load, host-shutdown unload and a second load against one test VBE.
''' OnConnection must build one control on the "Code VB6" bar per top-level element of toolbar.xml,
''' write the preferences file and host the explorer in a window. OnDisconnection must remove that
''' bar. A fresh Connect loaded afterwards must show exactly one visible explorer, whose tree picks
''' up a class module added later.
''' </summary>
Public Class ConnectTests
    <Fact>
    Public Sub LoadBuildsTheBarAndExplorerUnloadRemovesThemAndALoadAgainBuildsThemAnew()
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

        ' Loaded again, as the Add-In Manager does: one explorer window, whose tree follows the IDE.
        addIn = New Connect()
        addIn.OnConnection(vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)
        ' Single fails if the second load leaves two visible explorer windows, such as one left
        ' over from the first load.
        Dim shown = vbe.Windows.Cast(Of Window)().Where(Function(w) w.Visible AndAlso TypeOf w.HostedObject Is UserControlHost).Single()
        Dim tree = CType(shown.HostedObject, Control).Controls.OfType(Of ControlCodeExplorer)().Single().tvCodeExplorer
        vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
        Dim limit = Date.Now.AddSeconds(3)
        ' The tree fills in while messages are pumped, so this waits up to three seconds for the
        ' node keyed "Project1.:.Class1"; the assertion after unload fails if the node never came.
        While Not tree.Nodes.Find("Project1.:.Class1", True).Any() AndAlso Date.Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_HostShutdown, Nothing)
        Assert.True(tree.Nodes.Find("Project1.:.Class1", True).Any())
    End Sub
End Class
