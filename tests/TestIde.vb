Imports VBIDE

''' <summary>
''' Builds an IDE with one project through the VBIDE stand-in and joins fenrodex to it the way the
''' IDE does at start-up (OnConnection in Startup mode sets the IDE without building the toolbar).
''' </summary>
Friend Module TestIde
    Friend Function Open(code As String, Optional type As vbext_ComponentType = vbext_ComponentType.vbext_ct_StdModule) As VBE
        Dim vbe As New VBE()
        Dim component As VBComponent = vbe.VBProjects.Add().VBComponents.Add(type)
        component.CodeModule.InsertLines(1, code)
        component.Activate()
        Dim addIn As IDTExtensibility = New Connect()
        addIn.OnConnection(vbe, vbext_ConnectMode.vbext_cm_Startup, New AddIn(), Nothing)
        Return vbe
    End Function

    ''' <summary>Places the caret at a 1-based line and column and refreshes the code context.</summary>
    Friend Sub Caret(vbe As VBE, line As Integer, column As Integer)
        vbe.ActiveCodePane.SetSelection(line, column, line, column)
        CodeContext.CodeContext.Refresh()
    End Sub

    Friend Function Text(vbe As VBE) As String
        Dim module1 As CodeModule = vbe.ActiveCodePane.CodeModule
        Return module1.Lines(1, module1.CountOfLines)
    End Function
End Module
