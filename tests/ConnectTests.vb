Imports System.Windows.Forms
Imports System.Xml.Linq
Imports VBIDE

Public Class ConnectTests
    <Fact>
    Public Sub LoadBuildsTheBarAndExplorerAndUnloadRemovesTheBar()
        fenrodex.My.MySettings.Default("UpdateSite") = Path.GetTempPath()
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

    <Fact>
    Public Sub ReloadedAddInOpensItsMenusWithTheirItems()
        fenrodex.My.MySettings.Default("UpdateSite") = Path.GetTempPath()
        Dim vbe = TestIde.Open("Option Explicit")
        Dim lastMenu = XDocument.Load(AppSettings.AppToolbarFile).Root.Elements("CommandBarPopup").Last()
        Dim addIn As IDTExtensibility = New Connect()
        For Each pass In {1, 2}
            addIn.OnConnection(vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)
            AppToolbar.Menu.Button.Execute()
            Assert.Equal(lastMenu.Elements().Count(Function(e) Not e.Name.LocalName.EndsWith("Ifs")), AppToolbar.Menu.MenuStrip.Items.OfType(Of ToolStripMenuItem)().Count())
            AppToolbar.Menu.MenuStrip.Close()
            addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_UserClosed, Nothing)
        Next
    End Sub
End Class
