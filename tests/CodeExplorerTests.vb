''' <summary>
''' The Code Explorer on the sample project (stubs/sample: Class1, Module1), created as start-up
''' does (Connect.CodeExplorerToolWindowCreate) and its tool window shown in a form, so that its
''' timer ticks on this thread while the message loop runs.
''' </summary>
Public Class CodeExplorerTests
    Implements IDisposable

    Private ReadOnly _vbe As VBE
    Private ReadOnly _explorer As ControlCodeExplorer
    ''' <summary>
    ''' Hosts the tool window's control so that it is created and shown, which gives its nodes real
    ''' bounds for the clicks and drags below.
    ''' </summary>
    Private ReadOnly _form As New Form() With {.Size = New Drawing.Size(300, 600)}
    ''' <summary>
    ''' Polled by Answer every 100 ms, and it keeps ticking while a modal dialog runs its own
    ''' message loop.
    ''' </summary>
    Private ReadOnly _answer As New Timer() With {.Interval = 100}
    Private ReadOnly _addIn As IDTExtensibility

    Public Sub New()
        _vbe = TestIde.OpenWithData("")
        Dim components = _vbe.ActiveVBProject.VBComponents
        ' Drops the first component of the fresh project, so that only the two imported sample
        ' components remain.
        components.Remove(components.Item(1))
        For Each file In {"Class1.cls", "Module1.bas"}
            ' The sample files are found four folders above the test output directory.
            components.Import(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "sample", file))
        Next
        ' Makes Module1's pane the active one, which Selection, Insert and the caret tests rely
        ' on.
        components.Item("Module1").Activate()
        Dim addIn As New Connect()
        _addIn = addIn
        ' Calls the private start-up method through reflection, so the explorer and its tool
        ' window are built as the add-in builds them.
        GetType(Connect).GetMethod("CodeExplorerToolWindowCreate", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(addIn, Nothing)
        _explorer = addIn.CodeExplorer
        _form.Controls.Add(CType(Connect.CodeExplorerToolWindow.HostedObject, Control))
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' One test turns the Code Explorer preference off and writes it to the preferences file,
        ' so it is set back to shown before the add-in is disconnected.
        Preferences.SetPreference(Preferences.ShowCodeExplorer, "-1")
        _answer.Dispose()
        _form.Dispose()
        _addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_HostShutdown, Nothing)
    End Sub

    ''' <summary>Runs the message loop until the condition holds (at most 3 seconds); returns it.</summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        ' DoEvents lets the explorer's timer and queued messages run on this thread. The final
        ' check makes a timeout return False, which the caption test asserts to show that a node
        ' stayed for the full three seconds.
        Dim until = Now.AddSeconds(3)
        While Not condition() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>The node of a component ("Module1") or of its procedure ("Module1.:.Main") in
    ''' Project1; a procedure's module is expanded first, as a click on its plus sign does.</summary>
    Private Function Node(key As String, Optional project As String = "Project1") As TreeNode
        ' Tree keys join names with ".:.". For "Module1.:.Main", Split gives "Module1", so the
        ' module key is "Project1.:.Module1" and the procedure key is "Project1.:.Module1.:.Main".
        ' Single fails the test when a key is missing or repeated.
        Dim moduleNode = _explorer.tvCodeExplorer.Nodes.Find(project & ".:." & key.Split("."c)(0), True).Single()
        If Not key.Contains(".:.") Then Return moduleNode
        ' The module is expanded before its procedure is looked up, so that the procedure nodes
        ' are present.
        If Not moduleNode.IsExpanded Then moduleNode.Expand()
        Return _explorer.tvCodeExplorer.Nodes.Find(project & ".:." & key, True).Single()
    End Function

    Private Shared Function Texts(node As TreeNode) As String()
        Return node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text.Trim()).ToArray()
    End Function

    Private Function Code(name As String, Optional project As Integer = 1) As String
        Dim m = _vbe.VBProjects.Item(project).VBComponents.Item(name).CodeModule
        Return m.Lines(1, m.CountOfLines)
    End Function

    ''' <summary>The active pane's module and selection: "Module1 21,1-30,13".</summary>
    Private Function Selection() As String
        Dim sl, sc, el, ec As Integer
        ' GetSelection fills the four variables by reference with the start line, start column,
        ' end line and end column.
        _vbe.ActiveCodePane.GetSelection(sl, sc, el, ec)
        Return _vbe.ActiveCodePane.CodeModule.Name & " " & sl & "," & sc & "-" & el & "," & ec
    End Function

    Private Sub Raise(name As String, e As EventArgs)
        ' Calls TreeView's protected On<name> method by reflection, so the explorer's handlers run
        ' at once, as though the control itself raised the event.
        GetType(TreeView).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_explorer.tvCodeExplorer, {e})
    End Sub

    ''' <summary>
    ''' Right-clicks a node in Mono's order: MouseDown, MouseClick, then MouseUp, in which Mono's
    ''' tree raises NodeMouseClick before the MouseUp handlers. This builds and shows the explorer's
    ''' popup; then its visible, enabled item with this caption is clicked: the shown menu closes, as
    ''' a click does under Mono, and the item's control is executed, as the menu item does.
    ''' </summary>
    Private Sub RightClick(key As String, caption As String)
        Dim target = Node(key)
        ' The point lies two pixels inside the node's bounds, so the handlers' hit testing finds
        ' this node.
        Dim e As New MouseEventArgs(MouseButtons.Right, 1, target.Bounds.X + 2, target.Bounds.Y + 2, 0)
        Raise("MouseDown", e)
        Raise("MouseClick", e)
        Raise("MouseUp", e)
        ' Searches the top-level items plus the items of visible submenus, one level deep. The &
        ' is dropped from captions because it marks the access key, and First fails the test if no
        ' matching item is visible and enabled.
        Dim items = _vbe.CommandBars("CodeExplorerPopUp").Controls.Cast(Of Office.CommandBarControl)().ToList()
        items.AddRange(items.OfType(Of Office.CommandBarPopup)().Where(Function(p) p.Visible).SelectMany(Function(p) p.Controls.Cast(Of Office.CommandBarControl)()))
        Dim item = items.First(Function(c) c.Visible AndAlso c.Enabled AndAlso c.Caption.Replace("&", "") = caption)
        ' Closes the popup that the click sequence showed, before the item runs.
        GetType(ToolStripManager).GetMethod("FireAppClicked", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        item.Execute()
    End Sub

    ''' <summary>Answers the next modal dialog from a timer: types the file name, if any, into a
    ''' file dialog, then presses the button with this text.</summary>
    Private Sub Answer(button As String, Optional fileName As String = Nothing)
        Dim handler As EventHandler = Nothing
        handler = Sub()
                      ' Ticks can come before the dialog exists, so the handler waits for a modal
                      ' form and leaves the timer running until one is found.
                      Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                      If dialog Is Nothing Then Return
                      ' The handler stops and unhooks itself before clicking, so later ticks
                      ' cannot answer this dialog twice or answer a later one. Each call answers
                      ' one dialog.
                      _answer.Stop()
                      RemoveHandler _answer.Tick, handler
                      ' The file-name box is taken to be the combo box of exactly the ComboBox
                      ' type with DropDown style, which leaves derived combo types and drop-down
                      ' lists aside.
                      If fileName IsNot Nothing Then dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                      dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
                  End Sub
        ' Must be called before the action that opens the dialog, because ShowDialog blocks the
        ' test thread until the timer answers.
        AddHandler _answer.Tick, handler
        _answer.Start()
    End Sub

    ''' <summary>
    ''' Drags a node onto another as WinForms raises it on the tree, which it does only when the
    ''' tree allows drops: DragOver with the mouse on the target, then DragDrop with the effect
    ''' DragOver chose. A left-button drag allows copy and move.
    ''' </summary>
    Private Sub Drag(source As TreeNode, target As TreeNode)
        ' Without AllowDrop no event is raised, and the assertions that follow then see unchanged
        ' code.
        If Not _explorer.tvCodeExplorer.AllowDrop Then Return
        Dim at = _explorer.tvCodeExplorer.PointToScreen(New Drawing.Point(target.Bounds.X + 2, target.Bounds.Y + 2))
        ' The node itself is the dragged data. Key state 1 is the left button, the allowed effects
        ' are copy and move, and the effect starts at None for DragOver to set.
        Dim e As New DragEventArgs(New DataObject(source), 1, at.X, at.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
        Raise("DragEnter", e)
        Raise("DragOver", e)
        Raise("DragDrop", e)
    End Sub

    <Fact>
    Public Sub TreeListsTheProjectsComponentsByTypeAndProceduresOnExpanding()
        ' Exactly one project node exists, holding one group per component type present.
        Dim project = _explorer.tvCodeExplorer.Nodes.Cast(Of TreeNode)().Single()
        Assert.Equal("Project1", project.Text.Trim())
        Assert.Equal({"Class Modules", "Modules"}, Texts(project))
        Assert.Equal({"Class1"}, Texts(project.Nodes(0)))
        Assert.Equal({"(Declarations)"}, Texts(Node("Class1")))
        ' Expanding Class1 through one of its procedures lists the declarations first, then the
        ' procedures, with properties labelled by their kind.
        Assert.Equal({"(Declarations)", "Increment", "Name (Property Get)", "Name (Property Let)"}, Texts(Node("Class1.:.Increment").Parent))
    End Sub

    <Fact>
    Public Sub ContextMenuSelectSelectsTheWholeProcedure()
        RightClick("Module1.:.Greeting", "Select")
        Assert.Equal("Module1 21,1-30,13", Selection())
    End Sub

    <Fact>
    Public Sub DraggingAProcedureOntoAnotherModuleMovesItWithinTheProject()
        Drag(Node("Module1.:.ShowMessage"), Node("Class1"))
        Assert.EndsWith("End Function" & vbCrLf & vbCrLf & "Private Sub ShowMessage(ByVal message As String)" & vbCrLf & "    MsgBox message, vbInformation, ""Module1""" & vbCrLf & "End Sub", Code("Class1"))
        Assert.DoesNotContain("ShowMessage(ByVal", Code("Module1"))
        Assert.Equal("Class1 20,1-20,1", Selection())
    End Sub

    <Fact>
    Public Sub TreeFollowsAddedAndRemovedModulesAndTheCaretsProcedure()
        ' Puts the caret inside Greeting. The tree follows the caret on a timer, hence WaitFor.
        _vbe.ActiveCodePane.SetSelection(25, 5, 25, 5)
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.SelectedNode IsNot Nothing AndAlso _explorer.tvCodeExplorer.SelectedNode.Text = "Greeting"))
        Assert.Equal({"(Declarations)", "Greeting", "Main", "ShowMessage"}, Texts(Node("Module1")))
        Dim components = _vbe.ActiveVBProject.VBComponents
        components.Add(vbext_ComponentType.vbext_ct_VBForm)
        components.Remove(components.Item("Class1"))
        ' Removing the only class module drops the Class Modules group, and adding a form creates
        ' a Forms group after Modules.
        Assert.True(WaitFor(Function() Texts(_explorer.tvCodeExplorer.Nodes(0)).SequenceEqual({"Modules", "Forms"})))
        Assert.Equal({"Form1"}, Texts(_explorer.tvCodeExplorer.Nodes(0).Nodes(1)))
    End Sub

    <Fact>
    Public Sub DoubleClickShowsAModuleAProcedureAndTheDeclarations()
        Raise("NodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(Node("Class1"), MouseButtons.Left, 2, 0, 0))
        Assert.Equal("Class1 1,1-1,1", Selection())
        Raise("NodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(Node("Class1.:.Name (Property Let)"), MouseButtons.Left, 2, 0, 0))
        Assert.Equal("Class1 11,1-11,1", Selection())
        Raise("NodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(Node("Module1.:.(Declarations)"), MouseButtons.Left, 2, 0, 0))
        Assert.Equal("Module1 1,1-1,1", Selection())
    End Sub

    <Fact>
    Public Sub ViewCodeGoToViewObjectAndPropertiesShowTheirWindows()
        ' View Code and Go to only place a caret, and Properties activates the properties window.
        ' View Object needs a form, which appears in the tree only after a refresh.
        RightClick("Class1", "View Code")
        Assert.Equal("Class1 1,1-1,1", Selection())
        RightClick("Module1.:.ShowMessage", "Go to")
        Assert.Equal("Module1 32,1-32,1", Selection())
        RightClick("Module1", "Module1 Properties")
        Assert.Equal(vbext_WindowType.vbext_wt_PropertyWindow, _vbe.ActiveWindow.Type)
        _vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_VBForm)
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes.Find("Project1.:.Form1", True).Any()))
        RightClick("Form1", "View Object")
        Assert.Equal("Project1 - Form1 (Form)", _vbe.ActiveWindow.Caption)
    End Sub

    <Fact>
    Public Sub CommentAndRemoveChangeTheCodeAndRemovingAProcedureAsksFirst()
        ' Commenting prefixes each line, including the blank line that parted ShowMessage from the
        ' function above it, and the commented procedure leaves the tree.
        RightClick("Module1.:.ShowMessage", "Comment ShowMessage")
        Assert.EndsWith("End Function" & vbCrLf & "'" & vbCrLf & "'Private Sub ShowMessage(ByVal message As String)" & vbCrLf & "'    MsgBox message, vbInformation, ""Module1""" & vbCrLf & "'End Sub", Code("Module1"))
        Assert.Equal({"(Declarations)", "Greeting", "Main"}, Texts(Node("Module1")))
        Dim before = Code("Module1")
        ' Removing a procedure asks first in a modal dialog, so the answer is queued before the
        ' click. Cancel leaves the module as it was.
        Answer("Cancel")
        RightClick("Module1.:.Main", "Remove Main")
        Assert.Equal(before, Code("Module1"))
        Answer("OK")
        RightClick("Module1.:.Main", "Remove Main")
        ' After the removal, Greeting's leading comment directly follows the declarations, so
        ' Main's own comment went with Main.
        Assert.StartsWith("' Sample standard module: a greeting built from a list of names." & vbCrLf & "Option Explicit" & vbCrLf & vbCrLf & "Private Const Separator As String = "", """ & vbCrLf & "Private mCount As Long" & vbCrLf & "Public Names As Collection" & vbCrLf & vbCrLf & "' Joins", Code("Module1"))
        Assert.Equal({"(Declarations)", "Greeting"}, Texts(Node("Module1")))
        RightClick("Class1", "Remove Class1...")
        Assert.DoesNotContain(_vbe.ActiveVBProject.VBComponents.Cast(Of VBComponent)(), Function(c) c.Name = "Class1")
    End Sub

    <Fact>
    Public Sub LineNumbersAreAddedAndRemovedInTheProceduresModule()
        ' Another module is active, yet the line numbers go into the module that holds Main.
        _vbe.ActiveVBProject.VBComponents.Item("Class1").Activate()
        RightClick("Module1.:.Main", "Add Line Numbers")
        Dim lines = Code("Module1").Split({vbCrLf}, StringSplitOptions.None)
        Assert.Matches("^\d+ +Set Names = New Collection$", lines(10))
        Assert.Equal("    Dim message As String", lines(9))
        Assert.Equal("    Dim item As Variant", lines(21))
        RightClick("Module1.:.Main", "Remove Line Numbers")
        lines = Code("Module1").Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("Set Names = New Collection", lines(10).Trim())
        Assert.DoesNotContain(lines, Function(l) l.Length > 0 AndAlso Char.IsDigit(l(0)))
    End Sub

    <Fact>
    Public Sub PrintAndPrintAsHtmlShowTheProcedure()
        Dim printed = False
        ' The handler records that Print... clicked the command bar control found with Id 4.
        AddHandler _vbe.CommandBars.FindControl(Id:=4).Click, Sub() printed = True
        RightClick("Module1.:.Greeting", "Print...")
        Assert.True(printed)
        ' Print also leaves the caret at the start of Greeting.
        Assert.Equal("Module1 21,1-21,1", Selection())
        Dim page = Path.Combine(Path.GetTempPath(), "welsatec.html")
        ' The old page is deleted so that the read below sees only what this run wrote.
        File.Delete(page)
        ' Opening the page afterwards can throw where no program handles .html files. The
        ' assertions then read the file that was written before that.
        Try
            RightClick("Module1.:.Main", "Print as HTML")
        Catch ex As System.ComponentModel.Win32Exception
            ' No program here opens .html files.
        End Try
        Dim html = File.ReadAllText(page)
        ' Keywords are wrapped in blue spans and spaces become &nbsp;, from the procedure header
        ' through End Sub.
        Assert.StartsWith("<html><head><title>Module1</title></head><body><pre><code><span style='color:blue'>Public</span>&nbsp;<span style='color:blue'>Sub</span>&nbsp;Main()", html)
        Assert.EndsWith("ShowMessage&nbsp;message" & vbCrLf & "<span style='color:blue'>End</span>&nbsp;<span style='color:blue'>Sub</span></code></pre></body></html>", html)
    End Sub

    <Fact>
    Public Sub ExportWritesTheModuleAndImportReadsItWithItsIncludes()
        Dim folder = Helper.CreateTempFolder()
        ' Queued before Export so that the save dialog gets this path typed in.
        Answer("Save", Path.Combine(folder, "Module1.bas"))
        RightClick("Module1", "Export File...")
        ' An exported module consists of its VB_Name attribute line, then the module text, then a
        ' closing line break.
        Assert.Equal("Attribute VB_Name = ""Module1""" & vbCrLf & Code("Module1") & vbCrLf, File.ReadAllText(Path.Combine(folder, "Module1.bas")))
        ' Greeter names helpers.bas in an include comment, so importing Greeter must also bring in
        ' a Helpers module. The attribute lines are gone from both modules' code.
        File.WriteAllText(Path.Combine(folder, "Greeter.bas"), "Attribute VB_Name = ""Greeter""" & vbCrLf & "' <include helpers.bas>" & vbCrLf & "Public Sub Greet()" & vbCrLf & "End Sub" & vbCrLf)
        File.WriteAllText(Path.Combine(folder, "helpers.bas"), "Attribute VB_Name = ""Helpers""" & vbCrLf & "Public Sub Help()" & vbCrLf & "End Sub" & vbCrLf)
        Answer("Open", Path.Combine(folder, "Greeter.bas"))
        RightClick("Module1", "Import File...")
        Assert.Equal("' <include helpers.bas>" & vbCrLf & "Public Sub Greet()" & vbCrLf & "End Sub", Code("Greeter"))
        Assert.Equal("Public Sub Help()" & vbCrLf & "End Sub", Code("Helpers"))
    End Sub

    <Fact>
    Public Sub InsertWritesACallAndImmediateShowsTheImmediateWindow()
        ' A blank indented line at 28 gives Insert a place to write, and the call is then read
        ' back from that line.
        _vbe.ActiveCodePane.CodeModule.InsertLines(28, "    ")
        _vbe.ActiveCodePane.SetSelection(28, 5, 28, 5)
        RightClick("Module1.:.ShowMessage", "Insert")
        Assert.Equal("ShowMessage text", _vbe.ActiveCodePane.CodeModule.Lines(28, 1).Trim())
        RightClick("Module1.:.Main", "Immediate")
        Assert.Equal(vbext_WindowType.vbext_wt_Immediate, _vbe.ActiveWindow.Type)
        Assert.True(_vbe.ActiveWindow.Visible)
    End Sub

    <Fact>
    Public Sub InsertWritesACallOfAContinuedHeaderWithItsArgumentNames()
        ' The header runs over two lines with a continuation, yet the call must still gather both
        ' argument names, each carrying the dbl prefix that the expected text shows.
        _vbe.ActiveCodePane.CodeModule.AddFromString("Private Sub Scale_It(ByVal the_rate As Double, _" & vbCrLf & "    ByVal the_size As Double)" & vbCrLf & "End Sub")
        _vbe.ActiveCodePane.CodeModule.InsertLines(28, "    ")
        _vbe.ActiveCodePane.SetSelection(28, 5, 28, 5)
        RightClick("Module1.:.Scale_It", "Insert")
        Assert.Equal("Scale_It dblthe_rate, dblthe_size", _vbe.ActiveCodePane.CodeModule.Lines(31, 1).Trim())
    End Sub

    <Fact>
    Public Sub InsertItemsAddAProcedureAModuleAClassAndAForm()
        RightClick("Module1", "Procedure...")
        ' Procedure... appends an empty Public Sub with a default name after one blank line, and
        ' puts the caret on its empty body line, 37.
        Assert.EndsWith("End Sub" & vbCrLf & vbCrLf & "Public Sub Procedure1()" & vbCrLf & vbCrLf & "End Sub", Code("Module1"))
        Assert.Equal("Module1 37,1-37,1", Selection())
        RightClick("Module1", "Module")
        RightClick("Module1", "Class Module")
        RightClick("Module1", "Form")
        ' New components take the next free default name and are listed in the order they were
        ' created.
        Assert.Equal({"Class1", "Module1", "Module2", "Class2", "Form1"}, _vbe.ActiveVBProject.VBComponents.Cast(Of VBComponent)().Select(Function(c) c.Name))
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes.Find("Project1.:.Form1", True).Any()))
        Assert.Equal({"Class Modules", "Modules", "Forms"}, Texts(_explorer.tvCodeExplorer.Nodes(0)))
        Assert.Equal({"Class1", "Class2"}, Texts(_explorer.tvCodeExplorer.Nodes(0).Nodes(0)))
    End Sub

    <Fact>
    Public Sub DraggingToAnotherProjectCopiesAProcedureAndExportsAndImportsAModule()
        _vbe.VBProjects.Add()
        ' The new project shows as a root node keyed by its name once the timer has refreshed the
        ' tree.
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes.ContainsKey("Project2")))
        ' Dropping a module on another project's node gives that project a module with the same
        ' code.
        Drag(Node("Module1"), _explorer.tvCodeExplorer.Nodes("Project2"))
        Assert.Equal(Code("Module1"), Code("Module1", 2))
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes.Find("Project2.:.Module1", True).Any()))
        ' A procedure dropped into another project is copied, not moved, and it takes its leading
        ' comment along.
        Drag(Node("Class1.:.Increment"), Node("Module1", "Project2"))
        Assert.EndsWith("End Sub" & vbCrLf & vbCrLf & "' Adds step to the value and returns the new value." & vbCrLf & "Public Function Increment(Optional ByVal step As Long = 1) As Long" & vbCrLf & "    mValue = mValue + step" & vbCrLf & "    Increment = mValue" & vbCrLf & "End Function", Code("Module1", 2))
        Assert.Contains("Public Function Increment(", Code("Class1"))
    End Sub

    <Fact>
    Public Sub ShowCodeExplorerShowsAndHidesTheWindowAndItsCloseBoxTurnsItOff()
        ' Setting the preference hides or shows the window at once. Closing the window itself
        ' writes 0 back, both to the preference and to the preferences file.
        Preferences.SetPreference(Preferences.ShowCodeExplorer, "0")
        Assert.False(Connect.CodeExplorerToolWindow.Visible)
        Preferences.SetPreference(Preferences.ShowCodeExplorer, "-1")
        Assert.True(Connect.CodeExplorerToolWindow.Visible)
        Connect.CodeExplorerToolWindow.Visible = False
        Assert.True(WaitFor(Function() Preferences.GetPreferenceValue(Preferences.ShowCodeExplorer) = "0"))
        Assert.Contains("ShowCodeExplorer=0", File.ReadAllText(AppSettings.AppPreferencesFile))
    End Sub

    <Fact>
    Public Sub ATickLeftByADisposedExplorerDoesNotStopTheNextOne()
        ' A second explorer is built and disposed, then its tick handler is run and any exception
        ' it throws is caught. The live explorer must still go on refreshing, with its window
        ' shown.
        Dim unloaded As New ControlCodeExplorer()
        unloaded.Initialize()
        unloaded.Dispose()
        Try
            GetType(ControlCodeExplorer).GetMethod("RefreshTree_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(unloaded, {Nothing, Nothing})
        Catch ex As TargetInvocationException
        End Try
        _vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_VBForm)
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes.Find("Project1.:.Form1", True).Any()))
        Assert.True(Connect.CodeExplorerToolWindow.Visible)
    End Sub

    <Fact>
    Public Sub MovingTheCaretIntoAnUnlistedModuleKeepsTheProceduresOfTheModuleSelectedBefore()
        _vbe.ActiveCodePane.SetSelection(25, 5, 25, 5)
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.SelectedNode IsNot Nothing AndAlso _explorer.tvCodeExplorer.SelectedNode.Text = "Greeting"))
        ' Makes Class1 active and moves the caret into Increment. The procedures already listed
        ' under Module1 must stay in place.
        _vbe.ActiveVBProject.VBComponents.Item("Class1").Activate()
        _vbe.ActiveCodePane.SetSelection(17, 5, 17, 5)
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.SelectedNode?.Text = "Increment"))
        Assert.Equal({"(Declarations)", "Greeting", "Main", "ShowMessage"}, Texts(Node("Module1")))
    End Sub

    <Fact>
    Public Sub AProcedureDroppedOnAnUnexpandedModuleWithThatProcedureAsksBeforeReplacingIt()
        ' Class1 gets its own Main, so dropping Main on the unexpanded Class1 node asks before
        ' replacing it, and Cancel keeps Class1 unchanged.
        _vbe.ActiveVBProject.VBComponents.Item("Class1").CodeModule.AddFromString("Public Sub Main()" & vbCrLf & "End Sub")
        Dim before = Code("Class1")
        Answer("Cancel")
        Drag(Node("Module1.:.Main"), Node("Class1"))
        Assert.Equal(before, Code("Class1"))
    End Sub

    <Fact>
    Public Sub AProcedureDroppedOnTheTargetsProcedureOfThatNameReplacesItInItsPlace()
        _vbe.ActiveVBProject.VBComponents.Item("Class1").CodeModule.AddFromString("Public Sub Main()" & vbCrLf & "End Sub")
        ' With OK, Module1's Main and its comment replace the empty Main in the place Class1 had
        ' it, after the declarations.
        Answer("OK")
        Drag(Node("Module1.:.Main"), Node("Class1.:.Main"))
        Assert.Contains("Private mValue As Long" & vbCrLf & vbCrLf & "' Fills the list and shows the greeting." & vbCrLf & "Public Sub Main()" & vbCrLf & "    Dim message As String", Code("Class1"))
        Assert.DoesNotContain("Public Sub Main()" & vbCrLf & "End Sub", Code("Class1"))
    End Sub

    <Fact>
    Public Sub FilesDraggedOverTheTreeGetNoDropEffect()
        Dim at = _explorer.tvCodeExplorer.PointToScreen(New Drawing.Point(Node("Class1").Bounds.X + 2, Node("Class1").Bounds.Y + 2))
        ' Dropped files are not accepted: DragOver sets the effect to None even though copy was
        ' offered.
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, {"Module2.bas"}), 1, at.X, at.Y, DragDropEffects.Copy, DragDropEffects.Copy)
        Raise("DragOver", e)
        Assert.Equal(DragDropEffects.None, e.Effect)
    End Sub

    <Fact>
    Public Sub AProcedureMovedOntoAPropertyKeepsItsCommentAndLandsBehindThatProperty()
        ' Dropping on a property places the procedure after that property's End Property, with its
        ' comment. Module1 loses both the procedure and the comment.
        Drag(Node("Module1.:.Main"), Node("Class1.:.Name (Property Get)"))
        Assert.Contains("    Name = mName" & vbCrLf & "End Property" & vbCrLf & vbCrLf & "' Fills the list and shows the greeting." & vbCrLf & "Public Sub Main()", Code("Class1"))
        Assert.Contains("Public Names As Collection" & vbCrLf & vbCrLf & "' Joins", Code("Module1"))
    End Sub

    <Fact>
    Public Sub AnOpenModuleStaysExpandedWhenTheProjectsKeyNoLongerMatchesTheCaption()
        ' Changing the main window caption must not make the tree drop Main's node. WaitFor
        ' returns False after its full three seconds when the node keeps its tree.
        _vbe.MainWindow.Caption = "Project1 - Microsoft Visual Basic [design]"
        Dim main = Node("Module1.:.Main")
        Assert.False(WaitFor(Function() main.TreeView Is Nothing))
    End Sub

    <Fact>
    Public Sub SavingAProjectForTheFirstTimeShowsItsFileNameInItsLabel()
        _vbe.ActiveVBProject.FileName = Path.Combine(Path.GetTempPath(), "Tools.vbp")
        ' Once the project has a file name, its label adds that name, without the extension, in
        ' parentheses.
        Assert.True(WaitFor(Function() _explorer.tvCodeExplorer.Nodes(0).Text.Trim() = "Project1 (Tools)"))
    End Sub
End Class
