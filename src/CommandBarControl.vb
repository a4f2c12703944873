' Represents one entry of a command-bar menu tree (a popup, a button or a checkbox) and ties it to
' a WinForms ToolStripMenuItem. An entry is built from an XML menu definition, a fragment folder,
' a fragment file or a procedure. Each constructor sets the shared fields, creates a concrete
' popup or button object through Helper.Construct, keeps that object in Inherited and adopts its
' MenuItem. Visibility and enabled state are decided later by EvaluateRules, which tests the
' VisibleIf and EnabledIf rule strings against the current code context. Dispose releases the menu
' item and the concrete object.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports fenrodex.CodeContext

Public Class CommandBarControl
    Implements IDisposable

#Region "Declare xml control types and elements"

    ''' <summary>
    ''' Element names recognised in the menu definition XML. The XML constructor compares
    ''' element.Name against them to choose the control kind and the concrete object to build.
    ''' </summary>
    Friend Const CommandBarPopupTypeName As String = "CommandBarPopup"
    Friend Const CommandBarPopupExternalTypeName As String = "CommandBarPopupExternal"
    Friend Const CommandBarPopupProjectTypeName As String = "CommandBarPopupProject"
    Friend Const CommandBarButtonTypeName As String = "CommandBarButton"
    Friend Const CommandBarCheckboxTypeName As String = "CommandBarCheckbox"
    ''' <summary>
    ''' Container elements and their children. The text of each VisibleIf or EnabledIf child is one
    ''' rule alternative.
    ''' </summary>
    Friend Const ElementVisibleIfs As String = "VisibleIfs"
    Friend Const ElementEnabledIfs As String = "EnabledIfs"
    Friend Const ElementVisibleIf As String = "VisibleIf"
    Friend Const ElementEnabledIf As String = "EnabledIf"

#End Region

#Region "Declare control enumerations"

    ''' <summary>
    ''' Only two kinds are distinguished: popups, which own a drop-down, and buttons, which also
    ''' cover checkboxes.
    ''' </summary>
    Friend Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    ''' <summary>
    ''' A Style value read from XML is cast straight into this enum. Any image forces
    ''' icon-and-caption.
    ''' </summary>
    Friend Enum MsoButtonStyle
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum

#End Region

