' Stand-in for the VB6 IDE extensibility object model (VBIDE), which cannot be had here (a COM library of the Windows VB6 IDE): an in-memory IDE of projects, components, code modules, panes and windows, written from the add-in's calls.
Option Strict Off

Namespace VBIDE
    ''' <summary>
    ''' An in-memory VBE owns the projects collection, the window list, the code panes, the command
    ''' bars and the event source. Projects hold components, and each component owns a CodeModule.
    ''' That module's pane and code window are made on first access to CodePane and are registered
    ''' then with the VBE's CodePanes and Windows. Showing a pane makes its component, project and
    ''' window the active ones and raises ActiveCodePaneChanged. Every edit to a module clears its
    ''' cached procedure list, marks the component unsaved and raises Changed. The collections index
    ''' through one shared lookup that takes a 1-based number or a case-insensitive name.
    ''' </summary>
    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
        vbext_pk_Let = 1
        vbext_pk_Set = 2
        vbext_pk_Get = 3
    End Enum
    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
        vbext_ct_ClassModule = 2
        vbext_ct_MSForm = 3
        vbext_ct_ResFile = 4
        vbext_ct_VBForm = 5
        vbext_ct_VBMDIForm = 6
        vbext_ct_PropPage = 7
        vbext_ct_UserControl = 8
        vbext_ct_DocObject = 9
        vbext_ct_RelatedDocument = 10
        vbext_ct_ActiveXDesigner = 11
    End Enum
    Public Enum vbext_WindowType
        vbext_wt_CodeWindow = 0
        vbext_wt_Designer = 1
        vbext_wt_Browser = 2
        vbext_wt_Watch = 3
        vbext_wt_Locals = 4
        vbext_wt_Immediate = 5
        vbext_wt_ProjectWindow = 6
        vbext_wt_PropertyWindow = 7
        vbext_wt_Find = 8
        vbext_wt_FindReplace = 9
        vbext_wt_Toolbox = 10
        vbext_wt_LinkedWindowFrame = 11
        vbext_wt_MainWindow = 12
        vbext_wt_ToolWindow = 15
    End Enum
    Public Enum vbext_ConnectMode
        vbext_cm_AfterStartup = 0
        vbext_cm_Startup = 1
        vbext_cm_External = 2
        vbext_cm_CommandLine = 3
    End Enum
    Public Enum vbext_DisconnectMode
        vbext_dm_HostShutdown = 0
        vbext_dm_UserClosed = 1
    End Enum
    Public Enum vbext_VBAMode
        vbext_vm_Run = 0
        vbext_vm_Break = 1
        vbext_vm_Design = 2
    End Enum
    Public Interface IDTExtensibility
        Sub OnConnection(Application As Object, ConnectMode As vbext_ConnectMode, AddInInst As AddIn, ByRef custom As Array)
        Sub OnDisconnection(RemoveMode As vbext_DisconnectMode, ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
    End Interface

    ''' <summary>The items of an IDE collection, counted and enumerated over a snapshot.</summary>
    Public MustInherit Class ItemList(Of T)
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock Items
                Return Items.ToList().GetEnumerator()
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Empty in this stub, while the IDE's AddIn object has members such as ProgId, Description,
    ''' Connect and Object.
    ''' </summary>
    Public Class AddIn
    End Class

    ''' <summary>The IDE itself. A host creates one, adds projects through VBProjects.Add and watches
    ''' ActiveCodePaneChanged, CodeModule.Changed and CodePane.SelectionChanged to mirror the code.</summary>
    Public Class VBE
        Private _activePane As CodePane
        Private _activeProject As VBProject
        Private _selected As VBComponent
        Public ReadOnly Property VBProjects As VBProjects
        Public ReadOnly Property CodePanes As New CodePanes()
        Public ReadOnly Property Windows As _Windows
        Public ReadOnly Property CommandBars As New Office.CommandBars()
        Public ReadOnly Property Events As New Events()
        Public ReadOnly Property MainWindow As Window
        Public ReadOnly Property ActiveWindow As Window
        ''' <summary>The editor option Require Variable Declaration: new modules then start with Option Explicit.</summary>
        Public Property RequireVariableDeclaration As Boolean
        Public Event ActiveCodePaneChanged As EventHandler

        Public Sub New()
            VBProjects = New VBProjects(Me)
            Windows = New _Windows(Me)
            MainWindow = Windows.Add(New Window(Me, vbext_WindowType.vbext_wt_MainWindow, Nothing))
            MainWindow.CaptionSource = Function() "Microsoft Visual Basic [" & If(ActiveVBProject Is Nothing, "design", ActiveVBProject.Mode.ToString().Substring(9).ToLower()) & "]"
            MainWindow.Visible = True
            Windows.Add(New Window(Me, vbext_WindowType.vbext_wt_ProjectWindow, "Project")).Visible = True
            Windows.Add(New Window(Me, vbext_WindowType.vbext_wt_PropertyWindow, "Properties")).Visible = True
            Windows.Add(New Window(Me, vbext_WindowType.vbext_wt_Immediate, "Immediate"))
            _ActiveWindow = MainWindow
            AddBuiltInCommands()
        End Sub

        Public Property ActiveVBProject As VBProject
            Get
                Return _activeProject
            End Get
            Set(value As VBProject)
                _activeProject = value
            End Set
        End Property

        ''' <summary>Setting a pane shows it and makes its window, component and project the active ones.</summary>
        Public Property ActiveCodePane As CodePane
            Get
                Return _activePane
            End Get
            Set(value As CodePane)
                If value IsNot Nothing Then
                    value.Window.Visible = True
                    _ActiveWindow = value.Window
                    SelectComponent(value.CodeModule.Parent)
                End If
                If value IsNot _activePane Then
                    _activePane = value
                    RaiseEvent ActiveCodePaneChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>The component last selected (activated or shown); falls back on the active pane's.</summary>
        Public ReadOnly Property SelectedVBComponent As VBComponent
            Get
                If _selected IsNot Nothing AndAlso _selected.Collection IsNot Nothing Then Return _selected
                If _activePane IsNot Nothing AndAlso _activePane.CodeModule.Parent.Collection IsNot Nothing Then Return _activePane.CodeModule.Parent
                Return Nothing
            End Get
        End Property

        Friend Sub SelectComponent(c As VBComponent)
            _selected = c
            If c.Collection IsNot Nothing Then ActiveVBProject = c.Collection.Parent
        End Sub

        Friend Sub Activate(w As Window)
            _ActiveWindow = w
            If w.Pane IsNot Nothing Then ActiveCodePane = w.Pane
        End Sub

        ''' <summary>Closes a code pane: it leaves CodePanes and Windows, and stops being active.</summary>
        Friend Sub ClosePane(pane As CodePane)
            CodePanes.Items.Remove(pane)
            Windows.Remove(pane.Window)
            pane.CodeModule.DropPane()
            If ActiveWindow Is pane.Window Then _ActiveWindow = MainWindow
            If _activePane Is pane Then ActiveCodePane = Nothing
        End Sub

        Private Function WindowOfType(t As vbext_WindowType) As Window
            Return Windows.Cast(Of Window)().FirstOrDefault(Function(w) w.Type = t)
        End Function

        ' The IDE's own commands, reachable through CommandBars.FindControl(Id) or a bar's Controls(caption).
        Private Sub AddBuiltInCommands()
            Dim project = CommandBars.AddBuiltIn("Project Window", Office.MsoBarPosition.msoBarPopup)
            BuiltIn(project.Controls, 2558, "View &Code", Sub() If SelectedVBComponent IsNot Nothing Then SelectedVBComponent.CodeModule.CodePane.Show())
            BuiltIn(project.Controls, 2553, "View &Object", AddressOf ShowDesigner)
            BuiltIn(project.Controls, 2578, "P&roperties...", Sub() WindowOfType(vbext_WindowType.vbext_wt_PropertyWindow).SetFocus())
            Dim insert = project.Controls.Add(Type:=Office.MsoControlType.msoControlPopup)
            insert.MakeBuiltIn(32804, "I&nsert", Nothing)
            Dim inner = CType(insert, Office.CommandBarPopup).Controls
            BuiltIn(inner, 559, "&Procedure...", AddressOf AddProcedure)
            BuiltIn(inner, 3039, "&Module", Sub() AddComponent(vbext_ComponentType.vbext_ct_StdModule))
            BuiltIn(inner, 2579, "&Class Module", Sub() AddComponent(vbext_ComponentType.vbext_ct_ClassModule))
            BuiltIn(inner, 512, "&Form", Sub() AddComponent(vbext_ComponentType.vbext_ct_VBForm))
            ' Import, Export and Print need a file dialog or a printer, which the add-in supplies itself.
            BuiltIn(project.Controls, 524, "&Import File...", Nothing)
            BuiltIn(project.Controls, 525, "&Export File...", Nothing)
            BuiltIn(project.Controls, 746, "&Remove", Sub() If SelectedVBComponent IsNot Nothing Then SelectedVBComponent.Collection.Remove(SelectedVBComponent)).CaptionSource =
                Function() If(SelectedVBComponent Is Nothing, "&Remove", "&Remove " & SelectedVBComponent.Name & "...")
            BuiltIn(project.Controls, 4, "&Print...", Nothing)
            Dim view = CommandBars.AddBuiltIn("View", Office.MsoBarPosition.msoBarTop)
            BuiltIn(view.Controls, 2558, "&Code", Sub() If SelectedVBComponent IsNot Nothing Then SelectedVBComponent.CodeModule.CodePane.Show())
            BuiltIn(view.Controls, 2553, "&Object", AddressOf ShowDesigner)
            BuiltIn(view.Controls, 1, "&Immediate Window", Sub() WindowOfType(vbext_WindowType.vbext_wt_Immediate).SetFocus())
            BuiltIn(view.Controls, 1, "Project E&xplorer", Sub() WindowOfType(vbext_WindowType.vbext_wt_ProjectWindow).SetFocus())
            BuiltIn(view.Controls, 1, "Properties &Window", Sub() WindowOfType(vbext_WindowType.vbext_wt_PropertyWindow).SetFocus())
            Dim run = CommandBars.AddBuiltIn("Run", Office.MsoBarPosition.msoBarTop)
            BuiltIn(run.Controls, 1, "&Reset", Sub()
                                                   For Each p As VBProject In VBProjects
                                                       p.Mode = vbext_VBAMode.vbext_vm_Design
                                                   Next
                                               End Sub)
        End Sub

        Private Shared Function BuiltIn(controls As Office.CommandBarControls, id As Integer, caption As String, action As Action) As Office.CommandBarControl
            Dim c = controls.Add(Type:=Office.MsoControlType.msoControlButton)
            c.MakeBuiltIn(id, caption, action)
            Return c
        End Function

        Private Sub ShowDesigner()
            Dim c = SelectedVBComponent
            If c IsNot Nothing AndAlso c.Designer IsNot Nothing Then c.DesignerWindow().SetFocus()
        End Sub

        Private Sub AddComponent(type As vbext_ComponentType)
            If ActiveVBProject IsNot Nothing Then ActiveVBProject.VBComponents.Add(type).Activate()
        End Sub

        ' Appends an empty public Sub named ProcedureN to the active (or selected) module, caret in its body.
        Private Sub AddProcedure()
            Dim pane = If(ActiveCodePane, If(SelectedVBComponent Is Nothing, Nothing, SelectedVBComponent.CodeModule.CodePane))
            If pane Is Nothing Then Exit Sub
            Dim m = pane.CodeModule, n = 1
            While m.HasProc("Procedure" & n)
                n += 1
            End While
            Dim at = m.CountOfLines + 1
            m.InsertLines(at, If(at > 1, vbCrLf, "") & "Public Sub Procedure" & n & "()" & vbCrLf & vbCrLf & "End Sub")
            pane.Show()
            at = m.ProcBodyLine("Procedure" & n, vbext_ProcKind.vbext_pk_Proc) + 1
            pane.SetSelection(at, 1, at, 1)
        End Sub
    End Class

    ''' <summary>
    ''' Only CommandBarEvents is offered here, while the VB6 IDE's Events object also gives sources
    ''' such as ReferencesEvents, VBComponentsEvents and VBProjectsEvents.
    ''' </summary>
    Public Class Events
        Private ReadOnly _table As New Runtime.CompilerServices.ConditionalWeakTable(Of Office.CommandBarControl, Global.VBIDE.CommandBarEvents)

        ''' <summary>The one event source of an Office control: its Click fires whenever the control is executed.</summary>
        Public ReadOnly Property CommandBarEvents(CommandBarControl As Object) As Global.VBIDE.CommandBarEvents
            Get
                If CommandBarControl Is Nothing Then Return Nothing
                Return _table.GetValue(CType(CommandBarControl, Office.CommandBarControl), Function(c) New Global.VBIDE.CommandBarEvents(c))
            End Get
        End Property
    End Class

    Public Class CommandBarEvents
        Public Event Click(CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean)

        Friend Sub New(control As Office.CommandBarControl)
            AddHandler control.Click, AddressOf OnClick
        End Sub

        Private Sub OnClick(ctrl As Office.CommandBarControl, ByRef cancelDefault As Boolean)
            Dim handled As Boolean = False
            RaiseEvent Click(ctrl, handled, cancelDefault)
        End Sub
    End Class

    Public Class VBProjects
        Inherits ItemList(Of VBProject)
        Public ReadOnly Property VBE As VBE

        Friend Sub New(vbe As VBE)
            _VBE = vbe
        End Sub

        Default Public ReadOnly Property Item(index As Object) As VBProject
            Get
                Return Lookup(Items, index, Function(p) p.Name, "project")
            End Get
        End Property

        ''' <summary>A new empty project named ProjectN; the first one added becomes the active project.</summary>
        Public Function Add(Optional Type As Object = Nothing, Optional Exclusive As Boolean = False) As VBProject
            ' Both Type and Exclusive are ignored here, so every project is the same empty kind;
            ' the IDE's VBProjects.Add creates a project of the requested project type.
            Dim n = 1
            While Items.Any(Function(p) String.Equals(p.Name, "Project" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            End While
            Dim project As New VBProject(Me, "Project" & n)
            Items.Add(project)
            If VBE.ActiveVBProject Is Nothing Then VBE.ActiveVBProject = project
            Return project
        End Function

        Public Sub Remove(lpc As VBProject)
            For Each c As VBComponent In lpc.VBComponents
                lpc.VBComponents.Remove(c)
            Next
            Items.Remove(lpc)
            If VBE.ActiveVBProject Is lpc Then VBE.ActiveVBProject = Items.FirstOrDefault()
        End Sub

        ' Item by 1-based number or by name (case-insensitive); anything else throws.
        Friend Shared Function Lookup(Of T)(items As List(Of T), index As Object, name As Func(Of T, String), what As String) As T
            SyncLock items
                If TypeOf index Is String Then
                    For Each x In items
                        If String.Equals(name(x), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return x
                    Next
                    Throw New ArgumentException("No " & what & " named '" & CStr(index) & "'.")
                End If
                Dim i = CInt(index)
                If i < 1 OrElse i > items.Count Then Throw New IndexOutOfRangeException("No " & what & " number " & i & ".")
                Return items(i - 1)
            End SyncLock
        End Function
    End Class

    Public Class VBProject
        Private _buildFileName As String
        Public Property Name As String
        ''' <summary>The .vbp path; empty for a project never saved. Settable here so a host can load one.</summary>
        Public Property FileName As String = ""
        Public Property Mode As vbext_VBAMode = vbext_VBAMode.vbext_vm_Design
        Public ReadOnly Property Collection As VBProjects
        Public ReadOnly Property VBComponents As VBComponents
        Public ReadOnly Property References As New References()

        Friend Sub New(collection As VBProjects, name As String)
            _Collection = collection
            _Name = name
            _VBComponents = New VBComponents(Me)
            ' These four default references get an empty FullPath in this stub, whereas the IDE
            ' reports the path of each referenced library file.
            For Each r In {"VBA", "VBRUN", "VB", "stdole"}
                References.Items.Add(New Reference(r, ""))
            Next
        End Sub

        Public ReadOnly Property VBE As VBE
            Get
                Return Collection.VBE
            End Get
        End Property

        ''' <summary>The file a build writes: set explicitly, or the project file (or name) with .exe.</summary>
        Public Property BuildFileName As String
            Get
                If Not String.IsNullOrEmpty(_buildFileName) Then Return _buildFileName
                If String.IsNullOrEmpty(FileName) Then Return Name & ".exe"
                Return Path.ChangeExtension(FileName, ".exe")
            End Get
            Set(value As String)
                _buildFileName = value
            End Set
        End Property
    End Class

    Public Class Reference
        Public ReadOnly Property Name As String
        Public ReadOnly Property FullPath As String

        Friend Sub New(name As String, fullPath As String)
            _Name = name
            _FullPath = fullPath
        End Sub
    End Class

    Public Class References
        Inherits ItemList(Of Reference)

        Default Public ReadOnly Property Item(index As Object) As Reference
            Get
                Return VBProjects.Lookup(Items, index, Function(r) r.Name, "reference")
            End Get
        End Property

        ''' <summary>
        ''' The reference is named after the file name without its extension, while the IDE names it
        ''' from the type library's own name and loads that library, which this stub never reads.
        ''' </summary>
        Public Function AddFromFile(FileName As String) As Reference
            Dim r As New Reference(Path.GetFileNameWithoutExtension(FileName), FileName)
            Items.Add(r)
            Return r
        End Function

        Public Sub Remove(Reference As Reference)
            Items.Remove(Reference)
        End Sub
    End Class

    Public Class _VBComponents
        Inherits ItemList(Of VBComponent)
        Public ReadOnly Property Parent As VBProject

        Friend Sub New(parent As VBProject)
            _Parent = parent
        End Sub

        Default Public ReadOnly Property Item(index As Object) As VBComponent
            Get
                Return VBProjects.Lookup(Items, index, Function(c) c.Name, "component")
            End Get
        End Property

        ''' <summary>A new component named after its type: Module1, Class1, Form1 ...; empty, or holding
        ''' Option Explicit when the IDE requires variable declaration.</summary>
        Public Function Add(ComponentType As vbext_ComponentType) As VBComponent
            Dim stem As String = Nothing
            If Not BaseNames.TryGetValue(ComponentType, stem) Then stem = "Component"
            Dim c = AddNew(ComponentType, UniqueName(stem, True), Nothing, Nothing)
            If Parent.VBE.RequireVariableDeclaration Then c.CodeModule.InsertLines(1, "Option Explicit")
            Return c
        End Function

        Public Sub Remove(VBComponent As VBComponent)
            SyncLock Items
                If Not Items.Remove(VBComponent) Then Exit Sub
            End SyncLock
            VBComponent.Detach()
        End Sub

        ''' <summary>Reads an exported module (.bas, .cls, .frm ...) into a new component named by its
        ''' VB_Name attribute (or the file name), renamed with a number if that name is taken.</summary>
        Public Function Import(FileName As String) As VBComponent
            Dim lines = SplitLines(ReadText(FileName))
            If lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)
            Dim i = 0, header As New List(Of String), attributes As New List(Of String), name = Path.GetFileNameWithoutExtension(FileName)
            If lines.Count > 0 AndAlso lines(0).StartsWith("VERSION ", StringComparison.OrdinalIgnoreCase) Then
                ' The header: VERSION, then (for forms) Object lines and one Begin ... End block.
                Dim depth = 0
                Do
                    Dim t = lines(i).Trim()
                    If Regex.IsMatch(t, "^(Begin|BeginProperty)\b", RegexOptions.IgnoreCase) Then depth += 1
                    If Regex.IsMatch(t, "^(End|EndProperty)$", RegexOptions.IgnoreCase) Then depth -= 1
                    header.Add(lines(i))
                    i += 1
                Loop While i < lines.Count AndAlso Not (depth <= 0 AndAlso lines(i).StartsWith("Attribute ", StringComparison.OrdinalIgnoreCase))
            End If
            While i < lines.Count AndAlso lines(i).StartsWith("Attribute ", StringComparison.OrdinalIgnoreCase)
                Dim m = Regex.Match(lines(i), "^Attribute\s+VB_Name\s*=\s*""([^""]*)""", RegexOptions.IgnoreCase)
                If m.Success Then name = m.Groups(1).Value Else attributes.Add(lines(i))
                i += 1
            End While
            ' Member attributes (Attribute Item.VB_UserMemId = 0) are not shown in a code module.
            Dim code = lines.Skip(i).Where(Function(l) Not Regex.IsMatch(l, "^Attribute\s+[\w\.]+\s*=", RegexOptions.IgnoreCase)).ToList()
            Dim type As vbext_ComponentType
            Select Case Path.GetExtension(FileName).ToLowerInvariant()
                Case ".cls" : type = vbext_ComponentType.vbext_ct_ClassModule
                Case ".frm"
                    Dim begin = header.FirstOrDefault(Function(l) l.TrimStart().StartsWith("Begin ", StringComparison.OrdinalIgnoreCase))
                    type = If(begin Is Nothing OrElse begin.Contains("VB.Form"), vbext_ComponentType.vbext_ct_VBForm,
                           If(begin.Contains("VB.MDIForm"), vbext_ComponentType.vbext_ct_VBMDIForm, vbext_ComponentType.vbext_ct_MSForm))
                Case ".ctl" : type = vbext_ComponentType.vbext_ct_UserControl
                Case ".pag" : type = vbext_ComponentType.vbext_ct_PropPage
                Case ".dob" : type = vbext_ComponentType.vbext_ct_DocObject
                Case ".dsr" : type = vbext_ComponentType.vbext_ct_ActiveXDesigner
                Case Else
                    type = If(header.Count > 0 AndAlso header(0).ToUpperInvariant().Contains("CLASS"), vbext_ComponentType.vbext_ct_ClassModule, vbext_ComponentType.vbext_ct_StdModule)
            End Select
            Dim c = AddNew(type, UniqueName(name, False), header, attributes)
            c.CodeModule.Load(code)
            c.Saved = True
            Return c
        End Function

        ''' <summary>Adds a file to the project: a module file is imported, a related document is only listed.</summary>
        Public Function AddFile(FileName As String, Optional IsRelatedDocument As Boolean = False) As VBComponent
            If Not IsRelatedDocument Then Return Import(FileName)
            Return AddNew(vbext_ComponentType.vbext_ct_RelatedDocument, UniqueName(Path.GetFileName(FileName), False), Nothing, Nothing)
        End Function

        Private Function AddNew(type As vbext_ComponentType, name As String, header As List(Of String), attributes As List(Of String)) As VBComponent
            Dim c As New VBComponent(CType(Me, VBComponents), type, name, header, attributes)
            SyncLock Items
                Items.Add(c)
            End SyncLock
            Return c
        End Function

        Friend Function Contains(name As String, except As VBComponent) As Boolean
            Return Items.Any(Function(c) c IsNot except AndAlso String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' stem1, stem2 ... when numbered; otherwise stem itself if free, else stem1, stem2 ...
        Private Function UniqueName(stem As String, numbered As Boolean) As String
            If Not numbered AndAlso Not Contains(stem, Nothing) Then Return stem
            Dim n = 1
            While Contains(stem & n, Nothing)
                n += 1
            End While
            Return stem & n
        End Function

        Private Shared ReadOnly BaseNames As New Dictionary(Of vbext_ComponentType, String) From {
            {vbext_ComponentType.vbext_ct_StdModule, "Module"}, {vbext_ComponentType.vbext_ct_ClassModule, "Class"},
            {vbext_ComponentType.vbext_ct_MSForm, "UserForm"}, {vbext_ComponentType.vbext_ct_VBForm, "Form"},
            {vbext_ComponentType.vbext_ct_VBMDIForm, "MDIForm"}, {vbext_ComponentType.vbext_ct_PropPage, "PropertyPage"},
            {vbext_ComponentType.vbext_ct_UserControl, "UserControl"}, {vbext_ComponentType.vbext_ct_DocObject, "UserDocument"},
            {vbext_ComponentType.vbext_ct_ActiveXDesigner, "Designer"}}

        ' VB6 files are ANSI; UTF-8 (with or without BOM) is read as such.
        Friend Shared Function ReadText(fileName As String) As String
            Dim bytes = File.ReadAllBytes(fileName)
            Try
                Return New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
            Catch ex As DecoderFallbackException
                Return AnsiEncoding.GetString(bytes)
            End Try
        End Function

        Friend Shared ReadOnly Property AnsiEncoding As Encoding
            Get
                Try
                    Return Encoding.GetEncoding(1252)
                Catch ex As Exception
                    Return Encoding.UTF8
                End Try
            End Get
        End Property

        Friend Shared Function SplitLines(text As String) As List(Of String)
            Return Regex.Split(If(text, ""), "\r\n|\n|\r").ToList()
        End Function
    End Class

    Public Class VBComponents
        Inherits _VBComponents

        Friend Sub New(parent As VBProject)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class VBComponent
        Private _name As String
        Private _designerWindow As Window
        Private ReadOnly _header As List(Of String)
        Private ReadOnly _attributes As List(Of String)
        Friend ReadOnly Vbe As VBE
        ''' <summary>The components collection holding this one; Nothing once removed.</summary>
        Public ReadOnly Property Collection As VBComponents
        Public ReadOnly Property Type As vbext_ComponentType
        Public ReadOnly Property CodeModule As CodeModule
        Public ReadOnly Property Properties As Properties
        ''' <summary>False once the code changes; True after loading or SaveAs.</summary>
        Public Property Saved As Boolean

        Friend Sub New(collection As VBComponents, type As vbext_ComponentType, name As String, header As List(Of String), attributes As List(Of String))
            _Collection = collection
            Vbe = collection.Parent.VBE
            _Type = type
            _name = name
            _attributes = If(attributes, New List(Of String))
            _header = header
            If (_header Is Nothing OrElse _header.Count = 0) AndAlso type = vbext_ComponentType.vbext_ct_ClassModule Then
                _header = New List(Of String) From {"VERSION 1.0 CLASS", "BEGIN", "  MultiUse = -1  'True", "END"}
            End If
            Dim kind = DesignerKind
            If (_header Is Nothing OrElse _header.Count = 0) AndAlso kind IsNot Nothing Then
                _header = New List(Of String) From {"VERSION 5.00", "Begin VB." & kind & " " & name, "   Caption         =   """ & name & """", "End"}
            End If
            _CodeModule = New CodeModule(Me)
            ' A component's Properties holds only Name here, whereas a form or other designer in
            ' the IDE exposes all its designer properties through this collection.
            _Properties = New Properties(New [Property]("Name", Function() Me.Name, Sub(v) Me.Name = CStr(v)))
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Not Regex.IsMatch(If(value, ""), "^[A-Za-z]\w{0,39}$") Then Throw New ArgumentException("'" & value & "' is not a valid name.")
                If Collection IsNot Nothing AndAlso Collection.Contains(value, Me) Then Throw New ArgumentException("Name '" & value & "' conflicts with an existing component.")
                _name = value
            End Set
        End Property

        ' The designer class written in a form-like file's Begin line; Nothing for code-only components.
        Private ReadOnly Property DesignerKind As String
            Get
                Select Case Type
                    Case vbext_ComponentType.vbext_ct_VBForm : Return "Form"
                    Case vbext_ComponentType.vbext_ct_VBMDIForm : Return "MDIForm"
                    Case vbext_ComponentType.vbext_ct_UserControl : Return "UserControl"
                    Case vbext_ComponentType.vbext_ct_PropPage : Return "PropertyPage"
                    Case vbext_ComponentType.vbext_ct_DocObject : Return "UserDocument"
                    Case vbext_ComponentType.vbext_ct_MSForm, vbext_ComponentType.vbext_ct_ActiveXDesigner : Return "Designer"
                    Case Else : Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>For components with a visual designer, the designer's description (the file header
        ''' block, as text); Nothing for standard and class modules.</summary>
        Public ReadOnly Property Designer As Object
            Get
                ' Returns the header text rather than a designer object, so callers cannot reach
                ' the controls the IDE's Designer object would expose.
                If DesignerKind Is Nothing Then Return Nothing
                Return String.Join(vbCrLf, _header)
            End Get
        End Property

        Public Function DesignerWindow() As Window
            If DesignerKind Is Nothing Then Throw New InvalidOperationException(Name & " has no designer.")
            If _designerWindow Is Nothing Then
                _designerWindow = Vbe.Windows.Add(New Window(Vbe, vbext_WindowType.vbext_wt_Designer, Nothing))
                _designerWindow.CaptionSource = Function() ProjectName() & " - " & Name & " (" & DesignerKind & ")"
            End If
            Return _designerWindow
        End Function

        Friend Function ProjectName() As String
            Return If(Collection Is Nothing, "", Collection.Parent.Name)
        End Function

        ''' <summary>Selects the component and makes its code pane the active one.</summary>
        Public Sub Activate()
            Vbe.SelectComponent(Me)
            CodeModule.CodePane.Show()
        End Sub

        ''' <summary>Writes the component as VB6 does: header block (classes, forms), Attribute lines, code.</summary>
        Public Sub Export(FileName As String)
            Dim text As New List(Of String)
            If _header IsNot Nothing Then text.AddRange(_header)
            text.Add("Attribute VB_Name = """ & Name & """")
            text.AddRange(_attributes)
            If CodeModule.CountOfLines > 0 Then text.Add(CodeModule.Lines(1, CodeModule.CountOfLines))
            File.WriteAllText(FileName, String.Join(vbCrLf, text) & vbCrLf, _VBComponents.AnsiEncoding)
        End Sub

        Public Sub SaveAs(FileName As String)
            Export(FileName)
            Saved = True
        End Sub

        Friend Sub Detach()
            If CodeModule.HasPane Then CodeModule.CodePane.Window.Close()
            If _designerWindow IsNot Nothing Then Vbe.Windows.Remove(_designerWindow)
            _Collection = Nothing
        End Sub
    End Class

    Public Class Properties
        Implements IEnumerable
        Private ReadOnly _items As List(Of [Property])

        Friend Sub New(ParamArray items As [Property]())
            _items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As [Property]
            Get
                Return VBProjects.Lookup(_items, index, Function(p) p.Name, "property")
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class [Property]
        Private ReadOnly _get As Func(Of Object)
        Private ReadOnly _set As Action(Of Object)
        Public ReadOnly Property Name As String

        Friend Sub New(name As String, getter As Func(Of Object), setter As Action(Of Object))
            _Name = name
            _get = getter
            _set = setter
        End Sub

        Public Property Value As Object
            Get
                Return _get()
            End Get
            Set(value As Object)
                _set(value)
            End Set
        End Property
    End Class

    ''' <summary>A module's code as a list of lines (1-based). Procedures are found by parsing the
    ''' Sub/Function/Property headers and their End lines; Changed fires after every edit.</summary>
    Public Class CodeModule
        Private Class Proc
            Public Name As String, Kind As vbext_ProcKind, StartLine As Integer, BodyLine As Integer, EndLine As Integer
        End Class

        Private Shared ReadOnly HeaderPattern As New Regex("^\s*(?:(?:Public|Private|Friend)\s+)?(?:Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s+([A-Za-z_]\w*)", RegexOptions.IgnoreCase)
        Private Shared ReadOnly EndPattern As New Regex("^\s*(?:\d+\s+)?End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase)
        Private ReadOnly _lines As New List(Of String)
        Private _procs As List(Of Proc)
        Private _pane As CodePane
        Public ReadOnly Property Parent As VBComponent
        Public Event Changed As EventHandler

        Friend Sub New(parent As VBComponent)
            _Parent = parent
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Parent.Name
            End Get
        End Property

        ''' <summary>The module's pane, opened (hidden, not active) on first use.</summary>
        Public ReadOnly Property CodePane As CodePane
            Get
                If _pane Is Nothing Then
                    _pane = New CodePane(Me)
                    Parent.Vbe.CodePanes.Items.Add(_pane)
                    Parent.Vbe.Windows.Add(_pane.Window)
                End If
                Return _pane
            End Get
        End Property

        Friend ReadOnly Property HasPane As Boolean
            Get
                Return _pane IsNot Nothing
            End Get
        End Property

        Friend Sub DropPane()
            _pane = Nothing
        End Sub

        Public ReadOnly Property CountOfLines As Integer
            Get
                SyncLock _lines
                    Return _lines.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>The lines start .. start+count-1 that exist, joined with vbCrLf.</summary>
        Public ReadOnly Property Lines(StartLine As Integer, Count As Integer) As String
            Get
                SyncLock _lines
                    Dim first = Math.Max(StartLine, 1), last = Math.Min(StartLine + Count - 1, _lines.Count)
                    If last < first Then Return ""
                    Return String.Join(vbCrLf, _lines.GetRange(first - 1, last - first + 1))
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(StartLine As Integer, Count As Integer) As String
            Get
                Return Lines(StartLine, Count)
            End Get
        End Property

        ''' <summary>Lines before the first procedure's start line (all lines up to the last non-blank one
        ''' when there is no procedure).</summary>
        Public ReadOnly Property CountOfDeclarationLines As Integer
            Get
                SyncLock _lines
                    Dim procs = Parse()
                    If procs.Count > 0 Then Return procs(0).StartLine - 1
                    Dim n = _lines.Count
                    While n > 0 AndAlso _lines(n - 1).Trim() = ""
                        n -= 1
                    End While
                    Return n
                End SyncLock
            End Get
        End Property

        ''' <summary>The procedure whose lines (ProcStartLine .. End line) hold Line, and its kind;
        ''' "" (kind vbext_pk_Proc) for the declarations and lines outside any procedure.</summary>
        Public Function ProcOfLine(Line As Integer, ByRef ProcKind As vbext_ProcKind) As String
            SyncLock _lines
                For Each p In Parse()
                    If Line >= p.StartLine AndAlso Line <= p.EndLine Then
                        ProcKind = p.Kind
                        Return p.Name
                    End If
                Next
            End SyncLock
            ProcKind = vbext_ProcKind.vbext_pk_Proc
            Return ""
        End Function

        ''' <summary>First line of the procedure, taking in the blank and comment lines right above its header.</summary>
        Public Function ProcStartLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Return Find(ProcName, ProcKind).StartLine
        End Function

        ''' <summary>The line of the procedure's Sub/Function/Property header.</summary>
        Public Function ProcBodyLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Return Find(ProcName, ProcKind).BodyLine
        End Function

        ''' <summary>Lines from ProcStartLine to the End line, inclusive.</summary>
        Public Function ProcCountLines(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Dim p = Find(ProcName, ProcKind)
            Return p.EndLine - p.StartLine + 1
        End Function

        Friend Function HasProc(name As String) As Boolean
            SyncLock _lines
                Return Parse().Any(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        ''' <summary>Inserts Code (one or more lines split at CR/LF) before Line; CountOfLines+1 (or more) appends.</summary>
        Public Sub InsertLines(Line As Integer, Code As String)
            If Line < 1 Then Throw New ArgumentOutOfRangeException(NameOf(Line), "Line numbers start at 1.")
            SyncLock _lines
                _lines.InsertRange(Math.Min(Line, _lines.Count + 1) - 1, _VBComponents.SplitLines(Code))
            End SyncLock
            OnChanged()
        End Sub

        Public Sub DeleteLines(StartLine As Integer, Optional Count As Integer = 1)
            SyncLock _lines
                If StartLine < 1 OrElse StartLine > _lines.Count Then Throw New ArgumentOutOfRangeException(NameOf(StartLine), "No line " & StartLine & ".")
                _lines.RemoveRange(StartLine - 1, Math.Max(0, Math.Min(Count, _lines.Count - StartLine + 1)))
            End SyncLock
            OnChanged()
        End Sub

        ''' <summary>Replaces one line by Code, which may hold several lines.</summary>
        Public Sub ReplaceLine(Line As Integer, Code As String)
            SyncLock _lines
                If Line < 1 OrElse Line > _lines.Count Then Throw New ArgumentOutOfRangeException(NameOf(Line), "No line " & Line & ".")
                _lines.RemoveAt(Line - 1)
                _lines.InsertRange(Line - 1, _VBComponents.SplitLines(Code))
            End SyncLock
            OnChanged()
        End Sub

        ''' <summary>Adds Code right after the declarations section.</summary>
        Public Sub AddFromString(Code As String)
            InsertLines(CountOfDeclarationLines + 1, Code)
        End Sub

        Friend Sub Load(code As IEnumerable(Of String))
            SyncLock _lines
                _lines.Clear()
                _lines.AddRange(code)
            End SyncLock
            OnChanged()
        End Sub

        Private Sub OnChanged()
            SyncLock _lines
                _procs = Nothing
            End SyncLock
            Parent.Saved = False
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Function Find(name As String, kind As vbext_ProcKind) As Proc
            SyncLock _lines
                Dim p = Parse().FirstOrDefault(Function(x) x.Kind = kind AndAlso String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If p Is Nothing Then Throw New ArgumentException("No " & kind.ToString() & " procedure named '" & name & "' in " & Parent.Name & ".")
                Return p
            End SyncLock
        End Function

        Private Shared Function IsBlankOrComment(line As String) As Boolean
            Dim t = line.Trim()
            Return t = "" OrElse t.StartsWith("'") OrElse Regex.IsMatch(t, "^Rem(\s|$)", RegexOptions.IgnoreCase)
        End Function

        ' Called under SyncLock _lines; cached until the next edit.
        Private Function Parse() As List(Of Proc)
            If _procs IsNot Nothing Then Return _procs
            Dim procs As New List(Of Proc), i = 0, previousEnd = 0
            While i < _lines.Count
                ' Join a logical line continued with " _".
                Dim logical = _lines(i), last = i
                While logical.TrimEnd().EndsWith(" _") AndAlso last + 1 < _lines.Count
                    last += 1
                    logical = logical.TrimEnd().TrimEnd("_"c) & " " & _lines(last)
                End While
                Dim m = HeaderPattern.Match(logical)
                If Not m.Success Then
                    i = last + 1
                    Continue While
                End If
                Dim p As New Proc With {.Name = m.Groups(3).Value, .BodyLine = i + 1, .StartLine = i + 1}
                Select Case m.Groups(2).Value.ToLowerInvariant()
                    Case "get" : p.Kind = vbext_ProcKind.vbext_pk_Get
                    Case "let" : p.Kind = vbext_ProcKind.vbext_pk_Let
                    Case "set" : p.Kind = vbext_ProcKind.vbext_pk_Set
                    Case Else : p.Kind = vbext_ProcKind.vbext_pk_Proc
                End Select
                While p.StartLine - 1 > previousEnd AndAlso IsBlankOrComment(_lines(p.StartLine - 2))
                    p.StartLine -= 1
                End While
                ' The End line; a procedure left open ends before the next header or at the module end.
                Dim k = last + 1
                p.EndLine = _lines.Count
                While k < _lines.Count
                    If EndPattern.IsMatch(_lines(k)) Then
                        p.EndLine = k + 1
                        Exit While
                    End If
                    If HeaderPattern.IsMatch(_lines(k)) Then
                        p.EndLine = k
                        Exit While
                    End If
                    k += 1
                End While
                procs.Add(p)
                previousEnd = p.EndLine
                i = p.EndLine
            End While
            _procs = procs
            Return procs
        End Function
    End Class

    ''' <summary>The view of a code module: its window and its selection (1-based lines and columns).</summary>
    Public Class CodePane
        Private _sl As Integer = 1, _sc As Integer = 1, _el As Integer = 1, _ec As Integer = 1
        Public ReadOnly Property CodeModule As CodeModule
        Public ReadOnly Property Window As Window
        Public Property TopLine As Integer = 1
        Public Event SelectionChanged As EventHandler

        Friend Sub New(codeModule As CodeModule)
            _CodeModule = codeModule
            _Window = New Window(codeModule.Parent.Vbe, vbext_WindowType.vbext_wt_CodeWindow, Nothing)
            _Window.Pane = Me
            _Window.CaptionSource = Function() codeModule.Parent.ProjectName() & " - " & codeModule.Parent.Name & " (Code)"
        End Sub

        Public ReadOnly Property Collection As CodePanes
            Get
                Return CodeModule.Parent.Vbe.CodePanes
            End Get
        End Property

        ''' <summary>Shows the pane and makes it the active one.</summary>
        Public Sub Show()
            CodeModule.Parent.Vbe.ActiveCodePane = Me
        End Sub

        ''' <summary>The selection, each line kept within 1 .. CountOfLines+1 and each column within 1 .. length+1.</summary>
        Public Sub GetSelection(ByRef StartLine As Integer, ByRef StartColumn As Integer, ByRef EndLine As Integer, ByRef EndColumn As Integer)
            Dim max = CodeModule.CountOfLines + 1
            StartLine = Math.Min(Math.Max(_sl, 1), max)
            EndLine = Math.Min(Math.Max(_el, StartLine), max)
            StartColumn = Math.Min(Math.Max(_sc, 1), CodeModule.Lines(StartLine, 1).Length + 1)
            EndColumn = Math.Min(Math.Max(_ec, 1), CodeModule.Lines(EndLine, 1).Length + 1)
        End Sub

        Public Sub SetSelection(StartLine As Integer, StartColumn As Integer, EndLine As Integer, EndColumn As Integer)
            _sl = StartLine : _sc = StartColumn : _el = EndLine : _ec = EndColumn
            If StartLine < TopLine Then TopLine = Math.Max(StartLine, 1)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class CodePanes
        Inherits ItemList(Of CodePane)

        Default Public ReadOnly Property Item(index As Object) As CodePane
            Get
                Return VBProjects.Lookup(Items, index, Function(p) p.Window.Caption, "code pane")
            End Get
        End Property
    End Class

    Public Class Window
        Private ReadOnly _vbe As VBE
        Private _caption As String
        Private _visible As Boolean
        Friend CaptionSource As Func(Of String)
        Friend Pane As CodePane
        Public ReadOnly Property Type As vbext_WindowType
        ''' <summary>For a tool window: the object created from its ProgID (a host shows it in the window).</summary>
        Public ReadOnly Property HostedObject As Object
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Event VisibleChanged As EventHandler

        Friend Sub New(vbe As VBE, type As vbext_WindowType, caption As String, Optional hosted As Object = Nothing)
            _vbe = vbe
            _Type = type
            _caption = caption
            _HostedObject = hosted
        End Sub

        Public Property Caption As String
            Get
                Return If(CaptionSource IsNot Nothing, CaptionSource(), _caption)
            End Get
            Set(value As String)
                CaptionSource = Nothing
                _caption = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Exit Property
                _visible = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Shows the window and makes it the active one (a code window also makes its pane active).</summary>
        Public Sub SetFocus()
            Visible = True
            _vbe.Activate(Me)
        End Sub

        ''' <summary>A code window closes for good (its pane leaves CodePanes); other windows are hidden.</summary>
        Public Sub Close()
            If Pane IsNot Nothing Then
                Visible = False
                _vbe.ClosePane(Pane)
            Else
                Visible = False
            End If
        End Sub
    End Class

    Public Class _Windows
        Inherits ItemList(Of Window)
        Private ReadOnly _vbe As VBE

        Friend Sub New(vbe As VBE)
            _vbe = vbe
        End Sub

        Default Public ReadOnly Property Item(index As Object) As Window
            Get
                Return VBProjects.Lookup(Items, index, Function(w) w.Caption, "window")
            End Get
        End Property

        ''' <summary>Creates the object named by ProgId (a loaded type whose ProgIdAttribute or full name is
        ''' ProgId), hands it back in DocObj and returns a hidden tool window hosting it.</summary>
        Public Function CreateToolWindow(AddInInst As AddIn, ProgId As String, Caption As String, GuidPosition As String, ByRef DocObj As Object) As Window
            ' The ProgId is matched against the types already loaded in the current AppDomain, not
            ' against registered COM classes. AddInInst and GuidPosition are not used, so the
            ' window's docking position is not kept as it is in the IDE.
            Dim found As System.Type = Nothing
            For Each a In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As System.Type()
                Try
                    types = a.GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                Catch ex As Exception
                    Continue For
                End Try
                found = types.FirstOrDefault(Function(t) String.Equals(t.FullName, ProgId, StringComparison.OrdinalIgnoreCase) OrElse
                    t.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False).Cast(Of Runtime.InteropServices.ProgIdAttribute)().Any(Function(p) String.Equals(p.Value, ProgId, StringComparison.OrdinalIgnoreCase)))
                If found IsNot Nothing Then Exit For
            Next
            If found Is Nothing Then Throw New ArgumentException("No class registered as '" & ProgId & "'.")
            DocObj = Activator.CreateInstance(found)
            ' The IDE sites the object in a live window at once: a control gets its handle now, on the calling thread.
            If TypeOf DocObj Is System.Windows.Forms.Control Then CType(DocObj, System.Windows.Forms.Control).CreateControl()
            Return Add(New Window(_vbe, vbext_WindowType.vbext_wt_ToolWindow, Caption, DocObj))
        End Function

        Friend Function Add(w As Window) As Window
            Items.Add(w)
            Return w
        End Function

        Friend Sub Remove(w As Window)
            Items.Remove(w)
        End Sub
    End Class
End Namespace
