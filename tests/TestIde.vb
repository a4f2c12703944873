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
        ' A toolbar unloaded by an earlier test leaves the menus stopped; a new toolbar clears it.
        AppToolbar.Terminated = False
        Return vbe
    End Function

    Private _dataLoaded As Boolean

    ''' <summary>
    ''' Opens a module as Open does and loads the data that start-up loads (data files, prefixes,
    ''' default instances, preferences), for the actions that read them.
    ''' </summary>
    Friend Function OpenWithData(code As String, Optional type As vbext_ComponentType = vbext_ComponentType.vbext_ct_StdModule) As VBE
        If Not _dataLoaded Then
            Helper.TestFiles()
            Helper.GetPrefixes()
            Helper.GetDefaultInstances()
            Preferences.Initialize()
            _dataLoaded = True
        End If
        Return Open(code, type)
    End Function

    ''' <summary>
    ''' Builds a popup from its toolbar XML under a top-level menu as the toolbar does, opens it, and
    ''' runs the action of its item with the given caption, as a click does once the licence gate
    ''' lets it through. Returns the action. With reflect, the popup's DropDownOpening handler runs
    ''' too, which adds the *.vb6 files and *.bas procedures of its fragment folder.
    ''' </summary>
    Friend Function Click(popupXml As String, caption As String, Optional reflect As Boolean = False) As Object
        Dim menu As New CommandBarButtonMenu() With {.MenuStrip = New ContextMenuStrip()}
        Dim popup = CType(New CommandBarControl(Xml.Linq.XElement.Parse(popupXml), menu).Inherited, CommandBarPopup)
        popup.ParseControls(Nothing)
        If reflect Then GetType(CommandBarPopup).GetMethod("MenuItem_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(popup, {Nothing, EventArgs.Empty})
        Return Execute(popup.Controls.First(Function(c) c.Caption = caption))
    End Function

    ''' <summary>Runs the action of a menu item's control, as a click does once the licence gate lets
    ''' it through. Returns the action.</summary>
    Friend Function Execute(control As CommandBarControl) As Object
        Dim action As Object = CType(control.Inherited, CommandBarButton).Inherited
        action.GetType().InvokeMember("Execute", Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod, Nothing, action, Nothing)
        Return action
    End Function

    ''' <summary>Places the caret at a 1-based line and column and refreshes the code context.</summary>
    Friend Sub Caret(vbe As VBE, line As Integer, column As Integer)
        vbe.ActiveCodePane.SetSelection(line, column, line, column)
        CodeContext.CodeContext.Refresh()
    End Sub

    ''' <summary>Selects from a 1-based line and column to another and refreshes the code context.</summary>
    Friend Sub Selection(vbe As VBE, startLine As Integer, startColumn As Integer, endLine As Integer, endColumn As Integer)
        vbe.ActiveCodePane.SetSelection(startLine, startColumn, endLine, endColumn)
        CodeContext.CodeContext.Refresh()
    End Sub

    Friend Function Text(vbe As VBE) As String
        Dim module1 As CodeModule = vbe.ActiveCodePane.CodeModule
        Return module1.Lines(1, module1.CountOfLines)
    End Function
End Module
