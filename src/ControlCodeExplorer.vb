' Shows the VBE's projects as a tree and keeps it in step with the editor. Each project node holds
' folders by component type, each folder holds its components, and each component holds its
' procedures plus a (Declarations) entry. Every node's Name is a key of project key, component
' name and procedure label joined by KeyDelimiter, and its Tag marks the kind: the VBProject
' object for projects, or the Folder, CodeModule and CodeItem words. Initialize builds the first
' tree and starts a 500 ms timer whose ticks run RefreshTree, which reconciles projects and
' components and selects the node under the caret. Clicks, double-clicks, drag and drop and a
' context menu rebuilt on each right click turn nodes into code positions and VBE commands, and
' ProceduresToNodes rebuilds a module's children whenever code changes through them.
Imports System.IO
Imports System.Timers
Imports System.Runtime.InteropServices

''' <summary>
''' Works through tvCodeExplorer and the image list ilIcons, whose images are picked by key using
''' the Word* constants and the two folder keys below; every VBE object is reached through
''' Connect.CurrentVBE.
''' </summary>
Public Class ControlCodeExplorer

    ''' <summary>
    ''' Only builds the designer controls; the tree stays empty and the timer idle until Initialize
    ''' is called.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#Region " Private Declarations "

    ''' <summary>
    ''' These are VBE command bar control IDs. MenuExecute runs them through FindControl(Id:=...),
    ''' and PopUpMenuCreate adds its menu items with them.
    ''' </summary>
    Private Enum ecId
        Print = 4
        AddUserForm = 512
        Import = 524
        ''' <summary>
        ''' Export and Import are not executed as VBE controls: MenuExecute hands them to
        ''' Helper.ExportModule and Helper.ImportModule. Their IDs only lend captions in
        ''' PopUpMenuCreate, where both captions are then overwritten.
        ''' </summary>
        Export = 525
        AddProcedure = 559
        Remove = 746
        ViewObject = 2553
        ViewCode = 2558
        Properties = 2578
        AddClassModule = 2579
        AddModule = 3039
    End Enum

    ''' <summary>
    ''' Separates the parts of a node's Name key: project key, component name, then procedure label,
    ''' e.g. "Proj (file path).:.Module1.:.Foo (Property Get)". Splitting on it gives 1 part for a
    ''' project node, 2 for a module and 3 for a procedure, which PositionSet and VBComponentGet
    ''' rely on. Folder keys carry "Folder:" plus the caption as their second part.
    ''' </summary>
    Private Const KeyDelimiter As String = ".:."

    ''' <summary>
    ''' The Word* strings serve three roles: plural forms are folder captions, singular forms are
    ''' image keys for component icons, and Folder, CodeModule and CodeItem are the Tag values that
    ''' tell node kinds apart. Project is both a project node's image key and the Source given to
    ''' procedures.
    ''' </summary>
    Private Const WordProject As String = "Project"
    Private Const WordModules As String = "Modules"
    Private Const WordModule As String = "Module"
    Private Const WordClasses As String = "Class Modules"
    Private Const WordClass As String = "Class"
    Private Const WordForms As String = "Forms"
    Private Const WordForm As String = "Form"
    Private Const WordMDIForm As String = "MDIForm"
    Private Const WordDesigner As String = "Designer"
    Private Const WordDesigners As String = "Designers"
    Private Const WordUserDocument As String = "UserDocument"
    Private Const WordUserDocuments As String = "User Documents"
    Private Const WordUserControl As String = "UserControl"
    Private Const WordUserControls As String = "User Controls"
    Private Const WordPropertyPage As String = "PropertyPage"
    Private Const WordPropertyPages As String = "Property Pages"
    Private Const WordUserForm As String = "UserForm"
    Private Const WordCodeModule As String = "CodeModule"
    ''' <summary>
    ''' Text and last key part of the entry for a module's declaration section; code compares node
    ''' Text with it to keep that entry out of procedure-only actions such as dragging, F12, Select,
    ''' Immediate and line numbering.
    ''' </summary>
    Private Const WordDeclarations As String = "(Declarations)"
    Private Const WordCodeItem As String = "CodeItem"
    Private Const WordFolder As String = "Folder"

    ''' <summary>
    ''' Image keys for folder nodes; new folders start closed, and AfterExpand and AfterCollapse
    ''' swap between the two.
    ''' </summary>
    Private Const FolderClosed As String = "FolderClosed"
    Private Const FolderOpen As String = "FolderOpen"

    ''' <summary>
    ''' Name of the temporary command bar used as the context menu; PopUpMenuCreate adds it under
    ''' this name and then fetches it back by the same name.
    ''' </summary>
    Private Const CodeExplorerPopUp As String = "CodeExplorerPopUp"

    ''' <summary>
    ''' Set for the length of RefreshTree so that a tick arriving meanwhile returns at once. Being
    ''' Shared, the flag is common to every instance of the control, so a refresh running in one
    ''' suppresses ticks in all of them.
    ''' </summary>
    Private Shared _isBusy As Boolean = False

    ''' <summary>
    ''' The context menu built by the last right click; Disposed deletes it and clears the event
    ''' fields only when it exists.
    ''' </summary>
    Private mnuPopUp As Office.CommandBar = Nothing
    ''' <summary>
    ''' Handles clauses fire only through WithEvents fields, so each menu control's CommandBarEvents
    ''' object is kept in one of these. PopUpMenuCreate assigns them anew every time it rebuilds the
    ''' menu, and Disposed sets them to Nothing.
    ''' </summary>
    Public WithEvents mnuhViewObject As VBIDE.CommandBarEvents
    Public WithEvents mnuhViewCode As VBIDE.CommandBarEvents
    Public WithEvents mnuhRemove As VBIDE.CommandBarEvents
    Public WithEvents mnuhImport As VBIDE.CommandBarEvents
    Public WithEvents mnuhExport As VBIDE.CommandBarEvents
    Public WithEvents mnuhProperties As VBIDE.CommandBarEvents
    Public WithEvents mnuhPrint As VBIDE.CommandBarEvents
    Public WithEvents mnuhAddProcedure As VBIDE.CommandBarEvents
    Public WithEvents mnuhAddModule As VBIDE.CommandBarEvents
    Public WithEvents mnuhAddClassModule As VBIDE.CommandBarEvents
    Public WithEvents mnuhAddUserForm As VBIDE.CommandBarEvents
    Public WithEvents mnuhConvert2HTML As VBIDE.CommandBarEvents
    Public WithEvents mnuhCommentProcedure As VBIDE.CommandBarEvents
    Public WithEvents mnuhGoTo As VBIDE.CommandBarEvents
    Public WithEvents mnuhInsert As VBIDE.CommandBarEvents
    Public WithEvents mnuhSelect As VBIDE.CommandBarEvents
    Public WithEvents mnuhImmediate As VBIDE.CommandBarEvents
    Public WithEvents mnuhLineNumbersAdd As VBIDE.CommandBarEvents
    Public WithEvents mnuhLineNumbersRemove As VBIDE.CommandBarEvents

    ''' <summary>
    ''' When on, each refresh step builds a timestamped XElement and hangs it under
    ''' _traceXDocument's root, and the document is written out in the Disposed handler.
    ''' AppSettings.IsTraceMode decides the flag in Initialize.
    ''' </summary>
    Private _isTraceMode As Boolean = False         ' used for debugging
    Private _traceXDocument As XDocument = Nothing  ' used for debugging

    ''' <summary>
    ''' True while ProcessCurrentProcedure selects nodes of an empty module, so the BeforeExpand
    ''' that selection can raise does not rebuild that module's children.
    ''' </summary>
    Private _skipExpandProcessing As Boolean = False

#End Region

    ''' <summary>
    ''' Decides what may be dragged and how. Plain procedure nodes, whose text is one word, may be
    ''' moved with the left button or copied with either button; property procedures such as "Foo
    ''' (Property Get)" and the (Declarations) entry cannot be dragged. Module nodes may only be
    ''' copied, and not when their parent's text ends with " Objects".
    ''' </summary>
    Private Sub tvCodeExplorer_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles tvCodeExplorer.ItemDrag
        If TypeOf e.Item Is TreeNode AndAlso
          TypeOf CType(e.Item, TreeNode).Tag Is String AndAlso
          CType(CType(e.Item, TreeNode).Tag, String) = WordCodeItem Then
            ' A space in the text means a kind suffix, so a single part means a plain Sub or
            ' Function.
            Dim ss() As String = CType(e.Item, TreeNode).Text.Split(" "c)
            If ss.Length = 1 AndAlso CType(e.Item, TreeNode).Text <> WordDeclarations Then
                If e.Button = MouseButtons.Left Then
                    DoDragDrop(e.Item, DragDropEffects.Copy Or DragDropEffects.Move)
                ElseIf e.Button = MouseButtons.Right Then
                    DoDragDrop(e.Item, DragDropEffects.Copy)
                End If
            End If
        ElseIf TypeOf e.Item Is TreeNode AndAlso
          TypeOf CType(e.Item, TreeNode).Tag Is String AndAlso
          CType(CType(e.Item, TreeNode).Tag, String) = WordCodeModule AndAlso
          Not CType(e.Item, TreeNode).Parent.Text.EndsWith(" Objects") Then
            DoDragDrop(e.Item, DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' Computes the effect only when the node under the mouse changes, and selects that node,
    ''' because DragDrop takes its target from SelectedNode. The effect stays None for the source's
    ''' parent or siblings, a procedure over a project node, anything over a folder, and a module
    ''' over a module or procedure. Otherwise a drop in another project copies, and a procedure
    ''' within the same project moves when the drag allows it; a module over its own project stays
    ''' None.
    ''' </summary>
    Private Sub tvCodeExplorer_DragOver(sender As Object, e As DragEventArgs) Handles tvCodeExplorer.DragOver

        Dim tv As TreeView = CType(sender, TreeView)

        ' e.X and e.Y are screen coordinates, while GetNodeAt needs client coordinates.
        Dim pt As Point = tv.PointToClient(New Point(e.X, e.Y))

        Dim destNode As TreeNode = tv.GetNodeAt(pt) ' Get the node underneath the mouse.
        If tv.SelectedNode IsNot destNode Then
            tv.SelectedNode = destNode

            ' Dragged nodes are TreeNodeEx, so the data is fetched under that type; a drag of
            ' anything else gives Nothing and no drop.
            Dim sourceNode As TreeNode = CType(e.Data.GetData(GetType(TreeNodeEx)), TreeNode)

            ' Every Exit Sub below leaves this None, which DragDrop treats as no drop.
            e.Effect = DragDropEffects.None
            ' Mouse is on a node other than itself.
            If destNode IsNot Nothing AndAlso sourceNode IsNot Nothing AndAlso destNode IsNot sourceNode Then
                ' Onto its own parent: the procedure's own module, or the module's own folder.
                If destNode Is sourceNode.Parent Then
                    Exit Sub
                End If
                ' Onto a sibling: another procedure of the same module, or another module of the
                ' same folder.
                If destNode.Parent Is sourceNode.Parent Then
                    Exit Sub
                End If
                ' A node whose Tag is not a string is a project node; procedures cannot go
                ' straight under a project.
                If Not TypeOf destNode.Tag Is String AndAlso sourceNode.Tag = WordCodeItem Then
                    Exit Sub
                End If
                If TypeOf destNode.Tag Is String AndAlso destNode.Tag = WordFolder Then
                    Exit Sub
                End If
                If TypeOf destNode.Tag Is String Then
                    ' Modules are accepted only on project nodes, where the import goes into that
                    ' project.
                    If destNode.Tag = WordCodeItem OrElse destNode.Tag = WordCodeModule Then
                        If sourceNode.Tag = WordCodeModule Then
                            Exit Sub
                        End If
                    End If
                End If
                ' Across projects everything copies; within one project only procedures continue,
                ' and modules keep None.
                If VBProjectGet(destNode) IsNot VBProjectGet(sourceNode) Then
                    e.Effect = DragDropEffects.Copy
                ElseIf sourceNode.Tag = WordCodeItem Then
                    If (e.AllowedEffect And DragDropEffects.Move) = DragDropEffects.Move Then
                        e.Effect = DragDropEffects.Move
                    Else
                        e.Effect = DragDropEffects.Copy
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The kind in a procedure node's text: "Foo (Property Get)" gives vbext_pk_Get, and a plain
    ''' procedure "Foo" gives vbext_pk_Proc.
    ''' </summary>
    Private Shared Function ProcKindOf(nodeText As String) As VBIDE.vbext_ProcKind
        ' Takes what follows the first word and trims it: "Foo (Property Let)" gives "(Property
        ' Let)" and vbext_pk_Let, while "Foo" gives an empty string and falls through to
        ' vbext_pk_Proc. PositionSet passes a key's last part, which has the same form.
        Select Case nodeText.Substring(nodeText.Split(" "c)(0).Length).Trim
            Case "(Property Get)" : Return VBIDE.vbext_ProcKind.vbext_pk_Get
            Case "(Property Let)" : Return VBIDE.vbext_ProcKind.vbext_pk_Let
            Case "(Property Set)" : Return VBIDE.vbext_ProcKind.vbext_pk_Set
        End Select
        Return VBIDE.vbext_ProcKind.vbext_pk_Proc
    End Function

    ''' <summary>
    ''' Copies or moves a procedure into another module, or copies a whole module into another
    ''' project through a temporary export file. The target is the node DragOver last selected while
    ''' hovering.
    ''' </summary>
    Private Sub tvCodeExplorer_DragDrop(sender As Object, e As DragEventArgs) Handles tvCodeExplorer.DragDrop
        If e.Effect = DragDropEffects.None Then
            Exit Sub
        End If

        Dim destNode As TreeNode = CType(sender, TreeView).SelectedNode
        Dim sourceNode As TreeNode = CType(e.Data.GetData(GetType(TreeNodeEx)), TreeNode)

        If sourceNode.Tag = WordCodeItem Then
            ' The label's first word is the procedure name; only plain procedures reach here, as
            ' ItemDrag refuses the rest.
            Dim procName As String = sourceNode.Text.Split(" "c)(0).Trim

            ' Built before the target is edited, so its line numbers describe the source as it is
            ' now. The source is always another module than the target, since DragOver refuses
            ' siblings and the own parent.
            Dim sourceProc As New Procedure(VBComponentGet(sourceNode).CodeModule, procName)

            Dim targetModule As VBIDE.VBComponent = VBComponentGet(destNode)

            If (targetModule IsNot Nothing) Then
                ' targetNode is the module node whether the drop landed on the module or on one of
                ' its procedures.
                Dim targetNode As TreeNode = Nothing
                If TypeOf destNode.Tag Is String AndAlso destNode.Tag = WordCodeModule Then
                    targetNode = destNode
                ElseIf TypeOf destNode.Tag Is String AndAlso destNode.Tag = WordCodeItem Then
                    targetNode = destNode.Parent
                End If

                ' A procedure with the same text in the target is replaced after confirmation.
                ' The target's nodes are built first, as a module never expanded lists only
                ' (Declarations). ProcedureDelete rebuilds targetNode.Nodes, so the loop must exit
                ' straight after it. The replaced procedure's first line is kept for a drop onto it.
                ProceduresToNodes(CType(targetNode, TreeNodeEx))
                Dim replacedLine As Integer = 0
                For Each oNode As TreeNode In targetNode.Nodes
                    If oNode.Text = sourceNode.Text Then
                        If (MsgBox("Target module already contains the procedure """ + oNode.Text + """. Replace?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Cancel) Then
                            Exit Sub
                        End If
                        ' Read before the delete; only plain procedures are dragged, so
                        ' vbext_pk_Proc is the matching kind.
                        replacedLine = targetModule.CodeModule.ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Proc)
                        ProcedureDelete(oNode, True)
                        Exit For
                    End If
                Next

                ' The insert line depends on the kind of node the drop landed on.
                Dim insertToLine As Integer = 0
                If TypeOf destNode.Tag Is String AndAlso destNode.Tag = WordCodeModule Then
                    insertToLine = targetModule.CodeModule.CountOfLines + 1
                ElseIf TypeOf destNode.Tag Is String AndAlso destNode.Tag = WordCodeItem Then
                    If destNode.Text = WordDeclarations Then
                        insertToLine = targetModule.CodeModule.CountOfDeclarationLines + 1
                    ElseIf destNode.Text = sourceNode.Text Then
                        ' The copy takes the place of the procedure it replaced.
                        insertToLine = replacedLine
                    Else
                        ' The node's kind, "Get" in "Name (Property Get)", picks the property procedure.
                        Dim proc As New Procedure(targetModule.CodeModule, targetModule.CodeModule.ProcBodyLine(destNode.Text.Split(" "c)(0).Trim, ProcKindOf(destNode.Text)))
                        ' Inserted on the line after that procedure's body ends.
                        insertToLine = proc.ProcBodyEndLine + 1
                    End If
                End If

                ' The copy takes the lines the delete removes, the comment lines above the header
                ' included. The source is deleted only after the insert, so a failing InsertLines
                ' leaves the original in place.
                targetModule.CodeModule.InsertLines(insertToLine, VBComponentGet(sourceNode).CodeModule.Lines(sourceProc.ProcStartLine, sourceProc.ProcEndLine - sourceProc.ProcStartLine + 1))
                If e.Effect = DragDropEffects.Move Then
                    ' The source goes only when moving; ProcedureDelete without a prompt deletes
                    ' its lines and rebuilds the source module's children.
                    ProcedureDelete(sourceNode, True)
                    sourceNode.Remove()
                End If

                ' Opens the target module with the caret at the first inserted line, column 1.
                targetModule.Activate()
                targetModule.CodeModule.CodePane.SetSelection(insertToLine, 1, insertToLine, 1)
            End If

        ElseIf sourceNode.Tag = WordCodeModule Then

            ' The file extension follows the component type; standard modules and any type not
            ' listed keep .bas.
            Dim extention As String = ".bas"
            Dim sourceModule As VBIDE.VBComponent = VBComponentGet(sourceNode)

            Select Case sourceModule.Type
                Case VBIDE.vbext_ComponentType.vbext_ct_ClassModule : extention = ".cls"
                Case VBIDE.vbext_ComponentType.vbext_ct_MSForm, VBIDE.vbext_ComponentType.vbext_ct_VBForm, VBIDE.vbext_ComponentType.vbext_ct_VBMDIForm : extention = ".frm"
                Case VBIDE.vbext_ComponentType.vbext_ct_ActiveXDesigner : extention = ".dsr"
                Case VBIDE.vbext_ComponentType.vbext_ct_DocObject : extention = ".dob"
                Case VBIDE.vbext_ComponentType.vbext_ct_PropPage : extention = ".pag"
                Case VBIDE.vbext_ComponentType.vbext_ct_UserControl : extention = ".ctl"
            End Select

            ' The export goes to a fresh folder from Helper.CreateTempFolder, removed once the
            ' import has been tried.
            Dim tempFolder As String = Helper.CreateTempFolder()

            Dim fileName As String = Path.Combine(tempFolder, sourceModule.Name + extention)

            ' Export and Import are called late-bound through Object.
            CObj(sourceModule).Export(fileName)

            Dim targetProject As VBIDE.VBProject = VBProjectGet(destNode)
            Dim vbModule As VBIDE.VBComponent = Nothing

            Try
                ' A failing import is shown in a message box and leaves vbModule Nothing, so
                ' nothing is activated below.
                vbModule = CObj(targetProject.VBComponents).Import(fileName)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' Deleted with its contents whether or not the import succeeded.
            System.IO.Directory.Delete(tempFolder, True)

            If vbModule IsNot Nothing Then
                vbModule.Activate()
                vbModule.CodeModule.CodePane.Window.SetFocus()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only records the right button; NodeMouseClick reads and clears the flag.
    ''' </summary>
    Private Sub tvCodeExplorer_MouseDown(sender As Object, e As MouseEventArgs) Handles tvCodeExplorer.MouseDown
        If e.Button = MouseButtons.Right Then
            RightMouseDown = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the clicked node and, through PositionSet with blnSetCodePosition False, only makes
    ''' its project the active one; moving the caret is left to double click.
    ''' </summary>
    Private Sub tvCodeExplorer_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvCodeExplorer.NodeMouseClick
        tvCodeExplorer.SelectedNode = e.Node

        PositionSet(e.Node, False)

        ' The right-button flag set in MouseDown, or the click's own button, decides whether the
        ' context menu is built and shown. MouseClick clears the flag as well, so a stale flag
        ' cannot trigger a later left click; under Mono it runs before this handler.
        If RightMouseDown OrElse e.Button = MouseButtons.Right Then
            ' The menu is rebuilt on every right click so its items match the node just clicked.
            PopUpMenuCreate()

            mnuPopUp.ShowPopup()

            RightMouseDown = False
        End If
    End Sub

    Private Sub tvCodeExplorer_MouseClick(sender As Object, e As MouseEventArgs) Handles tvCodeExplorer.MouseClick
        RightMouseDown = False
    End Sub

    ''' <summary>
    ''' Navigates to the node's code; folder and project nodes only activate their project.
    ''' </summary>
    Private Sub tvCodeExplorer_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvCodeExplorer.NodeMouseDoubleClick
        NodeDoubleClick(e.Node)
    End Sub

    Private Sub tvCodeExplorer_AfterCollapse(sender As Object, e As TreeViewEventArgs) Handles tvCodeExplorer.AfterCollapse
        If TypeOf e.Node.Tag Is String AndAlso
          e.Node.Tag = WordFolder Then

            ' Set the "folder closed" icon when collapsing the node

            e.Node.ImageKey = FolderClosed
            ' Both keys change, so the icon is the same whether or not the folder is selected.
            e.Node.SelectedImageKey = FolderClosed
        End If
    End Sub

    Private Sub tvCodeExplorer_AfterExpand(sender As Object, e As TreeViewEventArgs) Handles tvCodeExplorer.AfterExpand
        If TypeOf e.Node.Tag Is String AndAlso
          e.Node.Tag = WordFolder Then

            ' Set the "folder open" icon when expanding the node

            e.Node.ImageKey = FolderOpen
            e.Node.SelectedImageKey = FolderOpen
        End If
    End Sub

    ''' <summary>
    ''' F12 on a procedure node other than (Declarations) opens ArgumentsMenu for the procedure
    ''' named by the label's first word. Focus first goes to the code window of
    ''' Connect.CurrentVBE.SelectedVBComponent and CodeContext is refreshed before the form is
    ''' created; any error is reported and nothing is shown.
    ''' </summary>
    Private Sub tvCodeExplorer_KeyDown(sender As Object, e As KeyEventArgs) Handles tvCodeExplorer.KeyDown
        Select Case e.KeyCode
            Case Keys.F12
                If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
                  TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
                  tvCodeExplorer.SelectedNode.Tag = WordCodeItem AndAlso
                  tvCodeExplorer.SelectedNode.Text <> WordDeclarations Then
                    Try
                        Connect.CurrentVBE.SelectedVBComponent.CodeModule.CodePane.Window.SetFocus()
                        CodeContext.CodeContext.Refresh()
                        Dim procName As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)(0)
                        Dim ArgumentsForm As New ArgumentsMenu With {
                            .Procedure = New Procedure(VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule, procName)
                        }
                        ArgumentsForm.Show()
                    Catch ex As Exception
                        Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
                    End Try
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds a module's children from its code on every expansion. AddComponentNode gives a
    ''' module only a (Declarations) child, enough to show the expand sign, so this is where the
    ''' procedure list first appears.
    ''' </summary>
    Private Sub tvCodeExplorer_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvCodeExplorer.BeforeExpand

        If _skipExpandProcessing Then Exit Sub

        If TypeOf e.Node.Tag Is String AndAlso
        e.Node.Tag = WordCodeModule Then

            Dim xe As XElement = Nothing

            If _isTraceMode Then
                xe = New XElement("tvCodeExplorer_BeforeExpand", New XAttribute("Time", Now.ToString("HH.mm.ss")))
            End If

            ProceduresToNodes(CType(e.Node, TreeNodeEx), xe)

            If _isTraceMode AndAlso xe IsNot Nothing Then
                _traceXDocument.Root.Add(xe)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Elapsed handler added in Initialize. SynchronizingObject = Me makes the timer raise it on
    ''' the control's thread, and both branches end up calling RefreshTree, the delegate's Invoke
    ''' calling it directly.
    ''' </summary>
    Private Sub RefreshTree_Tick(sender As Object, e As ElapsedEventArgs)

        ' A tick queued before the explorer was disposed finds its timer gone and must not touch
        ' the shared busy flag or tool window.
        If _isBusy OrElse IsDisposed Then Exit Sub

        If Me.InvokeRequired Then
            Dim d As New DelegateRefreshTree(AddressOf RefreshTree)
            d.Invoke()
        Else
            RefreshTree()
        End If

    End Sub

    Private Delegate Sub DelegateRefreshTree()

    ''' <summary>
    ''' Work done on each tick. While the tool window is visible it reconciles projects and
    ''' components once Initialize has run, then selects the node under the caret when a code window
    ''' is active. Errors are reported, except the two ignored types, and then the timer stops and
    ''' the window is hidden.
    ''' </summary>
    Private Sub RefreshTree()

        ' Cleared only after the Try, so a caught error still releases the flag for the next tick.
        _isBusy = True

        ' Work only if the code explorer is visible
        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("RefreshTree", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        Try
            If Connect.CodeExplorerToolWindow IsNot Nothing Then
                If Connect.CodeExplorerToolWindow.Visible Then
                    If Initialized Then
                        ProjectsInvestigate(xe)
                    End If
                    If IsCodeWindow() Then
                        ProcessCurrentProcedure(xe)
                    End If
                ElseIf Preferences.preferenceTable(Preferences.ShowCodeExplorer) = "-1" Then
                    ' Hidden while the preference still reads "-1": the preference is stored as
                    ' "0" and the menu check mark cleared, so the hidden state is remembered.
                    Preferences.SetPreference(Preferences.ShowCodeExplorer, "0")
                    Try
                        If AppToolbar.CodeExplorerMenuItem IsNot Nothing Then
                            AppToolbar.CodeExplorerMenuItem.Checked = False
                        End If
                    Catch ex As Exception
                        '
                        ' works only if the AppToolbar class is initialized (when code window is open)
                        ' otherwise gives a null reference exception
                    End Try
                End If
            End If

        Catch ex As Exception

            Dim exTypeName As String = ""
            Try
                exTypeName = ex.GetType.FullName 'can cause inner exception if object disposed
            Catch exSilent As Exception
                exTypeName = "System.ObjectDisposedException"
            End Try

            If exTypeName <> "System.ObjectDisposedException" AndAlso _
                exTypeName <> "System.Runtime.InteropServices.ExternalException" Then
                '
                ' The object disposed exception is raised when the coder closes the host
                ' while code explorer is being updated... ignore the error
                '
                ' (Access denied error is raised when switching oversized macro project)
                '
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End If

            ' Stopped so a failing refresh does not repeat every 500 ms; SetFocusInCode and
            ' NodeDoubleClick set Enabled to True, which starts it again.
            _timer.Stop()

            Try
                ' Wrapped in its own Try, since the window may already be gone.
                Connect.CodeExplorerToolWindow.Visible = False
            Catch
            End Try
        End Try

        If _isTraceMode AndAlso xe IsNot Nothing Then
            _traceXDocument.Root.Add(xe)
        End If

        _isBusy = False

    End Sub

    ''' <summary>
    ''' Tears down what Initialize and PopUpMenuCreate set up: the event fields are released before
    ''' the temporary command bar is deleted, the timer is stopped, unhooked and disposed with its
    ''' errors swallowed, and in trace mode the trace document is saved.
    ''' </summary>
    Private Sub ControlCodeExplorer_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        If mnuPopUp IsNot Nothing Then
            mnuhViewObject = Nothing
            mnuhViewCode = Nothing
            mnuhProperties = Nothing
            mnuhRemove = Nothing
            mnuhImport = Nothing
            mnuhExport = Nothing
            mnuhPrint = Nothing
            mnuhConvert2HTML = Nothing
            mnuhAddModule = Nothing
            mnuhAddClassModule = Nothing
            mnuhAddProcedure = Nothing
            mnuhAddUserForm = Nothing
            mnuhCommentProcedure = Nothing
            mnuhGoTo = Nothing
            mnuhInsert = Nothing
            mnuhSelect = Nothing
            mnuhImmediate = Nothing
            mnuhLineNumbersAdd = Nothing
            mnuhLineNumbersRemove = Nothing
            mnuPopUp.Delete()
            mnuPopUp = Nothing
        End If

        If _timer IsNot Nothing Then
            Try
                _timer.Stop()
                ' Pairs the AddHandler in Initialize.
                RemoveHandler _timer.Elapsed, AddressOf RefreshTree_Tick
                _timer.Dispose()
                _timer = Nothing
            Catch ex As Exception
            End Try
        End If

        ' run-time flag must be off in released version !!!
        ' (otherwise tracing document will be saved in non-temporary location)
        If _isTraceMode Then
            ' Saved under AppSettings.AppDataFolder as CodeExplorerTrace.xml; a failing save is
            ' reported.
            Dim traceFileName As String = Path.Combine(AppSettings.AppDataFolder(), "CodeExplorerTrace.xml")
            Try
                _traceXDocument.Save(traceFileName)
            Catch ex As Exception
                Helper.ReportError(ex, "Error when saving trace document " + traceFileName, "", "The action you requested was not performed.")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds the tree once; later calls return at once because Initialized is set at the end. Each
    ''' VBProject gets a project node, only the active project's components are added and its
    ''' folders sorted, and then the 500 ms timer is configured and started. Projects that are not
    ''' active get their components later from ComponentsInvestigate, once they become active.
    ''' </summary>
    Friend Sub Initialize()

        If Me.Initialized Then Exit Sub

        If AppSettings.IsTraceMode() Then
            _isTraceMode = True
            ' Its first element, Initialize, becomes the document Root, under which every later
            ' trace element is added.
            _traceXDocument = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"))
            ' trace document will be saved on form Disposed event
            _traceXDocument.Add(New XElement("Initialize", New XAttribute("Time", Now.ToString("HH.mm.ss"))))
        End If

        CodeContext.CodeContext.Refresh()

        With tvCodeExplorer
            ' Starts from an empty tree, and the icons are attached before any node is added.
            .Nodes.Clear()
            .ImageList = ilIcons

            Dim activeNode As TreeNode = Nothing

            For Each vbProject As VBIDE.VBProject In Connect.CurrentVBE.VBProjects
                Dim xe As XElement = Nothing

                If _isTraceMode AndAlso _traceXDocument IsNot Nothing Then
                    ' Project additions are logged straight under Root.
                    xe = _traceXDocument.Root
                End If
                Dim projectNode As TreeNode = AddProject(vbProject, xe)
                If vbProject Is Connect.CurrentVBE.ActiveVBProject Then
                    activeNode = projectNode
                End If
            Next

            If activeNode IsNot Nothing Then
                ' ParseActiveProject reads the components of Connect.CurrentVBE.ActiveVBProject,
                ' so it is only called with that project's node.
                ParseActiveProject(activeNode)
                If Not activeNode.IsExpanded Then activeNode.Expand()
            End If

        End With

        _timer.Interval = 500
        ' Elapsed is raised on the control's thread, so the tree and VBE calls in RefreshTree run
        ' on the UI thread.
        _timer.SynchronizingObject = Me
        AddHandler _timer.Elapsed, New ElapsedEventHandler(AddressOf RefreshTree_Tick)
        _timer.Start()

        Me.Initialized = True

    End Sub

#Region " IsTemporaryProject "

    ''' <summary>
    ''' True when the project's file name ends in .tmp in any letter case; a FileName call that
    ''' throws counts as not temporary. ProjectsInvestigate and ComponentsInvestigate skip such
    ''' projects.
    ''' </summary>
    Private Function IsTemporaryProject(vbProject As VBIDE.VBProject) As Boolean

        '-------------------------------------------------------------------------------------------------
        '
        ' Working only with complete paths is unreliable (think templates)
        '
        ' In Office apps when activating a document with a project from a template the 
        ' Project.FileName property contains the path with temporary file name with extension „.tmp“
        ' (e.g. “some_path\template~10230.tmp”)
        '
        '-------------------------------------------------------------------------------------------------


        Dim Result As Boolean = False
        Try
            Result = vbProject.FileName.EndsWith(".tmp", StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
        End Try

        Return Result

    End Function

#End Region

    ''' <summary>
    ''' Builds the project key used as the project node's Name and as first part of every key below
    ''' it: the project name plus its full FileName in parentheses. Without a FileName, and only for
    ''' the active project, the second " - " part of the VBE main window caption is used with "
    ''' [running]" removed: "Editor - Doc1 [running] - X" yields "Doc1" and the key "Proj (Doc1)".
    ''' Otherwise the key is the bare project name.
    ''' </summary>
    Private Function ProjectFullName(vbProject As VBIDE.VBProject) As String

        Dim fileName As String = ""

        Try
            fileName = vbProject.FileName
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(fileName) Then
            Try
                ' As this applies to the active project only, one project can get different keys
                ' depending on whether it was active when this ran.
                If vbProject Is Connect.CurrentVBE.ActiveVBProject Then
                    fileName = Connect.CurrentVBE.MainWindow.Caption.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(1).Replace(" [running]", "")
                End If
            Catch ex As Exception
            End Try
        End If

        If Not String.IsNullOrEmpty(fileName) Then
            fileName = " (" + fileName + ")"
        End If

        fileName = vbProject.Name + fileName

        Return fileName

    End Function

    ''' <summary>
    ''' Builds the visible label: project name plus the file name without folder or extension, so a
    ''' FileName ending in Book1.xlsm gives "Proj (Book1)". The same caption fallback as in
    ''' ProjectFullName applies to an active project without a file name. ProjectsInvestigate
    ''' compares a node's label with this form to tell whether it must be rebuilt.
    ''' </summary>
    Private Function ProjectNameWithFileName(vbProject As VBIDE.VBProject) As String

        Dim fileName As String = ""

        Try
            fileName = vbProject.FileName
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(fileName) Then
            Try
                If vbProject Is Connect.CurrentVBE.ActiveVBProject Then
                    fileName = Connect.CurrentVBE.MainWindow.Caption.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(1).Replace(" [running]", "")
                End If
            Catch ex As Exception
            End Try
        End If

        If Not String.IsNullOrEmpty(fileName) Then
            fileName = vbProject.Name + " (" + Path.GetFileNameWithoutExtension(fileName) + ")"
        Else
            fileName = vbProject.Name
        End If

        Return fileName

    End Function

    ''' <summary>
    ''' Fills a new project node with folder and component nodes for every component of the active
    ''' project, then sorts each folder by text.
    ''' </summary>
    Private Sub ParseActiveProject(activeProjectNode As TreeNode)

        '-----------------------------------------------------------------------------
        '
        ' Format tree data and set defaults for active (VB) project
        '
        '-----------------------------------------------------------------------------

        Dim hasNewFolder As Boolean = False
        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ParseActiveProject", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        ' Refresh the code context information
        CodeContext.CodeContext.Refresh()

        If Connect.CurrentVBE.ActiveVBProject IsNot Nothing Then
            For Each vbComponent As VBIDE.VBComponent In Connect.CurrentVBE.ActiveVBProject.VBComponents
                AddComponentNode(vbComponent, activeProjectNode, xe)
                ' Set for any component at all, whether or not a node was added for it.
                hasNewFolder = True
            Next
        End If

        If hasNewFolder Then
            ' Every child of a project node is a folder TreeNodeEx, which is what makes the typed
            ' loop and Sort work.
            For Each folderNode As TreeNodeEx In activeProjectNode.Nodes
                If _isTraceMode Then
                    xe.Add(New XElement("SortFolderNodes", New XAttribute(WordFolder, folderNode.Text), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If
                folderNode.Sort()
            Next
        End If

        If _isTraceMode AndAlso xe IsNot Nothing Then
            _traceXDocument.Root.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Adds one component under its type's folder and returns the new node, or Nothing for a type
    ''' not in the Select, whose keyName stays empty. The folder is created on first use with a key
    ''' made from the project node's Name; the component node is tagged CodeModule and keyed by
    ''' project key and component name. A module with any lines gets only a (Declarations)
    ''' placeholder child, which shows the expand sign until BeforeExpand replaces it.
    ''' ComponentsInvestigate searches for an existing node before calling this.
    ''' </summary>
    Private Function AddComponentNode(vbComponent As VBIDE.VBComponent, activeProjectNode As TreeNode, Optional ByRef parentXElement As XElement = Nothing) As TreeNodeEx

        Dim keyName As String = ""
        Dim iconFolderName As String = ""
        Dim iconFileName As String = ""
        Dim folderNode As TreeNodeEx = Nothing
        Dim xe As XElement = Nothing

        AddComponentNode = Nothing

        If _isTraceMode Then
            xe = New XElement("AddComponentNode", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        ' The three form types share the Forms folder and differ only in icon.
        Select Case vbComponent.Type
            Case VBIDE.vbext_ComponentType.vbext_ct_StdModule
                keyName = WordModules
                iconFileName = WordModule

            Case VBIDE.vbext_ComponentType.vbext_ct_ClassModule
                keyName = WordClasses
                iconFileName = WordClass

            Case VBIDE.vbext_ComponentType.vbext_ct_DocObject
                keyName = WordUserDocuments
                iconFileName = WordUserDocument

            Case VBIDE.vbext_ComponentType.vbext_ct_MSForm
                keyName = WordForms
                iconFileName = WordUserForm

            Case VBIDE.vbext_ComponentType.vbext_ct_ActiveXDesigner
                keyName = WordDesigners
                iconFileName = WordDesigner

            Case VBIDE.vbext_ComponentType.vbext_ct_PropPage
                keyName = WordPropertyPages
                iconFileName = WordPropertyPage

            Case VBIDE.vbext_ComponentType.vbext_ct_UserControl
                keyName = WordUserControls
                iconFileName = WordUserControl

            Case VBIDE.vbext_ComponentType.vbext_ct_VBForm
                keyName = WordForms
                iconFileName = WordForm

            Case VBIDE.vbext_ComponentType.vbext_ct_VBMDIForm
                keyName = WordForms
                iconFileName = WordMDIForm
        End Select


        If keyName.Length > 0 Then

            ' E.g. "Proj (file path).:.Folder:Modules"; one folder per caption per project.
            Dim folderNodeKey As String = activeProjectNode.Name & KeyDelimiter & "Folder:" & keyName

            If Not activeProjectNode.Nodes.ContainsKey(folderNodeKey) Then
                folderNode = New TreeNodeEx(keyName)
                With folderNode
                    .Name = folderNodeKey
                    .ImageKey = FolderClosed
                    .SelectedImageKey = FolderClosed
                    .Tag = WordFolder
                End With
                If _isTraceMode Then
                    xe.Add(New XElement("FolderNodeAdd", New XAttribute("Name", keyName), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If
                activeProjectNode.Nodes.Add(folderNode)
            Else
                folderNode = CType(activeProjectNode.Nodes.Item(folderNodeKey), TreeNodeEx)
            End If

            If folderNode IsNot Nothing Then
                Dim nodeKey As String = activeProjectNode.Name & KeyDelimiter & vbComponent.Name

                AddComponentNode = New TreeNodeEx(vbComponent.Name)
                With AddComponentNode
                    .Name = nodeKey
                    .ImageKey = iconFileName
                    .SelectedImageKey = iconFileName
                    .Tag = WordCodeModule
                End With

                ' The placeholder is added when the module has any line at all, even without
                ' declaration lines; ProceduresToNodes later keeps it only when declaration lines
                ' exist.
                If vbComponent.CodeModule.CountOfLines <> 0 Then
                    Dim declarationsNode As New TreeNodeEx(WordDeclarations)
                    With declarationsNode
                        .Name = nodeKey & ".:.(Declarations)"
                        .ImageKey = WordCodeItem
                        .SelectedImageKey = WordCodeItem
                        .Tag = WordCodeItem
                    End With
                    If _isTraceMode Then
                        xe.Add(New XElement("ProcNodeAdd", New XAttribute("Name", WordDeclarations), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                    End If
                    AddComponentNode.Nodes.Add(declarationsNode)
                End If

                If _isTraceMode Then
                    xe.Add(New XElement("ComponentNodeAdd", New XAttribute("Name", vbComponent.Name), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If

                folderNode.Nodes.Add(AddComponentNode)
                ' Each addition expands its folder, so new components show at once.
                folderNode.Expand()
            End If
        End If

        If _isTraceMode AndAlso xe IsNot Nothing AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(xe)
        End If

    End Function

    ''' <summary>
    ''' True only when Properties.Item finds an entry whose Name equals the one asked for; any
    ''' exception yields False.
    ''' </summary>
    Private Function HasProperty(vbComponent As VBIDE.VBComponent, propertyName As String)

        Dim hasProp As Boolean = False
        Try
            hasProp = vbComponent.Properties.Item(propertyName).Name = propertyName
        Catch ex As Exception
        End Try
        Return hasProp

    End Function

    ''' <summary>
    ''' True when the component has at least one property; an error while reading them counts as
    ''' none.
    ''' </summary>
    Private Function PropertiesEnabled(vbComponent As VBIDE.VBComponent)
        Dim hasProperties As Boolean = False
        Try
            hasProperties = vbComponent.Properties.Count > 0
        Catch ex As Exception
        End Try
        Return hasProperties
    End Function

    ''' <summary>
    ''' Runs on every tick once Initialize has run. It first drops nodes of closed projects, then
    ''' walks the open projects: a non-temporary project without a node, or whose node's label no
    ''' longer matches its name and file, gets a new node, and the active project's components are
    ''' reconciled and its node expanded. With no projects open the tree is simply cleared.
    ''' </summary>
    Private Sub ProjectsInvestigate(Optional ByRef parentXElement As XElement = Nothing)

        '-------------------------------------------------------------------------------
        '
        ' Clean up vanished projects
        '
        '-------------------------------------------------------------------------------

        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ProjectsInvestigate", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        If Connect.CurrentVBE.VBProjects.Count = 0 Then
            If _isTraceMode Then
                xe.Add(New XElement("ProjectNodesClear", New XAttribute("Time", Now.ToString("HH.mm.ss"))))
            End If
            tvCodeExplorer.Nodes.Clear()
        Else

            ' Walked backwards, so removing a node does not shift the ones still to be visited.
            For i As Integer = tvCodeExplorer.Nodes.Count - 1 To 0 Step -1
                Dim name As String
                Try
                    ' Reading Name through the node's Tag throws once the project behind it is
                    ' gone; that exception is what marks the node for removal.
                    name = CType(tvCodeExplorer.Nodes(i).Tag, VBIDE.VBProject).Name
                Catch ex As Exception
                    If _isTraceMode Then
                        xe.Add(New XElement("ProjectNodeRemove", New XAttribute(WordProject, tvCodeExplorer.Nodes(i).Text.Trim), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                    End If
                    tvCodeExplorer.Nodes(i).Remove()
                End Try
            Next

            '-------------------------------------------------------------------------------
            '
            ' Loop through projects investigating new projects
            '
            '-------------------------------------------------------------------------------

            For Each vbProject As VBIDE.VBProject In Connect.CurrentVBE.VBProjects

                Dim ProjectNode As TreeNode = Nothing

                If Not IsTemporaryProject(vbProject) Then

                    '
                    ' WARNING: code assumes project name is unique;
                    ' In VBA it is not mandatory though!
                    '
                    ' See here: https://msdn.microsoft.com/EN-US/library/office/ee220796.ASPX
                    '

                    For Each pNode In tvCodeExplorer.Nodes
                        ' Nodes are matched to projects by the object reference held in Tag, not
                        ' by name or key.
                        If DirectCast(pNode.tag, VBIDE.VBProject) Is vbProject Then
                            ProjectNode = pNode
                            Dim fileName As String = ""
                            Try
                                fileName = vbProject.FileName  'can cause inner exception if object disposed
                            Catch ex As Exception
                            End Try

                            ' The node is kept when the text before "(" still equals the project
                            ' name and either there is no file name or the text inside the
                            ' parentheses equals the file name without extension. Otherwise the
                            ' node is dropped and rebuilt below. Renaming, saving under a new
                            ' name or saving for the first time therefore refreshes the label.
                            If ProjectNode.Text.Split("("c)(0).TrimEnd() = vbProject.Name Then

                                If String.IsNullOrEmpty(fileName) Then
                                    Exit For
                                End If

                                ' E.g. the label "Proj (Book1)    " splits into "Proj " and
                                ' "Book1)    "; TrimEnd and then dropping ")" give "Book1", which
                                ' is compared with FileName's name without extension.
                                If ProjectNode.Text.Contains("(") AndAlso ProjectNode.Text.Split("("c)(1).TrimEnd().TrimEnd(")"c) = IO.Path.GetFileNameWithoutExtension(fileName) Then
                                    Exit For
                                End If

                            End If

                            ' A dropped node takes its folders and components with it; the rebuilt
                            ' node gets them back only through ComponentsInvestigate, which runs
                            ' for the active project.
                            ProjectNode.Remove()
                            ProjectNode = Nothing
                            Exit For

                        End If
                    Next

                    If ProjectNode Is Nothing Then
                        ' determine active vb project
                        Dim TmpProject As VBIDE.VBProject = Connect.CurrentVBE.ActiveVBProject
                        ' AddProject runs with vbProject made active, so ProjectFullName's caption
                        ' fallback, which applies only to the active project, goes into the new
                        ' key; the previously active project is restored after.
                        If vbProject IsNot TmpProject Then
                            Connect.CurrentVBE.ActiveVBProject = vbProject
                        End If

                        ProjectNode = AddProject(vbProject, xe)

                        If TmpProject IsNot Connect.CurrentVBE.ActiveVBProject Then
                            Connect.CurrentVBE.ActiveVBProject = TmpProject
                        End If
                    End If

                    ' Only the active project is reconciled per tick; the nodes of other projects
                    ' keep their last state.
                    If ProjectNode IsNot Nothing AndAlso vbProject Is Connect.CurrentVBE.ActiveVBProject Then
                        ComponentsInvestigate(ProjectNode, vbProject, xe)
                        If Not ProjectNode.IsExpanded Then ProjectNode.Expand()
                    End If

                End If
            Next

        End If

        If _isTraceMode AndAlso xe IsNot Nothing AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Brings a project node in line with the project's components: components without a node are
    ''' added through AddComponentNode, component nodes whose component is gone are removed, empty
    ''' folders are removed, and folders are resorted when anything changed. When vbProject is
    ''' Nothing the active project is used, and temporary projects are left alone. projectNode is
    ''' passed ByRef but never reassigned.
    ''' </summary>
    Private Sub ComponentsInvestigate(ByRef projectNode As TreeNode, Optional vbProject As VBIDE.VBProject = Nothing, Optional ByRef parentXElement As XElement = Nothing)

        '-------------------------------------------------------------------------------
        '
        ' Insert new components and clean up vanished components
        '
        '-------------------------------------------------------------------------------

        Dim hasChildChanges As Boolean = False

        If vbProject Is Nothing Then
            vbProject = Connect.CurrentVBE.ActiveVBProject
        End If

        If IsTemporaryProject(vbProject) Then
            Exit Sub
        End If

        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ComponentsInvestigate", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        ' Every node matching a live component, found or newly added, is collected here; any
        ' component node not in this list is removed below.
        Dim presentComponentNodes As New List(Of TreeNodeEx)

        ' Investigate all components in the project and insert new modules
        For Each vbComponent As VBIDE.VBComponent In vbProject.VBComponents

            Dim nodeKey As String = ""
            Dim ComponentNode As TreeNodeEx = Nothing

            ' The key searched for must equal the Name set in AddComponentNode, which is built from
            ' the project node's Name. ProjectFullName can differ from it, as a project's key
            ' takes the caption part only when the project was active as its node was added.
            Dim foundNodes As TreeNode() = projectNode.Nodes.Find(projectNode.Name + KeyDelimiter + vbComponent.Name, True)
            ' Find searches all depths, so components are found inside their folders; the first
            ' match is used.
            If foundNodes IsNot Nothing AndAlso foundNodes.Length > 0 Then
                ComponentNode = CType(foundNodes(0), TreeNodeEx)
            Else
                ComponentNode = AddComponentNode(vbComponent, projectNode, xe)
                If ComponentNode IsNot Nothing Then
                    hasChildChanges = True
                End If
            End If

            If ComponentNode IsNot Nothing Then
                presentComponentNodes.Add(ComponentNode)
            End If

        Next

        ' Remove all components from the tree that are no longer in the project

        For i As Integer = projectNode.Nodes.Count - 1 To 0 Step -1
            Dim folderNode As TreeNodeEx = CType(projectNode.Nodes(i), TreeNodeEx)

            ' A folder already empty is removed before its children are examined; a folder emptied
            ' by the removals below stays until the next call.
            If folderNode.Nodes.Count = 0 Then
                If _isTraceMode Then
                    xe.Add(New XElement("FolderNodeRemove", New XAttribute(WordFolder, folderNode.Text), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If
                folderNode.Remove()
                Continue For
            End If

            For j As Integer = folderNode.Nodes.Count - 1 To 0 Step -1
                Dim vbcNode As TreeNodeEx = CType(folderNode.Nodes(j), TreeNodeEx)

                ' Compared by reference with the collected nodes.
                If Not presentComponentNodes.Contains(vbcNode) Then
                    If _isTraceMode Then
                        xe.Add(New XElement("ComponentNodeRemove", New XAttribute("VBComponent", vbcNode.Text), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                    End If
                    vbcNode.Remove()
                    hasChildChanges = True
                End If
            Next

        Next

        presentComponentNodes.Clear()

        ' Folders are resorted only when something was added or removed, so an unchanged project
        ' costs no sorting per tick.
        If hasChildChanges Then
            For Each folderNode As TreeNodeEx In projectNode.Nodes
                If _isTraceMode Then
                    xe.Add(New XElement("SortFolderNodes", New XAttribute(WordFolder, folderNode.Text), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If
                folderNode.Sort()
            Next
        End If


        If _isTraceMode AndAlso xe IsNot Nothing AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Adds a root node keyed by ProjectFullName, labelled by ProjectNameWithFileName and tagged
    ''' with the VBProject object, which is how project nodes are recognised everywhere else.
    ''' </summary>
    Private Function AddProject(vbProject As VBIDE.VBProject, Optional ByRef parentXElement As XElement = Nothing) As TreeNode

        If _isTraceMode AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(New XElement("ProjectNodeAdd", New XAttribute(WordProject, ProjectNameWithFileName(vbProject)), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
        End If

        Dim vbName As String = ProjectNameWithFileName(vbProject)

        AddProject = tvCodeExplorer.Nodes.Add(ProjectFullName(vbProject), vbName, WordProject, WordProject)
        AddProject.Expand()
        AddProject.Tag = vbProject

        Dim bold As Font = New Font(tvCodeExplorer.Font, FontStyle.Bold)
        AddProject.NodeFont = bold
        ' Pads with a third of the label's length in spaces: "Proj (Book1)" has 12 characters and
        ' gets 4. The padding leaves room for the bold NodeFont; ProjectsInvestigate strips it
        ' with TrimEnd when comparing.
        AddProject.Text = vbName & New String(" "c, vbName.Length \ 3)

        ' expand active project name at codeexplorer start
        If vbProject Is Connect.CurrentVBE.ActiveVBProject Then
            AddProject.Expand()
        End If
    End Function

    ''' <summary>
    ''' Keeps the tree's selection on the code under the caret of the active pane, and tidies the
    ''' child list of the module holding the selection.
    ''' </summary>
    Private Sub ProcessCurrentProcedure(Optional ByRef parentXElement As XElement = Nothing)

        Dim key As String = ""
        Dim procName As String = Nothing
        Dim procTreeNode As TreeNodeEx = Nothing
        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ProcessCurrentProcedure", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        If Connect.CurrentVBE.ActiveCodePane IsNot Nothing Then
            With Connect.CurrentVBE.ActiveCodePane
                ' An empty module has no procedures: its first child, or the module itself, is
                ' selected instead, with _skipExpandProcessing set so the selection does not
                ' trigger a rebuild in BeforeExpand.
                If .CodeModule.CountOfLines = 0 Then
                    _skipExpandProcessing = True
                    ' Parent.Collection.Parent walks from the component through its VBComponents
                    ' collection to the VBProject, giving the key "project key.:.component".
                    Dim nodes() As TreeNode = tvCodeExplorer.Nodes.Find(ProjectFullName(.CodeModule.Parent.Collection.Parent) & KeyDelimiter & .CodeModule.Parent.Name, True)
                    If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
                        If nodes(0).Nodes.Count > 0 Then
                            If Not tvCodeExplorer.SelectedNode Is nodes(0).Nodes(0) Then
                                tvCodeExplorer.SelectedNode = nodes(0).Nodes(0)
                                tvCodeExplorer.SelectedNode.EnsureVisible()
                            End If
                        ElseIf Not tvCodeExplorer.SelectedNode Is nodes(0) Then
                            tvCodeExplorer.SelectedNode = nodes(0)
                            tvCodeExplorer.SelectedNode.EnsureVisible()
                        End If
                    End If
                    _skipExpandProcessing = False
                Else

                    ' Passed to ProcOfLine, which overwrites it.
                    Dim vbProcKind As VBIDE.vbext_ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc
                    Dim startLine As Integer, startCol As Integer, endLine As Integer, endCol As Integer
                    ' Only endLine is used below, so a selection spanning two procedures maps to
                    ' the one holding its end.
                    .GetSelection(startLine, startCol, endLine, endCol)

                    ' An empty name means the caret is outside every procedure and the
                    ' (Declarations) node is wanted; otherwise Helper.CorrectProcType supplies the
                    ' kind that picks the label suffix.
                    procName = .CodeModule.ProcOfLine(endLine, vbProcKind)
                    If Not String.IsNullOrEmpty(procName) Then
                        vbProcKind = Helper.CorrectProcType(.CodeModule, procName, endLine)
                        Select Case vbProcKind
                            Case VBIDE.vbext_ProcKind.vbext_pk_Proc
                                ' nop (continue)
                            Case VBIDE.vbext_ProcKind.vbext_pk_Get
                                procName += " (Property Get)"

                            Case VBIDE.vbext_ProcKind.vbext_pk_Let
                                procName += " (Property Let)"

                            Case VBIDE.vbext_ProcKind.vbext_pk_Set
                                procName += " (Property Set)"
                        End Select
                    Else
                        procName = WordDeclarations
                    End If

                    ' Same shape as procedure node keys, e.g. "Proj (file path).:.Class1.:.Count
                    ' (Property Get)".
                    key = ProjectFullName(.CodeModule.Parent.Collection.Parent) & KeyDelimiter & .CodeModule.Parent.Name & KeyDelimiter & procName
                    ' Nothing is searched while the right node is already selected, so a tick with
                    ' an unmoved caret does no tree work.
                    If tvCodeExplorer.SelectedNode Is Nothing OrElse tvCodeExplorer.SelectedNode.Name <> key Then
                        Dim nodes() As TreeNode = tvCodeExplorer.Nodes.Find(key, True)
                        ' Selecting expands the module, which rebuilds its nodes: expand first, find again.
                        If nodes IsNot Nothing AndAlso nodes.Length = 1 AndAlso Not nodes(0).Parent.IsExpanded Then
                            nodes(0).Parent.Expand()
                            nodes = tvCodeExplorer.Nodes.Find(key, True)
                        End If
                        ' Exactly one match is required; otherwise the module's children are
                        ' rebuilt so the next tick can find the node.
                        If nodes IsNot Nothing AndAlso nodes.Length = 1 Then
                            procTreeNode = CType(nodes(0), TreeNodeEx)
                            tvCodeExplorer.SelectedNode = procTreeNode
                            procTreeNode.EnsureVisible()
                        Else
                            nodes = tvCodeExplorer.Nodes.Find(ProjectFullName(.CodeModule.Parent.Collection.Parent) & KeyDelimiter & .CodeModule.Parent.Name, True)
                            If nodes IsNot Nothing AndAlso nodes.Length = 1 Then
                                procTreeNode = CType(nodes(0), TreeNodeEx)
                                If TypeOf procTreeNode.Tag Is String AndAlso procTreeNode.Tag = WordCodeModule Then
                                    ' Only module nodes are rebuilt, and nothing is selected on
                                    ' this tick.
                                    ProceduresToNodes(procTreeNode, xe)
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            ' From here on the module owning the selection is tidied: stale procedure nodes go,
            ' and the (Declarations) node is removed or added to match the code.
            If tvCodeExplorer.SelectedNode IsNot Nothing Then

                Dim corrNode As TreeNode = Nothing
                If TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
                  tvCodeExplorer.SelectedNode.Tag = WordCodeItem Then

                    corrNode = tvCodeExplorer.SelectedNode.Parent

                ElseIf TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
                  tvCodeExplorer.SelectedNode.Tag = WordCodeModule Then

                    corrNode = tvCodeExplorer.SelectedNode
                End If

                ' Only the active pane's module is cleaned up: the selection can still be in the
                ' module selected before, while the caret's module is being rebuilt.
                If corrNode IsNot Nothing AndAlso corrNode.Name = ProjectFullName(Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent.Collection.Parent) & KeyDelimiter & Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent.Name Then
                    ' remove the nodes of procedures that no longer exist
                    Dim VisProcNames As List(Of String) = GetProceduresNames(Connect.CurrentVBE.ActiveCodePane.CodeModule)
                    ' The names carry the same kind suffixes as node labels, so node Text can be
                    ' looked up directly.
                    If VisProcNames IsNot Nothing AndAlso corrNode IsNot Nothing Then
                        For i As Integer = corrNode.Nodes.Count - 1 To 0 Step -1
                            ' Backwards, as nodes are removed while walking; (Declarations) is
                            ' handled separately below.
                            If corrNode.Nodes(i).Text <> WordDeclarations AndAlso Not VisProcNames.Contains(corrNode.Nodes(i).Text) Then corrNode.Nodes(i).Remove()
                        Next
                    End If

                    ' Removed only when it is first, the module has code but no declaration lines,
                    ' and other children remain.
                    If corrNode IsNot Nothing AndAlso
                      Connect.CurrentVBE.ActiveCodePane.CodeModule.CountOfLines > 0 AndAlso
                      Connect.CurrentVBE.ActiveCodePane.CodeModule.CountOfDeclarationLines = 0 AndAlso
                      corrNode.Nodes IsNot Nothing AndAlso
                      corrNode.Nodes.Count > 1 AndAlso
                      corrNode.Nodes(0).Text = WordDeclarations Then

                        ' remove the declarations node if no declaration code exists
                        corrNode.Nodes(0).Remove()

                    End If

                    ' add the declarations node if declaration code appeared
                    If corrNode.Nodes.Count = 0 OrElse
                      (corrNode.Nodes.Count > 0 AndAlso
                      Connect.CurrentVBE.ActiveCodePane.CodeModule.CountOfDeclarationLines > 0 AndAlso
                      corrNode.Nodes(0).Text <> WordDeclarations) Then
                        ' Added at the top when the module node has no children at all, or when
                        ' declaration lines exist and the first child is something else.
                        Dim declarationsNode As New TreeNodeEx(WordDeclarations)
                        With declarationsNode
                            .Name = corrNode.Name & ".:.(Declarations)"
                            .ImageKey = WordCodeItem
                            .SelectedImageKey = WordCodeItem
                            .Tag = WordCodeItem
                        End With
                        If _isTraceMode Then
                            xe.Add(New XElement("ProcNodeAdd", New XAttribute("Name", WordDeclarations), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                        End If
                        corrNode.Nodes.Insert(0, declarationsNode)
                    End If

                End If

            End If
        End If

        If _isTraceMode AndAlso xe IsNot Nothing AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds a module node's children from its code: the project comes from the grandparent
    ''' node's Tag (module, folder, project) and the component from the key's second part. Children
    ''' are cleared, a (Declarations) node is added only when declaration lines exist, and one node
    ''' per procedure label follows in sorted order, keyed by the module key plus the label. Any
    ''' error is reported and leaves the node with whatever was built so far. vbComponentNode is
    ''' passed ByRef but never reassigned.
    ''' </summary>
    Private Sub ProceduresToNodes(ByRef vbComponentNode As TreeNodeEx, Optional ByRef parentXElement As XElement = Nothing)

        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ProceduresToNodes", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        If vbComponentNode IsNot Nothing Then
            Try
                Dim targetNodeKey As String = vbComponentNode.Name.Split(New String() {KeyDelimiter}, StringSplitOptions.None)(0)
                Dim targetProject As VBIDE.VBProject = CType(vbComponentNode.Parent.Parent.Tag, VBIDE.VBProject)
                Dim componentName As String = vbComponentNode.Name.Split(New String() {KeyDelimiter}, StringSplitOptions.None)(1)
                ' Item throws when no component has that name, e.g. after a rename, which ends in
                ' the Catch.
                Dim vbComponent As VBIDE.VBComponent = targetProject.VBComponents.Item(componentName)
                If _isTraceMode Then
                    xe.Add(New XElement("ProcNodesClear", New XAttribute("VBComponent", componentName), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                End If
                ' Cleared first, so everything below reflects the code as it is now.
                vbComponentNode.Nodes.Clear()
                If vbComponent.CodeModule.CountOfDeclarationLines <> 0 Then
                    Dim declarationsNode As New TreeNodeEx(WordDeclarations)
                    With declarationsNode
                        .Name = vbComponentNode.Name & ".:.(Declarations)"
                        .ImageKey = WordCodeItem
                        .SelectedImageKey = WordCodeItem
                        .Tag = WordCodeItem
                    End With
                    If _isTraceMode Then
                        xe.Add(New XElement("ProcNodeAdd", New XAttribute("Name", WordDeclarations), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                    End If
                    vbComponentNode.Nodes.Add(declarationsNode)
                End If
                ' Get procedures in a sorted list
                Dim proceduresList As List(Of String) = GetProceduresNames(vbComponent.CodeModule)
                ' Default string order puts a name before its property variants: "Foo", "Foo
                ' (Property Get)", "Foo (Property Let)".
                proceduresList.Sort()
                If proceduresList IsNot Nothing Then
                    For Each procName As String In proceduresList
                        Dim nodeKey As String = vbComponentNode.Name & KeyDelimiter & procName
                        ' Skips labels already present, so a label listed twice adds one node.
                        If Not vbComponentNode.Nodes.ContainsKey(nodeKey) Then
                            Dim procNode As New TreeNodeEx(procName)
                            With procNode
                                .Name = nodeKey
                                .ImageKey = WordCodeItem
                                .SelectedImageKey = WordCodeItem
                                .Tag = WordCodeItem
                            End With
                            If _isTraceMode Then
                                xe.Add(New XElement("ProcNodeAdd", New XAttribute("Name", procName), New XAttribute("Time", Now.ToString("HH.mm.ss"))))
                            End If
                            vbComponentNode.Nodes.Add(procNode)
                        End If
                    Next
                End If
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try
        End If

        If _isTraceMode AndAlso xe IsNot Nothing AndAlso parentXElement IsNot Nothing Then
            parentXElement.Add(xe)
        End If

    End Sub

    Friend Function GetProceduresNames(codeModule As VBIDE.CodeModule) As List(Of String)
        Dim CurrCodeLine As Integer
        GetProceduresNames = New List(Of String)
        CurrCodeLine = 1
        Dim currProcName As String
        Dim currProcType As VBIDE.vbext_ProcKind
        Do While CurrCodeLine < codeModule.CountOfLines
            ' ProcOfLine returns the name and sets currProcType through its ByRef argument;
            ' outside any procedure it returns an empty name.
            Dim procName As String = codeModule.ProcOfLine(CurrCodeLine, currProcType)
            currProcName = procName
            If procName <> "" Then
                currProcType = Helper.CorrectProcType(codeModule, procName, CurrCodeLine)
                Select Case currProcType
                    Case VBIDE.vbext_ProcKind.vbext_pk_Proc
                    ' nop
                    Case VBIDE.vbext_ProcKind.vbext_pk_Get : currProcName += " (Property Get)"
                    Case VBIDE.vbext_ProcKind.vbext_pk_Let : currProcName += " (Property Let)"
                    Case VBIDE.vbext_ProcKind.vbext_pk_Set : currProcName += " (Property Set)"
                End Select
                ' A label already listed, met again inside its own procedure, moves on by one line
                ' only.
                If GetProceduresNames.Contains(currProcName) Then
                    CurrCodeLine = CurrCodeLine + 1
                Else
                    ' ProcCountLines is asked with the name without suffix and the corrected kind.
                    CurrCodeLine = CurrCodeLine + codeModule.ProcCountLines(procName, currProcType)
                    GetProceduresNames.Add(currProcName)
                End If
            Else
                CurrCodeLine = CurrCodeLine + 1
            End If
        Loop
    End Function

    ''' <summary>
    ''' True only when at least one project exists and the active VBE window is a code window; any
    ''' exception during the check gives False, and the refresh then skips the caret sync.
    ''' </summary>
    Private Function IsCodeWindow() As Boolean
        Dim result As Boolean = False
        Try
            With Connect.CurrentVBE
                If .VBProjects.Count = 0 OrElse _
                    (.ActiveWindow Is Nothing) OrElse _
                    (.ActiveWindow.Type <> VBIDE.vbext_WindowType.vbext_wt_CodeWindow) Then

                    result = False
                Else
                    result = True
                End If
            End With
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Turns a node into a VBE position. Folders do nothing, and with blnSetCodePosition False only
    ''' the node's project is made active. Otherwise the component's code pane is shown; for a
    ''' procedure or (Declarations) key the caret goes to its first line, or with blnSelectCodeItem
    ''' the whole range is selected, and the pane then gets focus. Errors are reported.
    ''' </summary>
    Private Sub PositionSet(node As TreeNode, Optional blnSetCodePosition As Boolean = True, Optional blnSelectCodeItem As Boolean = False)

        Dim selLine As Integer = 0
        Dim selEndCol As Integer = 1
        Dim selEndLine As Integer = 0

        Dim ProcName As String = ""
        Dim ProcType As VBIDE.vbext_ProcKind

        Dim keys() As String

        If TypeOf node.Tag Is String AndAlso
          node.Tag = WordFolder Then

            ' A folder needs neither activation nor a position.

            Exit Sub
        End If

        ' 1, 2 or 3 parts for project, module and procedure; only a third part picks a position.
        keys = node.Name.Split(New String() {KeyDelimiter}, StringSplitOptions.None)
        Try
            Dim vbComponent As VBIDE.VBComponent = VBComponentGet(node)

            ' Checked before any code pane is shown, so a single click never moves the caret.
            If Not blnSetCodePosition Then
                Dim project As VBIDE.VBProject = VBProjectGet(node)
                If Connect.CurrentVBE.ActiveVBProject IsNot project Then
                    Connect.CurrentVBE.ActiveVBProject = project
                End If
                Exit Sub
            End If

            If vbComponent IsNot Nothing Then
                With vbComponent.CodeModule
                    .CodePane.Show()
                    If keys.Length > 2 Then
                        ProcName = keys(2)
                        ' Kind from the suffix, then the bare name: "Foo (Property Set)" gives
                        ' vbext_pk_Set and "Foo".
                        ProcType = ProcKindOf(ProcName)
                        ProcName = ProcName.Split(" "c)(0)
                        ' The pattern holds no Like wildcard characters, so this is a plain
                        ' comparison with (Declarations).
                        If ProcName Like WordDeclarations Then
                            selLine = 1
                            selEndLine = .CountOfDeclarationLines
                        Else
                            ' The start is the Sub, Function or Property line itself, while the
                            ' end below is counted from ProcStartLine, which can lie above it.
                            selLine = .ProcBodyLine(ProcName, ProcType)
                            ' selEndLine is the last line of the procedure.
                            ' With ProcStartLine 10 and ProcCountLines 6, it is 15.
                            selEndLine = .ProcStartLine(ProcName, ProcType) + .ProcCountLines(ProcName, ProcType) - 1
                        End If
                        ' A module without declaration lines gives 0, raised to 1 so the Lines
                        ' call below stays in range.
                        If selEndLine = 0 Then selEndLine = 1
                        ' Column just after the last character: "End Sub" has 7 characters and
                        ' gives column 8.
                        selEndCol = .Lines(selEndLine, 1).Length + 1

                        ' Without blnSelectCodeItem the range collapses to a caret at column 1 of
                        ' the start line.
                        If Not blnSelectCodeItem Then
                            selEndLine = selLine
                            selEndCol = 1
                        End If

                        .CodePane.SetSelection(selLine, 1, selEndLine, selEndCol)
                    End If
                    SetFocusInCode(.CodePane)
                End With
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

    End Sub

    ''' <summary>
    ''' Resolves a node's component by looking up the key's second part in the node's project. A
    ''' project node, whose key has one part, gives Nothing; a failed lookup is reported and also
    ''' gives Nothing.
    ''' </summary>
    Private Function VBComponentGet(vbComponentNode As TreeNode) As VBIDE.VBComponent
        Dim ss() As String
        Dim targetProject As VBIDE.VBProject = Nothing
        VBComponentGet = Nothing
        Try
            ss = vbComponentNode.Name.Split(New String() {KeyDelimiter}, StringSplitOptions.None)
            ' Needs at least the project and component parts.
            If ss.Length >= 2 Then
                targetProject = VBProjectGet(vbComponentNode)
                If targetProject IsNot Nothing Then VBComponentGet = targetProject.VBComponents.Item(ss(1))
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Function

    ''' <summary>
    ''' Walks up the parents to the first node whose Tag holds a VBProject; every node built here
    ''' sits under such a project node.
    ''' </summary>
    Private Function VBProjectGet(node As TreeNode) As VBIDE.VBProject

        VBProjectGet = Nothing
        Dim curNode As TreeNode = node
        Do
            If TypeOf curNode.Tag Is VBIDE.VBProject Then
                VBProjectGet = CType(curNode.Tag, VBIDE.VBProject)
                Exit Do
            End If
            curNode = curNode.Parent
        Loop

    End Function

    ''' <summary>
    ''' Deletes the code behind a procedure or (Declarations) node after a prompt unless
    ''' withoutConfirmation is set, picking the line range by the label's kind suffix, and then
    ''' rebuilds the module's children, after which node is no longer among them. Errors are
    ''' swallowed without a report.
    ''' </summary>
    Private Sub ProcedureDelete(node As TreeNode, Optional withoutConfirmation As Boolean = False)

        If Not withoutConfirmation Then
            If MsgBox("Remove the code of """ & node.Text & """?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ProcedureDelete", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        Try
            Dim codeModule As VBIDE.CodeModule = VBComponentGet(node).CodeModule
            If codeModule IsNot Nothing Then
                ' An empty module has nothing to delete.
                If codeModule.CountOfLines > 0 Then
                    Dim selLine As Integer = 0
                    Dim selCount As Integer = 0
                    Dim procName As String = ""
                    With codeModule
                        If node.Text Like WordDeclarations Then
                            selLine = 1 ' WARNING: Declarations allowed only at module head
                            selCount = codeModule.CountOfDeclarationLines
                        ElseIf node.Text.EndsWith(" (Property Get)") Then
                            ' "Foo (Property Get)" becomes "Foo" for the VBIDE line queries; the
                            ' two branches below strip their suffixes the same way.
                            procName = node.Text.Replace(" (Property Get)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Get)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Get)
                        ElseIf node.Text.EndsWith(" (Property Set)") Then
                            procName = node.Text.Replace(" (Property Set)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Set)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Set)
                        ElseIf node.Text.EndsWith(" (Property Let)") Then
                            procName = node.Text.Replace(" (Property Let)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Let)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Let)
                        Else
                            procName = node.Text
                            ' ProcStartLine and ProcCountLines span the whole procedure as VBIDE
                            ' counts it, including the lines it assigns above the header.
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Proc)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Proc)
                        End If
                        ' Runs only when both values are positive; for (Declarations) in a module
                        ' without declaration lines the count is 0 and nothing is deleted.
                        If selCount > 0 And selLine > 0 Then
                            .DeleteLines(selLine, selCount)
                            ProceduresToNodes(CType(node.Parent, TreeNodeEx), xe)
                        End If
                    End With
                End If
            End If

        Catch ex As Exception

        End Try

        If _isTraceMode AndAlso xe IsNot Nothing Then
            _traceXDocument.Root.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Comments out a procedure or the declaration section by putting an apostrophe before each of
    ''' its lines, using the same range rules as ProcedureDelete, then rebuilds the module's
    ''' children; a procedure commented this way is no longer listed by GetProceduresNames, so its
    ''' node disappears. Errors are reported.
    ''' </summary>
    Private Sub ProcedureComment(node As TreeNode)

        Dim xe As XElement = Nothing

        If _isTraceMode Then
            xe = New XElement("ProcedureDelete", New XAttribute("Time", Now.ToString("HH.mm.ss")))
        End If

        Try

            Dim codeModule As VBIDE.CodeModule = VBComponentGet(node).CodeModule
            If codeModule IsNot Nothing Then
                If codeModule.CountOfLines > 0 Then
                    Dim selLine As Integer = 0
                    Dim selCount As Integer = 0
                    Dim procName As String = ""
                    Dim s As Integer, strCodeLine As String
                    With codeModule
                        If node.Text Like WordDeclarations Then
                            selLine = 1 ' WARNING: Declarations allowed only at module head
                            selCount = codeModule.CountOfDeclarationLines
                        ElseIf node.Text.EndsWith(" (Property Get)") Then
                            procName = node.Text.Replace(" (Property Get)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Get)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Get)
                        ElseIf node.Text.EndsWith(" (Property Set)") Then
                            procName = node.Text.Replace(" (Property Set)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Set)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Set)
                        ElseIf node.Text.EndsWith(" (Property Let)") Then
                            procName = node.Text.Replace(" (Property Let)", "")
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Let)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Let)
                        Else
                            procName = node.Text
                            selLine = .ProcStartLine(procName, VBIDE.vbext_ProcKind.vbext_pk_Proc)
                            selCount = .ProcCountLines(procName, VBIDE.vbext_ProcKind.vbext_pk_Proc)
                        End If
                        If selCount > 0 And selLine > 0 Then
                            For s = selLine To selLine + selCount - 1
                                strCodeLine = .Lines(s, 1)
                                .ReplaceLine(s, "'" & strCodeLine)
                            Next
                            ProceduresToNodes(CType(node.Parent, TreeNodeEx), xe)
                        End If
                    End With
                End If
            End If

        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

        If _isTraceMode AndAlso xe IsNot Nothing Then
            _traceXDocument.Root.Add(xe)
        End If

    End Sub

    ''' <summary>
    ''' Builds the context menu for the selected node as a fresh temporary command bar. Items are
    ''' added in a fixed order through AddMenuCommand, each control's CommandBarEvents is stored in
    ''' a WithEvents field so the Click handlers below fire, and then captions, visibility and
    ''' enablement are set by node kind. Go to, Insert, Immediate, Select, Comment and the line
    ''' numbering items start hidden and are shown only for CodeItem nodes. Nothing is built when no
    ''' node is selected.
    ''' </summary>
    Private Sub PopUpMenuCreate()

        If tvCodeExplorer.SelectedNode IsNot Nothing Then

            Dim vbIsBusy As Boolean
            Dim VBE As VBIDE.VBE
            Dim CommandBarInsert As Office.CommandBarPopup = Nothing
            Dim CommandBarViewObject As Office.CommandBarButton = Nothing
            Dim CommandBarViewCode As Office.CommandBarButton = Nothing
            Dim CommandBarProperties As Office.CommandBarButton = Nothing
            Dim CommandBarGoTo As Office.CommandBarButton = Nothing
            Dim CommandBarInsertName As Office.CommandBarButton = Nothing
            Dim CommandBarImmediate As Office.CommandBarButton = Nothing
            Dim CommandBarSelect As Office.CommandBarButton = Nothing
            Dim CommandBarImportModule As Office.CommandBarButton = Nothing
            Dim CommandBarExportModule As Office.CommandBarButton = Nothing
            Dim CommandBarComment As Office.CommandBarButton = Nothing
            Dim CommandBarRemove As Office.CommandBarButton = Nothing
            Dim CommandBarNumberingAdd As Office.CommandBarButton = Nothing
            Dim CommandBarNumberingRemove As Office.CommandBarButton = Nothing
            Dim CommandBarPrint As Office.CommandBarButton = Nothing
            Dim CommandBarPrintAsHTML As Office.CommandBarButton = Nothing
            Dim CommandBarAddProcedure As Office.CommandBarButton = Nothing
            Dim CommandBarAddModule As Office.CommandBarButton = Nothing
            Dim CommandBarAddClassModule As Office.CommandBarButton = Nothing
            Dim CommandBarAddUserForm As Office.CommandBarButton = Nothing

            CodeContext.CodeContext.Refresh()

            vbIsBusy = False

            VBE = Connect.CurrentVBE

            If VBE Is Nothing Then
                Exit Sub
            End If

            ' the old pop-up menu could still exist (e.g. two instances of the host), delete it first
            If Not (mnuPopUp Is Nothing) Then
                Try
                    mnuPopUp.Delete()
                    mnuPopUp = Nothing
                Catch ex As Exception
                End Try
            End If

            ' If Delete threw, the old bar is still referenced and is left as it was instead of
            ' being built again.
            If Not (mnuPopUp Is Nothing) Then
                Exit Sub
            End If

            '
            ' create a new pop-up menu
            '
            VBE.CommandBars.Add(CodeExplorerPopUp, Position:=Office.MsoBarPosition.msoBarPopup, Temporary:=True)
            ' The bar was added with Temporary:=True and is fetched back by its name.
            mnuPopUp = VBE.CommandBars(CodeExplorerPopUp)

            ' Items with an ecId take their caption from the VBE's own control of that ID; with
            ' blnPopUp True they also copy its face and show icon and caption.
            CommandBarViewObject = CType(AddMenuCommand(mnuPopUp, ecId.ViewObject, Office.MsoControlType.msoControlButton, False, Nothing, "", True, ecId.ViewObject), Office.CommandBarButton)
            CommandBarViewCode = CType(AddMenuCommand(mnuPopUp, ecId.ViewCode, Office.MsoControlType.msoControlButton, False, Nothing, "", True, ecId.ViewCode), Office.CommandBarButton)
            CommandBarProperties = CType(AddMenuCommand(mnuPopUp, ecId.Properties, Office.MsoControlType.msoControlButton, True, Nothing, "", True, ecId.Properties), Office.CommandBarButton)
            ' An ID of -1 skips the caption lookup; the caption is set right after and the icon
            ' comes from the named image.
            CommandBarGoTo = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, True, Nothing, "", False, 0, "GoToNextRecord"), Office.CommandBarButton)
            CommandBarGoTo.Caption = "&Go to"
            CommandBarGoTo.Visible = False
            CommandBarInsertName = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0, "pencil"), Office.CommandBarButton)
            CommandBarInsertName.Caption = "I&nsert"
            CommandBarInsertName.Visible = False
            CommandBarImmediate = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0, "immediate"), Office.CommandBarButton)
            CommandBarImmediate.Caption = "I&mmediate"
            CommandBarImmediate.Visible = False
            CommandBarSelect = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0, "SelectAll"), Office.CommandBarButton)
            CommandBarSelect.Caption = "&Select"
            CommandBarSelect.Visible = False
            ' The Insert submenu; its own items are added under it further down.
            CommandBarInsert = CType(AddMenuCommand(mnuPopUp, 32804, Office.MsoControlType.msoControlPopup, True, Nothing, "", False, 0), Office.CommandBarPopup)
            CommandBarImportModule = CType(AddMenuCommand(mnuPopUp, ecId.Import, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0), Office.CommandBarButton)
            CommandBarImportModule.Caption = "&Import File..."
            CommandBarExportModule = CType(AddMenuCommand(mnuPopUp, ecId.Export, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0), Office.CommandBarButton)
            CommandBarExportModule.Caption = "&Export File..."
            CommandBarComment = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, True, Nothing, "", False, 0, "CommentLines"), Office.CommandBarButton)
            CommandBarComment.Caption = "Comment"
            CommandBarComment.Visible = False
            CommandBarRemove = CType(AddMenuCommand(mnuPopUp, ecId.Remove, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0, "Delete"), Office.CommandBarButton)
            CommandBarNumberingAdd = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, True, Nothing, "", False, 0, "Numbering"), Office.CommandBarButton)
            CommandBarNumberingAdd.Caption = "&Add Line Numbers"
            CommandBarNumberingAdd.Visible = False
            CommandBarNumberingRemove = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0), Office.CommandBarButton)
            CommandBarNumberingRemove.Caption = "Remove Line Numbers"
            CommandBarNumberingRemove.Visible = False
            CommandBarPrint = CType(AddMenuCommand(mnuPopUp, ecId.Print, Office.MsoControlType.msoControlButton, True, Nothing, "", True, ecId.Print), Office.CommandBarButton)
            CommandBarPrintAsHTML = CType(AddMenuCommand(mnuPopUp, -1, Office.MsoControlType.msoControlButton, False, Nothing, "", False, 0, "PrintAsHtml"), Office.CommandBarButton)
            CommandBarPrintAsHTML.Caption = "Print as &HTML"

            ' Submenu items pass CommandBarInsert as cbrControl, so they are added to it and their
            ' Tag is the submenu's Tag plus their own caption.
            If CommandBarInsert IsNot Nothing Then
                CommandBarAddProcedure = CType(AddMenuCommand(mnuPopUp, ecId.AddProcedure, Office.MsoControlType.msoControlButton, False, CommandBarInsert, "", True, ecId.AddProcedure), Office.CommandBarButton)
                CommandBarInsert.Caption = "I&nsert"
                CommandBarAddModule = CType(AddMenuCommand(mnuPopUp, ecId.AddModule, Office.MsoControlType.msoControlButton, False, CommandBarInsert, "", True, ecId.AddModule), Office.CommandBarButton)
                CommandBarAddClassModule = CType(AddMenuCommand(mnuPopUp, ecId.AddClassModule, Office.MsoControlType.msoControlButton, False, CommandBarInsert, "", True, ecId.AddClassModule), Office.CommandBarButton)
                CommandBarAddUserForm = CType(AddMenuCommand(mnuPopUp, ecId.AddUserForm, Office.MsoControlType.msoControlButton, False, CommandBarInsert, "", True, ecId.AddUserForm), Office.CommandBarButton)
            End If

            ' customize popup menu
            With VBE.Events
                ' object events
                mnuhViewObject = .CommandBarEvents(CommandBarViewObject)
                ' Like the line above, each assignment connects one control's clicks to its
                ' handler through a WithEvents field.
                mnuhViewCode = .CommandBarEvents(CommandBarViewCode)
                mnuhProperties = .CommandBarEvents(CommandBarProperties)

                ' module events
                mnuhRemove = .CommandBarEvents(CommandBarRemove)
                mnuhImport = .CommandBarEvents(CommandBarImportModule)
                mnuhExport = .CommandBarEvents(CommandBarExportModule)
                mnuhPrint = .CommandBarEvents(CommandBarPrint)
                mnuhConvert2HTML = .CommandBarEvents(CommandBarPrintAsHTML)

                ' procedure events
                If CommandBarAddModule IsNot Nothing Then
                    mnuhAddModule = .CommandBarEvents(CommandBarAddModule)
                End If
                mnuhAddClassModule = .CommandBarEvents(CommandBarAddClassModule)
                mnuhAddProcedure = .CommandBarEvents(CommandBarAddProcedure)
                mnuhAddUserForm = .CommandBarEvents(CommandBarAddUserForm)

                mnuhCommentProcedure = .CommandBarEvents(CommandBarComment)
                mnuhGoTo = .CommandBarEvents(CommandBarGoTo)
                mnuhInsert = .CommandBarEvents(CommandBarInsertName)
                mnuhSelect = .CommandBarEvents(CommandBarSelect)
                mnuhImmediate = .CommandBarEvents(CommandBarImmediate)
                mnuhLineNumbersAdd = .CommandBarEvents(CommandBarNumberingAdd)
                mnuhLineNumbersRemove = .CommandBarEvents(CommandBarNumberingRemove)
            End With

            ' Folder and project nodes disable viewing, exporting and removing, and the Properties
            ' item names the project.
            If TypeOf tvCodeExplorer.SelectedNode.Tag Is String Then
                Select Case tvCodeExplorer.SelectedNode.Tag
                    Case WordFolder
                        CommandBarViewCode.Enabled = False
                        CommandBarViewObject.Enabled = False
                        Dim vbProject As VBIDE.VBProject = VBProjectGet(tvCodeExplorer.SelectedNode)
                        CommandBarProperties.Caption = vbProject.Name & " Prop&erties..."
                        CommandBarExportModule.Enabled = False
                        CommandBarRemove.Caption = "&Remove"
                        CommandBarRemove.Enabled = False
                        CommandBarPrintAsHTML.Visible = False
                        CommandBarAddProcedure.Enabled = False
                    Case WordCodeModule, WordCodeItem
                        Dim vbComponent As VBIDE.VBComponent = VBComponentGet(tvCodeExplorer.SelectedNode)
                        ' 0 for class and standard modules and 1 otherwise, so View Object is
                        ' enabled only for other component types: a class module gives CBool(0) =
                        ' False, a form CBool(1) = True.
                        CommandBarViewObject.Enabled = CBool(If(vbComponent.Type = VBIDE.vbext_ComponentType.vbext_ct_ClassModule OrElse vbComponent.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule, 0, 1))
                        CommandBarViewCode.Enabled = True
                        CommandBarExportModule.Enabled = True
                        CommandBarProperties.Caption = vbComponent.Name & " Prop&erties"
                        CommandBarPrintAsHTML.Visible = True
                        CommandBarPrintAsHTML.Enabled = True
                        CommandBarRemove.Enabled = True
                        CommandBarAddProcedure.Enabled = True
                        Select Case tvCodeExplorer.SelectedNode.Tag
                            Case WordCodeModule
                                CommandBarRemove.Caption = "&Remove " & vbComponent.Name & "..."
                            Case WordCodeItem   ' Only vbComponent.CodeModule is possible
                                ' Procedure nodes hide Export, Import and the Insert submenu and
                                ' show the procedure-only items, captioned with the node's label.
                                CommandBarExportModule.Visible = False
                                CommandBarImportModule.Visible = False
                                CommandBarRemove.Caption = "&Remove " & tvCodeExplorer.SelectedNode.Text
                                CommandBarComment.Caption = "&Comment " & tvCodeExplorer.SelectedNode.Text
                                CommandBarComment.Visible = True
                                CommandBarGoTo.Visible = True
                                CommandBarInsertName.Visible = True
                                CommandBarInsert.Visible = False
                                CommandBarNumberingAdd.Visible = True
                                CommandBarNumberingRemove.Visible = True

                                ' (Declarations) keeps Insert and both numbering items visible but
                                ' disabled.
                                If tvCodeExplorer.SelectedNode.Text = WordDeclarations Then
                                    CommandBarInsertName.Enabled = False
                                    CommandBarNumberingAdd.Enabled = False
                                    CommandBarNumberingRemove.Enabled = False
                                End If

                                CommandBarImmediate.Visible = True
                                CommandBarSelect.Visible = True
                                ' Select and Immediate need a plain procedure: (Declarations) or a
                                ' label with a kind suffix disables both.
                                If tvCodeExplorer.SelectedNode.Text = WordDeclarations OrElse tvCodeExplorer.SelectedNode.Text.Split(" "c).Length > 1 Then
                                    CommandBarSelect.Enabled = False
                                    CommandBarImmediate.Enabled = False
                                Else
                                    Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                                    Dim ProcName As String = ss(0)
                                    Dim proc As New Procedure(VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule, ProcName)
                                    ' Immediate stays enabled only for a procedure not marked
                                    ' private, and, after the check below, only in a standard
                                    ' module.
                                    CommandBarImmediate.Enabled = Not proc.IsPrivate
                                End If

                                If VBComponentGet(tvCodeExplorer.SelectedNode).Type <> VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
                                    CommandBarImmediate.Enabled = False
                                End If
                        End Select
                End Select
            Else
                CommandBarViewCode.Enabled = False
                CommandBarViewObject.Enabled = False
                Dim vbProject As VBIDE.VBProject = VBProjectGet(tvCodeExplorer.SelectedNode)
                CommandBarProperties.Caption = vbProject.Name & " Prop&erties..."
                CommandBarExportModule.Enabled = False
                CommandBarRemove.Caption = "&Remove"
                CommandBarRemove.Enabled = False
                CommandBarPrintAsHTML.Visible = False
                CommandBarAddProcedure.Enabled = False
            End If

            If TypeOf tvCodeExplorer.SelectedNode.Tag Is String Then
                Select Case tvCodeExplorer.SelectedNode.Tag
                    Case WordFolder
                        CommandBarViewCode.Enabled = False
                        CommandBarViewObject.Enabled = False
                        Dim vbProject As VBIDE.VBProject = VBProjectGet(tvCodeExplorer.SelectedNode)
                        CommandBarProperties.Caption = vbProject.Name & " Prop&erties..."
                        CommandBarExportModule.Enabled = False
                        CommandBarRemove.Caption = "&Remove"
                        CommandBarRemove.Enabled = False
                        CommandBarPrintAsHTML.Visible = False
                        CommandBarAddProcedure.Enabled = False
                    Case WordCodeModule, WordCodeItem
                        Dim vbComponent As VBIDE.VBComponent = VBComponentGet(tvCodeExplorer.SelectedNode)
                        CommandBarViewObject.Enabled = CBool(If(vbComponent.Type = VBIDE.vbext_ComponentType.vbext_ct_ClassModule OrElse vbComponent.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule, 0, 1))
                        CommandBarViewCode.Enabled = True
                        CommandBarExportModule.Enabled = True
                        CommandBarProperties.Caption = vbComponent.Name & " Prop&erties"
                        CommandBarPrintAsHTML.Visible = True
                        CommandBarPrintAsHTML.Enabled = True
                        CommandBarRemove.Enabled = True
                        CommandBarAddProcedure.Enabled = True
                        Select Case tvCodeExplorer.SelectedNode.Tag
                            Case WordCodeModule
                                CommandBarRemove.Caption = "&Remove " & vbComponent.Name & "..."
                            Case WordCodeItem   ' Only vbComponent.CodeModule is possible
                                CommandBarExportModule.Visible = False
                                CommandBarImportModule.Visible = False
                                CommandBarRemove.Caption = "&Remove " & tvCodeExplorer.SelectedNode.Text
                                CommandBarComment.Caption = "&Comment " & tvCodeExplorer.SelectedNode.Text
                                CommandBarComment.Visible = True
                                CommandBarGoTo.Visible = True
                                CommandBarInsertName.Visible = True
                                CommandBarInsert.Visible = False
                                CommandBarNumberingAdd.Visible = True
                                CommandBarNumberingRemove.Visible = True

                                If tvCodeExplorer.SelectedNode.Text = WordDeclarations Then
                                    CommandBarInsertName.Enabled = False
                                    CommandBarNumberingAdd.Enabled = False
                                    CommandBarNumberingRemove.Enabled = False
                                End If

                                CommandBarImmediate.Visible = True
                                CommandBarSelect.Visible = True
                                If tvCodeExplorer.SelectedNode.Text = WordDeclarations OrElse tvCodeExplorer.SelectedNode.Text.Split(" "c).Length > 1 Then
                                    CommandBarSelect.Enabled = False
                                    CommandBarImmediate.Enabled = False
                                Else
                                    Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                                    Dim ProcName As String = ss(0)
                                    Dim proc As New Procedure(VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule, ProcName)
                                    CommandBarImmediate.Enabled = Not proc.IsPrivate
                                End If

                                If VBComponentGet(tvCodeExplorer.SelectedNode).Type <> VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
                                    CommandBarImmediate.Enabled = False
                                End If
                        End Select
                End Select
            Else
                CommandBarViewCode.Enabled = False
                CommandBarViewObject.Enabled = False
                Dim vbProject As VBIDE.VBProject = VBProjectGet(tvCodeExplorer.SelectedNode)
                CommandBarProperties.Caption = vbProject.Name & " Prop&erties..."
                CommandBarExportModule.Enabled = False
                CommandBarRemove.Caption = "&Remove"
                CommandBarRemove.Enabled = False
                CommandBarPrintAsHTML.Visible = False
                CommandBarAddProcedure.Enabled = False
            End If

        End If

        ' Cleared on every call, whether or not a menu was built.
        AppToolbar.LastMenuClickCalledProcedure = Nothing

    End Sub

    ''' <summary>
    ''' Adds one control to rcbMenu, or to cbrControl when given, and returns it late-bound. The
    ''' caption comes from the VBE's control with ID intStrResIndex, the face is copied from the
    ''' control with ID lntCopyFaceFromControlID, and a button may get an icon by name from
    ''' IconHandling.IconSelector. A control with a face or icon shows icon and caption only inside
    ''' a submenu or when blnPopUp is True, and its Tag joins the parent's Tag with its own caption.
    ''' </summary>
    Public Function AddMenuCommand(ByRef rcbMenu As Object,
                                     Optional ByVal intStrResIndex As Integer = -1,
                                     Optional ByVal lngControlType As Office.MsoControlType = Office.MsoControlType.msoControlButton,
                                     Optional ByVal blnBeginGroup As Boolean = False,
                                     Optional ByRef cbrControl As Object = Nothing,
                                     Optional ByVal strToolTipText As String = "",
                                     Optional ByVal blnPopUp As Boolean = False,
                                     Optional ByVal lntCopyFaceFromControlID As Integer = 0,
                                     Optional ByVal iconFile As String = Nothing) As Object

        Dim imageIcon As System.Drawing.Image = Nothing
        Dim captionText As String = ""

        AddMenuCommand = Nothing
        Dim cbrPopUpControl As Object = rcbMenu
        If intStrResIndex >= 0 Then
            Try
                ' FindControl's second parameter is the Id; a failed lookup leaves the caption
                ' empty.
                captionText = Connect.CurrentVBE.CommandBars.FindControl(, intStrResIndex).Caption
            Catch
            End Try
        End If
        If cbrControl IsNot Nothing Then cbrPopUpControl = cbrControl

        ' Add the command
        AddMenuCommand = cbrPopUpControl.Controls.Add(Type:=lngControlType)

        If lntCopyFaceFromControlID <> 0 Then
            Try
                ' Clears the clipboard, then CopyFace puts the VBE control's face there and
                ' PasteFace reads it back, so whatever the clipboard held before is lost; errors
                ' leave the default face.
                Clipboard.Clear()
                CObj(Connect.CurrentVBE.CommandBars.FindControl(, lntCopyFaceFromControlID)).copyface()
                AddMenuCommand.PasteFace()
            Catch
            End Try
        End If

        If Not String.IsNullOrEmpty(iconFile) AndAlso lngControlType = Office.MsoControlType.msoControlButton Then
            ' A named icon applies only to plain buttons, and nothing is set when IconSelector
            ' returns no image.
            imageIcon = IconHandling.IconSelector.Icon(iconFile, "")
            If imageIcon IsNot Nothing Then
                CommandBarControlMSO.SetImage(CType(AddMenuCommand, Office.CommandBarButton), imageIcon)
            End If
        End If

        If AddMenuCommand IsNot Nothing Then
            With AddMenuCommand
                .BeginGroup = blnBeginGroup
                .Caption = captionText
                If imageIcon IsNot Nothing OrElse
                    lntCopyFaceFromControlID <> 0 Then
                    If cbrControl IsNot Nothing OrElse
                    blnPopUp Then
                        .Style = Office.MsoButtonStyle.msoButtonIconAndCaption
                    End If
                End If
                If cbrControl Is Nothing Then
                    .Tag = captionText
                Else
                    .Tag = cbrControl.Tag & " " & captionText
                End If

            End With
        End If

    End Function

    ''' <summary>
    ''' Runs a menu command against the selected node: its project is made active and, for module
    ''' and procedure nodes, its component selected, so the VBE's own commands run next with them in
    ''' place. Export and Import go to Helper; everything else runs the VBE control with that ID.
    ''' Afterwards the selected component's code pane is shown, or for a component with a designer
    ''' its designer is focused and its node selected.
    ''' </summary>
    Private Sub MenuExecute(controlId As ecId)

        Dim selectedNode As TreeNode = tvCodeExplorer.SelectedNode
        Dim vbProject As VBIDE.VBProject = Nothing

        If Not selectedNode Is Nothing Then

            vbProject = VBProjectGet(selectedNode)

            ' silly but safe catch
            If Not (Connect.CurrentVBE.ActiveVBProject Is vbProject) Then
                Connect.CurrentVBE.ActiveVBProject = vbProject
            End If

            Dim vbComponent As VBIDE.VBComponent = Nothing

            If TypeOf selectedNode.Tag Is String Then
                Select Case selectedNode.Tag
                    Case WordCodeModule, WordCodeItem
                        vbComponent = VBComponentGet(selectedNode)
                End Select
            End If

            If vbComponent IsNot Nothing AndAlso Not (Connect.CurrentVBE.SelectedVBComponent Is vbComponent) Then
                vbComponent.Activate()
            End If

            Try
                Select Case controlId
                    Case ecId.Export
                        ' Export needs a component, so on a folder or project node nothing is
                        ' exported.
                        If vbComponent IsNot Nothing Then
                            Helper.ExportModule(vbComponent)
                        End If
                    Case ecId.Import
                        ' Import does not use the node itself; its project has already been made
                        ' active above.
                        Helper.ImportModule()
                    Case Else
                        ' FindControl(Id:=...) finds a control with that ID anywhere in the VBE's
                        ' command bars, and Execute runs it.
                        Connect.CurrentVBE.CommandBars.FindControl(Id:=controlId).Execute()
                End Select

            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try

            ' simulate VBE selection change
            Application.DoEvents()

            ' Read after DoEvents, so it reflects the selection as the executed command left it.
            With Connect.CurrentVBE.SelectedVBComponent
                ' No designer means a code-only module.
                If .Designer Is Nothing Then
                    .CodeModule.CodePane.Show()
                Else
                    .DesignerWindow().SetFocus()
                    ' Selects the component's module node in the tree by its project and component
                    ' key.
                    Dim nodes() As TreeNode = tvCodeExplorer.Nodes.Find(ProjectFullName(.CodeModule.Parent.Collection.Parent) + KeyDelimiter + .CodeModule.Parent.Name, True)
                    If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
                        tvCodeExplorer.SelectedNode = nodes(0)
                        nodes(0).EnsureVisible()
                    End If
                End If
            End With

        End If

    End Sub
#Region "Context popup"

    ''' <summary>
    ''' The Click handlers below receive the CommandBarEvents arguments and leave handled and
    ''' CancelDefault untouched.
    ''' </summary>
    Private Sub mnuhAddClassModule_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhAddClassModule.Click
        MenuExecute(ecId.AddClassModule)
    End Sub

    Private Sub mnuhAddModule_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhAddModule.Click
        MenuExecute(ecId.AddModule)
    End Sub

    ''' <summary>
    ''' NodeDoubleClick first opens the node's code, so the VBE command then runs with that module's
    ''' pane shown.
    ''' </summary>
    Private Sub mnuhAddProcedure_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhAddProcedure.Click
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
        MenuExecute(ecId.AddProcedure)
    End Sub

    Private Sub mnuhAddUserForm_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhAddUserForm.Click
        MenuExecute(ecId.AddUserForm)
    End Sub

    ''' <summary>
    ''' Navigates to the node, refreshes CodeContext, then runs the PrintAsHTML command through a
    ''' short-lived CommandBarButtonExecuteCommand that is disposed after use.
    ''' </summary>
    Private Sub mnuhConvert2HTML_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhConvert2HTML.Click

        NodeDoubleClick(tvCodeExplorer.SelectedNode)

        CodeContext.CodeContext.Refresh()
        Dim cbbPrintAsHTML As New CommandBarButtonExecuteCommand
        cbbPrintAsHTML.Command = "PrintAsHTML"
        cbbPrintAsHTML.Execute()
        cbbPrintAsHTML.Dispose()

    End Sub

    Private Sub mnuhExport_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhExport.Click
        MenuExecute(ecId.Export)
    End Sub

    Private Sub mnuhImport_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhImport.Click
        MenuExecute(ecId.Import)
    End Sub

    ''' <summary>
    ''' Navigates first, so the VBE print command starts from the node's module.
    ''' </summary>
    Private Sub mnuhPrint_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhPrint.Click
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
        MenuExecute(ecId.Print)
    End Sub

    ''' <summary>
    ''' Folder and project nodes open the project properties through the VBE control; module and
    ''' procedure nodes open the Properties Window from the View menu, errors ignored.
    ''' </summary>
    Private Sub mnuhProperties_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhProperties.Click
        If tvCodeExplorer.SelectedNode Is Nothing Then
            Exit Sub
        End If
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
        If TypeOf tvCodeExplorer.SelectedNode.Tag Is String Then
            Select Case tvCodeExplorer.SelectedNode.Tag
                Case WordFolder
                    MenuExecute(ecId.Properties)
                Case Else
                    Try
                        Connect.CurrentVBE.CommandBars("View").Controls("Properties Window").Execute()
                    Catch ex As Exception
                    End Try
            End Select
        Else
            MenuExecute(ecId.Properties)
        End If
    End Sub

    Private Sub mnuhRemove_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhRemove.Click
        If tvCodeExplorer.SelectedNode Is Nothing Then
            Exit Sub
        End If
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
        If TypeOf tvCodeExplorer.SelectedNode.Tag Is String Then
            Select Case tvCodeExplorer.SelectedNode.Tag
                Case WordCodeModule
                    Try
                        ' Runs the Project Window item whose caption equals this menu item's,
                        ' which PopUpMenuCreate set to "&Remove " plus the component name plus
                        ' "..."; a failed lookup is ignored.
                        Connect.CurrentVBE.CommandBars.Item("Project Window").Controls(CommandBarControl.Caption).Execute()
                    Catch ex As Exception
                    End Try
                Case WordCodeItem
                    ' Procedure nodes are deleted after the confirmation prompt.
                    ProcedureDelete(tvCodeExplorer.SelectedNode)
            End Select
        End If
    End Sub

    Private Sub mnuhViewCode_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhViewCode.Click
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
    End Sub

    Private Sub mnuhViewObject_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhViewObject.Click
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
        ' Navigates first, then runs the View menu's Object command on the module just opened.
        Connect.CurrentVBE.CommandBars("View").Controls("Object").Execute()
    End Sub

    Private Sub mnuhCommentProcedure_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhCommentProcedure.Click
        ProcedureComment(tvCodeExplorer.SelectedNode)
    End Sub

    Private Sub mnuhGoTo_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhGoTo.Click
        NodeDoubleClick(tvCodeExplorer.SelectedNode)
    End Sub

    ''' <summary>
    ''' For a plain procedure, inserts a call through CommandBarButtonCallProcedure, with Source set
    ''' to Project and the procedure recorded in AppToolbar.LastMenuClickCalledProcedure. For a
    ''' label with a kind suffix, inserts only its name through CommandBarButtonInsertName with
    ''' NameType DoNothing. Focus returns to the active code pane in every case.
    ''' </summary>
    Private Sub mnuhInsert_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhInsert.Click
        If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
           TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
           tvCodeExplorer.SelectedNode.Tag = WordCodeItem Then

            Try

                Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                Dim ProcName As String = ss(0)

                ' Activate code window at least for inserting calls
                Connect.CurrentVBE.SelectedVBComponent.CodeModule.CodePane.Show()

                CodeContext.CodeContext.Refresh()

                ' Equal only when the label has no kind suffix: "Foo" matches, "Foo (Property
                ' Get)" does not.
                If ProcName = tvCodeExplorer.SelectedNode.Text.Trim Then

                    Dim cbbCallProcedure As New CommandBarButtonCallProcedure
                    cbbCallProcedure.Procedure = New Procedure(VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule, ProcName)
                    cbbCallProcedure.Procedure.Source = WordProject
                    ' Recorded before Execute; PopUpMenuCreate clears it again on the next right
                    ' click.
                    AppToolbar.LastMenuClickCalledProcedure = cbbCallProcedure.Procedure
                    cbbCallProcedure.Execute()
                    cbbCallProcedure.Dispose()

                Else

                    Dim cbbInsertName As New CommandBarButtonInsertName
                    cbbInsertName.NameText = ProcName
                    cbbInsertName.NameType = "DoNothing"
                    AppToolbar.LastMenuClickCalledProcedure = Nothing
                    cbbInsertName.Execute()
                    cbbInsertName.Dispose()

                End If

            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try

        End If
        SetFocusInCode(Connect.CurrentVBE.ActiveCodePane)
    End Sub

    Private Sub mnuhSelect_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhSelect.Click
        If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
           TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
           tvCodeExplorer.SelectedNode.Tag = WordCodeItem Then

            ' blnSelectCodeItem True selects the whole procedure instead of only placing the
            ' caret.
            PositionSet(tvCodeExplorer.SelectedNode, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Runs a call to the procedure in the Immediate window: a function without a declared return
    ''' type gets Variant, every Immediate window is shown and focused, CodeContext is refreshed,
    ''' and CommandBarButtonCallProcedure executes with the prepared Procedure. Errors are reported.
    ''' </summary>
    Private Sub mnuhImmediate_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhImmediate.Click
        Dim cbb As CommandBarButtonCallProcedure
        Dim proc As Procedure

        If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
          TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
            tvCodeExplorer.SelectedNode.Tag = WordCodeItem AndAlso
            tvCodeExplorer.SelectedNode.Text <> WordDeclarations Then

            Try
                Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                Dim ProcName As String = ss(0)
                proc = New Procedure(VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule, ProcName)

                ' setting code source is a must
                proc.Source = WordProject
                ' E.g. "Function F(x)" with no As clause is handled as returning Variant.
                If proc.Kind = CodeContext.CodeContext.ptProcedureType.ptFunction AndAlso String.IsNullOrEmpty(proc.ReturnType) Then proc.ReturnType = "Variant"

                ' Every window of Immediate type is made visible and focused before the call is
                ' executed.
                For Each w As VBIDE.Window In Connect.CurrentVBE.Windows
                    If w.Type = VBIDE.vbext_WindowType.vbext_wt_Immediate Then
                        If Not w.Visible Then w.Visible = True
                        w.SetFocus()
                    End If
                Next
                CodeContext.CodeContext.Refresh()
                cbb = New CommandBarButtonCallProcedure
                cbb.Procedure = proc
                cbb.Execute()
                cbb.Dispose()
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try
        End If
    End Sub

    Private Sub mnuhLineNumbersAdd_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhLineNumbersAdd.Click
        If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
           TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
           tvCodeExplorer.SelectedNode.Tag = WordCodeItem AndAlso
           tvCodeExplorer.SelectedNode.Text <> WordDeclarations Then

            Try
                Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                Dim ProcName As String = ss(0)
                Dim CodeMod As VBIDE.CodeModule = VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule
                Dim proc As New Procedure(CodeMod, ProcName)
                Dim selLine As Integer = proc.ProcBodyStartLine + proc.DeclarationLines
                Dim selEndLine As Integer = proc.ProcBodyEndLine
                CodeMod.CodePane.Show()
                CodeMod.CodePane.SetSelection(selLine, 1, selEndLine, 1000)
                NumberLines.NumberLinesAdd(0)
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same selection as for adding line numbers, then NumberLines.NumberLinesRemove acts on it.
    ''' </summary>
    Private Sub mnuhLineNumbersRemove_Click(ByVal CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean) Handles mnuhLineNumbersRemove.Click
        If tvCodeExplorer.SelectedNode IsNot Nothing AndAlso
           TypeOf tvCodeExplorer.SelectedNode.Tag Is String AndAlso
           tvCodeExplorer.SelectedNode.Tag = WordCodeItem AndAlso
           tvCodeExplorer.SelectedNode.Text <> WordDeclarations Then

            Try
                Dim ss() As String = tvCodeExplorer.SelectedNode.Text.Split(" "c)
                Dim ProcName As String = ss(0)
                Dim CodeMod As VBIDE.CodeModule = VBComponentGet(tvCodeExplorer.SelectedNode).CodeModule
                Dim proc As New Procedure(CodeMod, ProcName)
                Dim selLine As Integer = proc.ProcBodyStartLine + proc.DeclarationLines
                Dim selEndLine As Integer = proc.ProcBodyEndLine
                CodeMod.CodePane.Show()
                CodeMod.CodePane.SetSelection(selLine, 1, selEndLine, 1000)
                NumberLines.NumberLinesRemove()
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try

        End If

    End Sub
#End Region ' Context popup

    ''' <summary>
    ''' Set at the end of Initialize; it stops a second Initialize and lets RefreshTree reconcile
    ''' projects.
    ''' </summary>
    Private Property Initialized As Boolean = False
    ''' <summary>
    ''' Right-button flag passed from MouseDown to NodeMouseClick.
    ''' </summary>
    Private Property RightMouseDown As Boolean = False

    ''' <summary>
    ''' Created with the control; Initialize sets its interval and handler and starts it, navigation
    ''' toggles Enabled around its VBE calls, RefreshTree stops it after an error, and Disposed
    ''' disposes it.
    ''' </summary>
    Private WithEvents _timer As New System.Timers.Timer

    ''' <summary>
    ''' Gives a code pane focus with the timer paused, so no refresh runs while the window is hidden
    ''' and shown again. Setting Enabled to True restarts the timer even if it had been stopped.
    ''' </summary>
    Private Sub SetFocusInCode(codepane As VBIDE.CodePane)

        If codepane IsNot Nothing Then
            With codepane
                _timer.Enabled = False
                .Window.Visible = False
                .Window.Visible = True
                _timer.Enabled = True
                .Window.SetFocus()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Navigates to a node with the timer paused: code nodes get a caret position, folders and
    ''' projects only activate their project. The timer is enabled again at the end, and PositionSet
    ''' may already have done so through SetFocusInCode.
    ''' </summary>
    Private Sub NodeDoubleClick(node As TreeNode)

        _timer.Enabled = False

        If node IsNot Nothing Then
            If TypeOf node.Tag Is String Then
                Select Case node.Tag
                    Case WordCodeItem, WordCodeModule
                        PositionSet(node)

                    Case WordFolder
                        PositionSet(node, False)
                End Select
            ElseIf TypeOf node.Tag Is VBIDE.VBProject Then
                PositionSet(node, False)
            End If
        End If

        _timer.Enabled = True

    End Sub

    ''' <summary>
    ''' TreeNode that can sort its own children by Text; every node the explorer creates below the
    ''' project level is one, and the TreeNodeEx casts throughout rely on that.
    ''' </summary>
    Friend Class TreeNodeEx
        Inherits TreeNode
        Implements IComparable(Of TreeNodeEx)

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub

        Public Sub Sort()
            ' Whole range and no comparer, so Array.Sort falls back on CompareTo below.
            Me.Sort(0, Me.Nodes.Count, Nothing)
        End Sub
        Public Sub Sort(ByVal index As Integer, ByVal count As Integer, ByVal comparer As IComparer(Of TreeNodeEx))
            ' Upper bound Count - 1 gives Count slots; with no children the bound is -1, an empty
            ' array. CopyTo needs every child to be a TreeNodeEx.
            Dim arrNodes(Me.Nodes.Count - 1) As TreeNodeEx
            Me.Nodes.CopyTo(arrNodes, 0)
            Array.Sort(arrNodes, index, count, comparer)
            ' The sorted nodes are put back by clearing and re-adding.
            Me.Nodes.Clear()
            Me.Nodes.AddRange(arrNodes)
        End Sub

        Public Function CompareTo(ByVal other As TreeNodeEx) As Integer Implements IComparable(Of TreeNodeEx).CompareTo
            ' Culture-aware comparison of the texts.
            Return Me.Text.CompareTo(other.Text)
        End Function

    End Class

    ''' <summary>
    ''' TreeView that turns on the native double-buffered drawing style as soon as its window handle
    ''' exists.
    ''' </summary>
    Public Class FlickerFreeTreeView
        Inherits TreeView
        ''' <summary>
        ''' TV_FIRST (&amp;H1100) plus the Win32 tree view message offsets; TVS_EX_DOUBLEBUFFER is
        ''' the double-buffering extended style bit.
        ''' </summary>
        Private Const TVM_SETEXTENDEDSTYLE As Integer = (&H1100 + 44)
        Private Const TVM_GETEXTENDEDSTYLE As Integer = (&H1100 + 45)
        Private Const TVS_EX_DOUBLEBUFFER As Integer = 4
        <DllImport("user32.dll", EntryPoint:="SendMessage")>
        Private Shared Function SendMessage(
        hWnd As IntPtr, msg As Integer, wp As IntPtr, lp As IntPtr) As IntPtr
        End Function
        ''' <summary>
        ''' Runs on every handle creation, so a recreated handle gets the style too.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(e As System.EventArgs)
            ' wParam is the mask of styles to change and lParam their new values, so only the
            ' double-buffer bit is set.
            SendMessage(Me.Handle, TVM_SETEXTENDEDSTYLE,
            New IntPtr(TVS_EX_DOUBLEBUFFER), New IntPtr(TVS_EX_DOUBLEBUFFER))
            MyBase.OnHandleCreated(e)
        End Sub
    End Class

End Class