#Region "Declare control properties (read only)"

    ''' <summary>
    ''' Backing fields for Enabled and Visible. The rule evaluators push state to the menu item
    ''' through SetControlEnabled and SetControlVisible directly, so these fields reflect only
    ''' values assigned through the properties.
    ''' </summary>
    Private _enabled As Boolean = True
    Private _visible As Boolean = True

#End Region

#Region "Declare control properties"

    ''' <summary>
    ''' Node in the optional trace tree. It is set only when the parent has a trace element, so it
    ''' stays Nothing when tracing is off.
    ''' </summary>
    Friend Property TraceElement As XElement = Nothing

    ''' <summary>
    ''' Holds the concrete popup, button or checkbox object created for this control. Dispose and
    ''' EvaluateRulesEnabledIf inspect its runtime type.
    ''' </summary>
    Friend Overridable Property Inherited As Object

    Friend Property Parent As Object = Nothing

    Friend Property HelpUrl As String = AppSettings.HelpPage

    Friend Property BeginGroup As Boolean = False

    Friend Property Caption As String = ""

    Friend Property ToolTipText As String = Nothing

    ''' <summary>
    ''' Defaults to popup. The XML constructor leaves this value unchanged when the element name
    ''' matches none of the known names.
    ''' </summary>
    Friend Property Type As MsoControlType = MsoControlType.msoControlPopup

    Friend Property Style As MsoButtonStyle = MsoButtonStyle.msoButtonCaption

    ''' <summary>
    ''' Position of the entry among its parent's drop-down items. The XML constructor defaults it to
    ''' -1 and the other constructors to 0.
    ''' </summary>
    Friend Property Index As Integer = 0

    ''' <summary>
    ''' Each string is one alternative: rules joined by semicolons, all of which must pass. The
    ''' control is shown when any alternative passes, or when the list is empty.
    ''' </summary>
    Friend Property VisibleIf As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Same format as VisibleIf. It is evaluated only after the action-specific check in
    ''' EvaluateRulesEnabledIf allows the control.
    ''' </summary>
    Friend Property EnabledIf As List(Of String) = New List(Of String)

    Friend Property IsInActiveModule As Boolean = False

    ''' <summary>
    ''' Set by the folder, file and procedure constructors, never by the XML one.
    ''' </summary>
    Friend Property IsFromVBAFragmentFolder As Boolean = False

    Friend Property Controls As List(Of CommandBarControl) = New List(Of CommandBarControl)

    ''' <summary>
    ''' Assigning stores the value and also applies it to MenuItem when one exists; Visible below
    ''' works the same way.
    ''' </summary>
    Friend Property Enabled As Boolean
        Get
            Return Me._enabled
        End Get
        Set(ByVal value As Boolean)
            Me._enabled = value
            SetControlEnabled(value)
        End Set
    End Property

    Friend Property Visible As Boolean
        Get
            Return Me._visible
        End Get
        Set(ByVal value As Boolean)
            Me._visible = value
            SetControlVisible(value)
        End Set
    End Property

    Friend Property Image As Image = Nothing

    ''' <summary>
    ''' The WinForms item that is actually shown. When it is Nothing, visibility and enabled changes
    ''' do nothing.
    ''' </summary>
    Friend Property MenuItem As ToolStripMenuItem = Nothing

    Friend Property FragmentFolder As String = ""

    Friend Property ParentClass As String = ""

    ''' <summary>
    ''' Guards Dispose(Boolean) so the cleanup runs once.
    ''' </summary>
    Private disposed As Boolean = False

#End Region

#Region "weird code"

    ''' <summary>
    ''' Leaves every property at its declared default. Nothing is parsed, and no menu item or
    ''' concrete object is created.
    ''' </summary>
    Friend Sub New()
    End Sub

#End Region

#Region "Create from xml"

    ''' <summary>
    ''' Builds a control from one XML element. Attributes are read first, then the VisibleIfs and
    ''' EnabledIfs children, and only then is the concrete object created and parsed so its menu
    ''' item can be adopted. Any exception is reported and leaves the control partly filled.
    ''' </summary>
    Friend Sub New(element As XElement, parentControl As Object, Optional itemIndex As Integer = -1)
        Try
            Me.Index = itemIndex
            Select Case element.Name
                Case CommandBarPopupTypeName, CommandBarPopupExternalTypeName,
                    CommandBarPopupProjectTypeName
                    Me.Type = MsoControlType.msoControlPopup
                Case CommandBarButtonTypeName, CommandBarCheckboxTypeName
                    Me.Type = MsoControlType.msoControlButton
            End Select
            Me.Parent = parentControl
            If element.Attribute("Caption") IsNot Nothing Then
                Me.Caption = element.Attribute("Caption").Value
            End If
            If element.Attribute("IconFile") IsNot Nothing Then
                ' An image is requested whether or not an IconFile attribute is present. The
                ' caption is passed along, so Caption must be read before this.
                Me.Image = IconHandling.IconSelector.Icon(element.Attribute("IconFile").Value, Me.Caption)
            Else
                Me.Image = IconHandling.IconSelector.Icon(Nothing, Me.Caption)
            End If
            ' Adds a timestamped node to the parent's trace tree when tracing is on. Parents that
            ' are neither CommandBar nor CommandBarButtonMenu are treated as CommandBarPopup, and
            ' any failure here is swallowed so construction continues.
            Try ' Tracing
                If TypeOf parentControl Is CommandBar Then
                    If DirectCast(parentControl, CommandBar).TraceElement IsNot Nothing Then
                        Me.TraceElement = New XElement("node",
                                                       New XAttribute("Caption", Me.Caption),
                                                       New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                        DirectCast(parentControl, CommandBar).TraceElement.Add(Me.TraceElement)
                    End If
                ElseIf TypeOf parentControl Is CommandBarButtonMenu Then
                    If DirectCast(parentControl, CommandBarButtonMenu).TraceElement IsNot Nothing Then
                        Me.TraceElement = New XElement("node",
                                                       New XAttribute("Caption", Me.Caption),
                                                       New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                        DirectCast(parentControl, CommandBarButtonMenu).TraceElement.Add(Me.TraceElement)
                    End If
                Else
                    If DirectCast(parentControl, CommandBarPopup).TraceElement IsNot Nothing Then
                        Me.TraceElement = New XElement("node",
                                                       New XAttribute("Caption", Me.Caption),
                                                       New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                        DirectCast(parentControl, CommandBarPopup).TraceElement.Add(Me.TraceElement)
                    End If
                End If
            Catch ex As Exception
            End Try
            If element.Attribute("BeginGroup") IsNot Nothing Then
                ' Only the exact text True turns grouping on; values such as true or 1 leave it
                ' off.
                Me.BeginGroup = (element.Attribute("BeginGroup").Value = "True")
            End If
            If element.Attribute("ToolTipText") IsNot Nothing Then
                Me.ToolTipText = element.Attribute("ToolTipText").Value
            End If
            If element.Attribute("Style") IsNot Nothing Then
                Try
                    ' CInt accepts numeric text such as 3. Non-numeric text throws, and Style
                    ' falls back to caption-only.
                    Me.Style = CInt(element.Attribute("Style").Value)
                Catch ex As Exception
                    Me.Style = MsoButtonStyle.msoButtonCaption
                End Try
            End If
            ' An image overrides whatever Style the XML gave; for example, Style 2 with an icon
            ' becomes 3.
            If Me.Image IsNot Nothing Then
                Me.Style = MsoButtonStyle.msoButtonIconAndCaption
            End If
            ' Rule containers are read before the concrete object exists. Several containers of
            ' the same kind append to the same list.
            For Each child In element.Elements
                If child.Name = ElementVisibleIfs Then
                    GetVisibleIfs(child)
                ElseIf child.Name = ElementEnabledIfs Then
                    GetEnabledIfs(child)
                End If
            Next
            If Me.Type = MsoControlType.msoControlPopup Then
                ' External popups are parsed with extension turned off; the other popup kinds
                ' allow it.
                Dim isExtendable = True
                Dim item As Object
                If element.Name = CommandBarPopupExternalTypeName Then
                    item = Helper.Construct(Of CommandBarControl, CommandBarPopupExternal)(Me)
                    isExtendable = False
                ElseIf element.Name = CommandBarPopupProjectTypeName Then
                    item = Helper.Construct(Of CommandBarControl, CommandBarPopupProject)(Me)
                Else
                    item = Helper.Construct(Of CommandBarControl, CommandBarPopup)(Me)
                End If
                ' item is typed Object, so Parse is bound at run time on the concrete popup type.
                item.Parse(element, isExtendable)
                ' An external popup may carry its own definition in XmlElement. If the first child
                ' of that definition is an EnabledIfs container, its rules are appended to this
                ' control's list too; only the first child is checked.
                If TypeOf item Is CommandBarPopupExternal Then
                    If DirectCast(item, CommandBarPopup).XmlElement IsNot Nothing _
                        AndAlso DirectCast(item, CommandBarPopup).XmlElement.HasElements _
                        AndAlso DirectCast(item, CommandBarPopup).XmlElement.Elements.First.Name = ElementEnabledIfs Then
                        GetEnabledIfs(DirectCast(item, CommandBarPopup).XmlElement.Elements.First)
                    End If
                End If
                ' Adopting the child's menu item lets EvaluateRules and Dispose act on the entry
                ' that is shown. A popup without a menu item leaves MenuItem as Nothing.
                If DirectCast(item, CommandBarControl).MenuItem IsNot Nothing Then
                    Me.MenuItem = DirectCast(item, CommandBarControl).MenuItem
                End If
                Me.Inherited = item
            ElseIf Me.Type = MsoControlType.msoControlButton Then
                ' Buttons and checkboxes differ only in the concrete type that is built. Both are
                ' parsed, and their menu item is adopted directly.
                If element.Name = CommandBarButtonTypeName Then
                    Dim button = Helper.Construct(Of CommandBarControl, CommandBarButton)(Me)
                    button.Parse(element)
                    Me.MenuItem = button.MenuItem
                    Me.Inherited = button
                ElseIf element.Name = CommandBarCheckboxTypeName Then
                    Dim button = Helper.Construct(Of CommandBarControl, CommandBarCheckbox)(Me)
                    button.Parse(element)
                    Me.MenuItem = button.MenuItem
                    Me.Inherited = button
                End If
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

#End Region

#Region "Create from files and folders"

    ''' <summary>
    ''' Builds a popup entry for a fragment folder, captioned with the folder name. No XML exists,
    ''' so the concrete popup is parsed with Nothing and with extension allowed.
    ''' </summary>
    Friend Sub New(folder As DirectoryInfo, parentControl As CommandBarPopup, Optional itemIndex As Integer = 0)
        Try
            Me.IsFromVBAFragmentFolder = True
            Me.Type = MsoControlType.msoControlPopup
            Me.Caption = folder.Name
            Me.Parent = parentControl
            If parentControl.TraceElement IsNot Nothing Then
                Me.TraceElement = New XElement("node",
                                               New XAttribute("Caption", Me.Caption),
                                               New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                parentControl.TraceElement.Add(Me.TraceElement)
            End If
            Me.Index = itemIndex
            Dim popup = Helper.Construct(Of CommandBarControl, CommandBarPopup)(Me)
            popup.Parse(Nothing,
                        True)
            If popup.MenuItem IsNot Nothing Then
                Me.MenuItem = popup.MenuItem
            End If
            Me.Inherited = popup
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a button for one fragment file, captioned with the file name without its extension
    ''' and backed by a CommandBarButtonInsertFragment that is given the file's full path. Unlike
    ''' the XML path, the menu item is created here rather than by the concrete button.
    ''' </summary>
    Friend Sub New(file As FileInfo, parentControl As CommandBarPopup, Optional itemIndex As Integer = 0)
        Try
            Me.IsFromVBAFragmentFolder = True
            Me.Type = MsoControlType.msoControlButton
            Me.Caption = Path.GetFileNameWithoutExtension(file.Name)
            Me.Parent = parentControl
            If parentControl.TraceElement IsNot Nothing Then
                Me.TraceElement = New XElement("node",
                                               New XAttribute("Caption", Me.Caption),
                                               New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                parentControl.TraceElement.Add(Me.TraceElement)
            End If
            ' If the parent has no menu item, no item is created and only the object structure is
            ' built.
            Dim parentMenuItem = parentControl.MenuItem
            If parentMenuItem IsNot Nothing Then
                Me.MenuItem = New ToolStripMenuItem
                Me.MenuItem.Text = Me.Caption
                Me.MenuItem.AutoToolTip = False
                ' Inserting at itemIndex pushes the existing item down, and a separator follows
                ' unless the next item already is one. For example, with 3 items and itemIndex 1,
                ' the new item goes to 1 and the old item 1 moves to 2; a separator is inserted at
                ' 2 if that item is not one. At the end of the list no separator is added.
                parentMenuItem.DropDownItems.Insert(itemIndex, Me.MenuItem)
                If parentMenuItem.DropDownItems.Count > itemIndex + 1 AndAlso Not TypeOf parentMenuItem.DropDownItems(itemIndex + 1) Is ToolStripSeparator Then
                    parentMenuItem.DropDownItems.Insert(itemIndex + 1, New ToolStripSeparator)
                End If
            End If
            Dim button = Helper.Construct(Of CommandBarControl, CommandBarButton)(Me)
            ' The insert-fragment object is nested under the button's Inherited. FileFragment is
            ' set by reflection, whether public or not, with the full path.
            button.Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonInsertFragment)(button)
            button.Inherited.GetType.InvokeMember(
                "FileFragment",
                Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public, Nothing, button.Inherited,
                {file.FullName}
            )
            ' Handlers are attached only after the fragment path has been set.
            button.AddButtonHandlers()
            Me.Inherited = button
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

#End Region

#Region "Create from procedures"

    ''' <summary>
    ''' Builds a button that calls a procedure. separators is ByRef, so a caller adding several
    ''' procedures in a row carries the count of separators inserted so far, and every menu position
    ''' is offset by that count.
    ''' </summary>
    Friend Sub New(proc As Procedure, parentControl As CommandBarPopup, Optional ByVal itemIndex As Integer = 0, Optional ByRef separators As Integer = 0, Optional addSeparatorBefore As Boolean = False, Optional addSeparatorAfter As Boolean = False)
        Try
            Me.IsFromVBAFragmentFolder = True
            Me.Type = MsoControlType.msoControlButton
            Me.Caption = proc.Name
            Me.Parent = parentControl
            If parentControl.TraceElement IsNot Nothing Then
                Me.TraceElement = New XElement("node",
                                               New XAttribute("Caption", Me.Caption),
                                               New XAttribute("Time", Date.Now.ToString("HH:mm:ss.fff")))
                parentControl.TraceElement.Add(Me.TraceElement)
            End If
            Dim parentMenuItem = parentControl.MenuItem
            If parentMenuItem IsNot Nothing Then
                ' A leading separator is added only when this is not the first item and the item
                ' just above it is not already a separator. For example, with itemIndex 2 and
                ' separators 1, item 2 is checked, a separator is inserted at 3, separators
                ' becomes 2 and the menu item goes to 4.
                If addSeparatorBefore _
                AndAlso itemIndex > 0 _
                AndAlso Not (TypeOf parentMenuItem.DropDownItems.Item(itemIndex + separators - 1) Is ToolStripSeparator) Then
                    parentMenuItem.DropDownItems.Insert(itemIndex + separators, New ToolStripSeparator)
                    separators += 1
                End If
                Me.MenuItem = New ToolStripMenuItem
                Me.MenuItem.Text = Me.Caption
                Me.MenuItem.AutoToolTip = False
                parentMenuItem.DropDownItems.Insert(itemIndex + separators, Me.MenuItem)
                ' A trailing separator goes after the item only if another item follows and is not
                ' a separator. It does not increase separators.
                If addSeparatorAfter _
                AndAlso parentMenuItem.DropDownItems.Count > itemIndex + separators + 1 _
                AndAlso Not (TypeOf parentMenuItem.DropDownItems.Item(itemIndex + separators + 1) Is ToolStripSeparator) Then
                    parentMenuItem.DropDownItems.Insert(itemIndex + separators + 1, New ToolStripSeparator)
                End If
            End If
            Dim button = Helper.Construct(Of CommandBarControl, CommandBarButton)(Me)
            button.Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonCallProcedure)(button)
            ' Describes the procedure as a CallProcedure element with Name, ReturnType and Source
            ' attributes and an Arguments child. The Arguments child is always present, even when
            ' empty.
            Dim callProcedureElement As New XElement("CallProcedure")
            callProcedureElement.Add(New XAttribute("Name", proc.Name))
            callProcedureElement.Add(New XAttribute("ReturnType", proc.ReturnType))
            callProcedureElement.Add(New XAttribute("Source", proc.Source))
            Dim arguments As New XElement("Arguments")
            If proc.Arguments.Count > 0 Then
                For Each arg In proc.Arguments
                    arguments.Add(Helper.CreateArgumentElement(arg))
                Next
            End If
            callProcedureElement.Add(arguments)
            If callProcedureElement IsNot Nothing _
            AndAlso button.Inherited IsNot Nothing Then
                Dim parameters() As Object
                parameters = {callProcedureElement}
                ' Parse is looked up by name, whether public or not, and receives the element as
                ' its only argument.
                button.Inherited.GetType.InvokeMember(
                    "Parse",
                    Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                    Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod, Nothing, button.Inherited,
                    parameters
                )
            End If
            button.AddButtonHandlers()
            Me.Inherited = button
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

#End Region

#Region "Interaction with the control"

    ''' <summary>
    ''' Visibility is decided first. Enabled rules run only for an item that ended up visible, so a
    ''' hidden item keeps its last enabled state.
    ''' </summary>
    Friend Sub EvaluateRules()
        If Me.MenuItem IsNot Nothing Then
            EvaluateRulesVisibleIf()
            If Me.MenuItem IsNot Nothing AndAlso Me.MenuItem.Visible Then
                EvaluateRulesEnabledIf()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Combines the given rules with AND and returns True for an empty array. Keyed rules
    ''' (name=value) compare the value with the current code context. Plain names query RuleAllow
    ''' or, for unknown names, whether a reference of that name exists.
    ''' </summary>
    Friend Function EvaluateRulesPassed(rules As String()) As Boolean
        Dim result As Boolean = True
        Dim cursorStateValue As Integer = -1
        Dim cursorPositionValue As Integer = -1
        Dim cursorPositionDS As Integer = -1
        For i = 0 To rules.Length - 1
            ' For keyed rules, only the text between the first and second = is used as the value.
            If rules(i).Contains("=") Then
                Dim element As String = rules(i)
                ' Select Case True takes the first prefix that matches, so order matters.
                ' CursorPositionInModuleDeclarationSection=1 skips the second case because that
                ' case requires = right after the name, and reaches its own case. A value that is
                ' not an integer leaves result unchanged, as does a keyed rule with no known
                ' prefix.
                Select Case True
                    Case element.StartsWith("CursorState")
                        If Integer.TryParse(element.Split("="c)(1), cursorStateValue) Then
                            result = (cursorStateValue = fenrodex.CodeContext.CodeContext.CursorState)
                        End If
                    Case element.StartsWith("CursorPositionInModule=")
                        If Integer.TryParse(element.Split("="c)(1), cursorPositionValue) Then
                            result = (cursorPositionValue = fenrodex.CodeContext.CursorPosition.CursorPositionInModule)
                        End If
                    Case element.StartsWith("CursorPositionInModuleDeclarationSection")
                        If Integer.TryParse(element.Split("="c)(1), cursorPositionDS) Then
                            result = (cursorPositionDS = fenrodex.CodeContext.CursorPosition.CursorPositionInModuleDeclarationSection)
                        End If
                    Case element.StartsWith("Preference")
                        Dim preference As String = element.Split("="c)(1)
                        If Preferences.preferenceTable.ContainsKey(preference) Then
                            ' A preference counts as on only when it is stored as -1. A missing
                            ' key fails the rule.
                            result = (Preferences.preferenceTable(preference) = "-1")
                        Else
                            result = False
                        End If
                End Select
            Else
                Select Case rules(i)
                    Case "HasLastPositionInMenu"
                        result = fenrodex.RuleAllow.HasLastPositionInMenu
                    Case "HasCurrentModule"
                        result = fenrodex.RuleAllow.HasCurrentModule
                    Case "CurrentLineIsEmpty"
                        result = fenrodex.RuleAllow.CurrentLineIsEmpty
                    Case "CurrentLineIsNewLine"
                        result = fenrodex.RuleAllow.CurrentLineIsNewLine
                    Case "CurrentLineIsVariableDeclarationLine"
                        result = fenrodex.RuleAllow.CurrentLineIsVariableDeclarationLine
                    Case "CursorPositionInProcedureDeclaration"
                        result = (fenrodex.CodeContext.CurrentLine.PositionInProcedure = fenrodex.CodeContext.CodeContext.cpipCursorPositionInProcedure.cpipInsideDeclaration)
                    Case "CurrentLineIsInProcedure"
                        result = fenrodex.RuleAllow.CurrentLineIsInProcedure
                    Case "AllowScopeDeclaration"
                        result = fenrodex.RuleAllow.DeclareScope
                    Case "NotAllowPublicInClassModule"
                        ' Fails only inside a class module when the scope from Helper.GetScope
                        ' contains Public.
                        result = Not (fenrodex.RuleAllow.InClassModule AndAlso Helper.GetScope(Me).Contains("Public"))
                    Case "CurrentLineIsComment"
                        result = fenrodex.RuleAllow.CurrentLineIsComment
                    Case "AllowInsertFragment"
                        result = fenrodex.RuleAllow.InsertFragment
                    Case "AllowInsertCodeBlock"
                        result = fenrodex.RuleAllow.InsertCodeBlock
                    Case "AllowInsertCodeLine"
                        result = fenrodex.RuleAllow.InsertCodeLine
                    Case "AllowInsertWith"
                        result = fenrodex.RuleAllow.InsertWith
                    Case "AllowInsertFor"
                        result = fenrodex.RuleAllow.InsertFor
                    Case "AllowDeclareConstant"
                        result = fenrodex.RuleAllow.DeclareConstant
                    Case "AllowDeclareVariable"
                        result = fenrodex.RuleAllow.DeclareVariable
                    Case "AllowDeclareProcedure",
                         "AllowDeclareProperty",
                         "AllowDeclareFunction"
                        result = fenrodex.RuleAllow.DeclareProcedure
                    Case "AllowInsertExitDo"
                        result = fenrodex.RuleAllow.InsertExitDo
                    Case "AllowInsertExitFor"
                        result = fenrodex.RuleAllow.InsertExitFor
                    Case "AllowInsertExitProc"
                        result = fenrodex.RuleAllow.InsertExitProc
                    Case "AllowCallProcedureSub",
                         "AllowCallProcedure"
                        result = fenrodex.RuleAllow.CallProcedureSub
                    Case "AllowInsertSet"
                        result = fenrodex.RuleAllow.InsertSet
                    Case "AllowInsertGet"
                        result = fenrodex.RuleAllow.InsertGet
                    Case "AllowCallProcedureFunction"
                        result = fenrodex.RuleAllow.CallProcedureFunction
                    Case "InNormalModule"
                        result = fenrodex.RuleAllow.InNormalModule
                    Case "InClassModule"
                        result = fenrodex.RuleAllow.InClassModule
                    Case "AllowArgumentsInProcedure"
                        result = fenrodex.RuleAllow.ArgumentsInProcedure
                    Case "AllowOptionalVariable"
                        result = fenrodex.RuleAllow.DeclareOptional
                    Case Else
                        ' Any plain name not listed above is passed unchanged to ReferenceExists.
                        result = fenrodex.CodeContext.CodeContext.ReferenceExists(rules(i))
                End Select
            End If
            ' Once one rule fails, the remaining rules are not evaluated.
            If Not result Then
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Combines the VisibleIf alternatives with OR: the item is shown on the first alternative
    ''' whose semicolon-separated rules all pass, and hidden if none does. For example, with
    ''' InClassModule;HasCurrentModule and InNormalModule in a normal module, the first alternative
    ''' fails on InClassModule and the second shows the item.
    ''' </summary>
    Friend Sub EvaluateRulesVisibleIf()
        If Me.VisibleIf.Count = 0 Then
            SetControlVisible(True)
            Return
        End If
        If Me.VisibleIf IsNot Nothing Then
            Dim passed As Boolean
            For Each item In Me.VisibleIf
                passed = True
                Dim items() As String = item.Split(";"c)
                passed = EvaluateRulesPassed(items)
                If passed Then
                    SetControlVisible(True)
                    Return
                End If
            Next
        End If
        SetControlVisible(False)
    End Sub

    ''' <summary>
    ''' Starts from an action-specific verdict for buttons and then, if still enabled, requires one
    ''' EnabledIf alternative to pass. The listed actions skip EnabledIf entirely and stay enabled.
    ''' Other concrete types and unlisted actions go straight to the rule list.
    ''' </summary>
    Friend Sub EvaluateRulesEnabledIf()
        Dim isEnabled As Boolean = True
        Dim checkEnabledIfs As Boolean = True
        If TypeOf Me.Inherited Is CommandBarButton Then
            Dim actionName As String = DirectCast(Me.Inherited, CommandBarButton).ActionName
            Select Case actionName
                Case "ManageFragments",
                     "AddFragment",
                     "OpenFolder",
                     "OpenTextFile",
                     "OpenUrl",
                     CommandBarCheckboxTypeName,
                     "GenerateClass",
                     "InsertClassModule"
                    checkEnabledIfs = False
                Case "CallProcedure"
                    ' Procedures with a return type are checked as function calls, and the rest as
                    ' plain calls.
                    Dim isProcedureWithReturnType As Boolean = DirectCast(Me.Inherited, CommandBarButton).IsProcedureWithReturnType
                    If isProcedureWithReturnType Then
                        isEnabled = RuleAllow.CallProcedureFunction
                    Else
                        isEnabled = RuleAllow.CallProcedure
                    End If
                Case "DeclareConstant"
                    isEnabled = RuleAllow.DeclareConstant
                Case "DeclareProcedure"
                    isEnabled = RuleAllow.DeclareProcedure
                Case "DeclareVariable"
                    isEnabled = RuleAllow.DeclareVariable
                Case "InsertFragment"
                    isEnabled = RuleAllow.InsertFragment
                Case "InsertCollectionPattern"
                    Dim pattern As String = DirectCast(Me.Inherited, CommandBarButton).Pattern
                    ' Patterns not listed leave isEnabled True.
                    Select Case pattern
                        Case "ForCount", "ForEach"
                            isEnabled = RuleAllow.InsertCodeBlock
                        Case "Count", "ItemByName", "ItemByNumber", "ItemByUndecided"
                            isEnabled = RuleAllow.CallProcedureFunction
                        Case "Delete"
                            isEnabled = RuleAllow.CallProcedure
                    End Select
                Case Else
            End Select
        End If
        ' An empty or missing EnabledIf list keeps the verdict from the action check.
        If checkEnabledIfs AndAlso isEnabled Then
            If Me.EnabledIf IsNot Nothing AndAlso Me.EnabledIf.Count > 0 Then
                isEnabled = False
                Dim passed As Boolean
                For Each item In Me.EnabledIf
                    passed = False
                    Dim items() As String = item.Split(";"c)
                    passed = EvaluateRulesPassed(items)
                    If passed Then
                        isEnabled = True
                        Exit For
                    End If
                Next
            End If
        End If
        SetControlEnabled(isEnabled)
    End Sub

    ''' <summary>
    ''' Errors while disposing the menu item are ignored.
    ''' </summary>
    Friend Sub DisposeMenuItem()
        If Me.MenuItem IsNot Nothing Then
            Try
                Me.MenuItem.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Disposal"

    ''' <summary>
    ''' This helper and SetControlVisible below do nothing when no menu item exists, and neither
    ''' updates the backing fields.
    ''' </summary>
    Private Sub SetControlEnabled(isEnabled As Boolean)
        If Me.MenuItem IsNot Nothing Then
            Me.MenuItem.Enabled = isEnabled
        End If
    End Sub

    Private Sub SetControlVisible(isVisible As Boolean)
        If Me.MenuItem IsNot Nothing Then
            Me.MenuItem.Visible = isVisible
        End If
    End Sub

    ''' <summary>
    ''' Collects the text of each VisibleIf child. Other children are ignored, and duplicates are
    ''' kept.
    ''' </summary>
    Private Sub GetVisibleIfs(element As XElement)
        If Me.VisibleIf Is Nothing Then
            Me.VisibleIf = New System.Collections.Generic.List(Of String)
        End If
        For Each child In element.Elements
            If child.Name = ElementVisibleIf Then
                Me.VisibleIf.Add(child.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like GetVisibleIfs for EnabledIf children. It is also called for an external popup's
    ''' own EnabledIfs element.
    ''' </summary>
    Private Sub GetEnabledIfs(element As XElement)
        If Me.EnabledIf Is Nothing Then
            Me.EnabledIf = New System.Collections.Generic.List(Of String)
        End If
        For Each child In element.Elements
            If child.Name = ElementEnabledIf Then
                Me.EnabledIf.Add(child.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Releases the menu item, then the concrete object according to its runtime type, and drops
    ''' the references to that object and to the parent. The flag is set even when disposing is
    ''' False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                DisposeMenuItem()
                If Me.Inherited IsNot Nothing Then
                    If TypeOf Me.Inherited Is CommandBarPopup Then
                        DirectCast(Me.Inherited, CommandBarPopup).Dispose()
                    ElseIf TypeOf Me.Inherited Is CommandBarButton Then
                        DirectCast(Me.Inherited, CommandBarButton).Dispose()
                    ElseIf TypeOf Me.Inherited Is CommandBarCheckbox Then
                        DirectCast(Me.Inherited, CommandBarCheckbox).Dispose()
                    ElseIf TypeOf Me.Inherited Is CommandBarButtonMenu Then
                        DirectCast(Me.Inherited, CommandBarButtonMenu).Dispose()
                    End If
                End If
                Me.Inherited = Nothing
                Me.Parent = Nothing
            End If
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' Runs the managed cleanup, then tells the garbage collector to skip finalization for this
    ''' object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
