' The host's part of loading fenrodex: an IDE with the given modules, the add-in connected, the main window run, the add-in unloaded.

Module Program
    Sub Main(args As String())
        Dim files = If(args.Length > 0, args, {"sample/Module1.bas", "sample/Class1.cls"}.Select(Function(f) Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f)).ToArray())
        Dim vbe As New VBE()
        Dim project = vbe.VBProjects.Add()
        For Each f In files
            project.VBComponents.Import(f)
        Next
        If project.VBComponents.Count > 0 Then project.VBComponents.Item(1).CodeModule.CodePane.Show()
        ' The window comes first, so that the IDE's thread has its message loop when the add-in joins.
        Dim window As New IdeWindow(vbe)
        Dim addIn As IDTExtensibility = New fenrodex.Connect()
        addIn.OnConnection(vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)
        Application.Run(window)
        addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_HostShutdown, Nothing)
    End Sub
End Module
