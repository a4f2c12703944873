' Builds and maintains one drop-down node of the toolbar menu, whose content is created only when
' the user opens it. Parse hangs a ToolStripMenuItem on the parent menu and gives it a blank
' placeholder child. On the first opening, MenuItem_Click loads XML from SourceFile if needed and
' builds child controls with ParseControls. It then fills generated button lists through the
' PrepareButtonList overloads, or mirrors a fragment folder through ReflectFragments, filling
' Controls and the MenuItem's DropDownItems together. Hover, key and open/close handlers share
' _isDropDownOpened and _isToolTipShown to decide when the extended tooltip appears, and F12 opens
' an arguments menu for a procedure button.
Imports System.Reflection
Imports System.Xml.Linq

Imports System.Windows.Forms
Imports System.Drawing


Public Class CommandBarPopup
    Inherits CommandBarControl

    ''' <summary>
    ''' Name of the child element that ParseControls hands to the XElement overload of
    ''' PrepareButtonList instead of turning it into an ordinary CommandBarControl.
    ''' </summary>
    Friend Const CommandBarButtonListElement As String = "CommandBarButtonList"

    ''' <summary>
    ''' What the popup mirrors. MenuItem_Click checks only two cases: roCurrentProject, which
    ''' delegates to the project popup, and roNothing, which uses the normal XML and fragment path.
    ''' Every other value clears the popup and rebuilds it from XmlElement each time it opens.
    ''' </summary>
    Friend Enum roReflectedObject
        roNothing
        roTable
        roQuery
        roWorksheet
        roNamedRange
        roForm
        roReport
        roCurrentProject
    End Enum

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Set by PrepareButtonList when the list named in the XML has to be built at click time;
    ''' MenuItem_Click then creates that list instead of reflecting fragments.
    ''' </summary>
    Dim _prepareListOnClick As Boolean = False
    ''' <summary>
    ''' List name recorded for deferred building. It also decides whether list items get icons and
    ''' whether InsertName buttons carry a ListName and Type.
    ''' </summary>
    Dim _listName As String = ""
    ''' <summary>
    ''' Operation element name (GenerateClass, InsertFragment or another) that selects the button
    ''' class for items of a deferred list.
    ''' </summary>
    Dim _operation As String = ""
    ''' <summary>
    ''' Template text taken from the operation element's first CDATA section, or else from its text.
    ''' In InsertFragment buttons, ":ListItem" and "&lt;ListItem&gt;" in it are replaced by each
    ''' item's name.
    ''' </summary>
    Dim _template As String = ""
    ''' <summary>
    ''' Type attribute of an InsertName operation. It is passed on only to buttons of the "Labels"
    ''' list.
    ''' </summary>
    Dim _insertNameType As String = ""

    ''' <summary>
    ''' Becomes True at the end of ParseControls and keeps MenuItem_Click from loading or parsing
    ''' the XML again on later openings.
    ''' </summary>
    Dim _buildCompleted As Boolean = False

    ''' <summary>
    ''' When True, children are parsed lazily on the first drop-down opening. When False,
    ''' ParseControls also builds nested popups at once.
    ''' </summary>
    Friend Property ParseControlsOnClick As Boolean = True
    ''' <summary>
    ''' File name relative to AppSettings.AppPath from which the popup's XML is loaded on first
    ''' opening if no XmlElement was given.
    ''' </summary>
    Friend Property SourceFile As String = String.Empty
    Friend Property ReflectedObject As CommandBarPopup.roReflectedObject = roReflectedObject.roNothing
    ''' <summary>
    ''' XML definition of this popup. ParseControls prefers it over its own argument.
    ''' </summary>
    Friend Property XmlElement() As XElement = Nothing

    ''' <summary>
    ''' Creates the menu item only when the parent is a CommandBarButtonMenu or a popup that already
    ''' has a menu item. It inserts the item at Index, or at the end when Index is negative, with a
    ''' separator first when BeginGroup is set. It then adds an empty placeholder child so the item
    ''' has a drop-down to open; opening it raises DropDownOpening, which builds the real content
    ''' and removes that placeholder.
    ''' </summary>
    Public Overridable Shadows Sub Parse(ByVal element As XElement, Optional withControls As Boolean = True)
        Try
            XmlElement = element
            Dim position As Integer = Me.Index
            ' The text and image are taken from Caption, Image and Style, so those must be set
            ' before Parse runs. The image is shown only for the icon-and-caption style.
            If TypeOf Me.Parent Is CommandBarButtonMenu OrElse (TypeOf Me.Parent Is CommandBarPopup AndAlso (DirectCast(Me.Parent, CommandBarPopup)).MenuItem IsNot Nothing) Then
                Me.MenuItem = New ToolStripMenuItem()
                Me.MenuItem.Text = Me.Caption
                Me.MenuItem.AutoToolTip = False
                If Me.Style = MsoButtonStyle.msoButtonIconAndCaption AndAlso (Me.Image IsNot Nothing) Then
                    Me.MenuItem.Image = Me.Image
                End If
            End If
            If TypeOf Parent Is CommandBarButtonMenu Then
                If position < 0 Then position = CType(Me.Parent, CommandBarButtonMenu).MenuStrip.Items.Count
                ' The separator takes the requested slot and pushes the item one place down. For
                ' example, position 3 puts the separator at 3 and the item at 4.
                If Me.BeginGroup Then
                    CType(Me.Parent, CommandBarButtonMenu).MenuStrip.Items.Insert(position, New System.Windows.Forms.ToolStripSeparator())
                    position += 1
                End If
                CType(Me.Parent, CommandBarButtonMenu).MenuStrip.Items.Insert(position, Me.MenuItem)
            ElseIf TypeOf Me.Parent Is CommandBarPopup Then
                If position < 0 Then position = CType(Me.Parent, CommandBarPopup).MenuItem.DropDownItems.Count
                If (CType(Me.Parent, CommandBarPopup)).MenuItem IsNot Nothing Then
                    If Me.BeginGroup Then
                        CType(Me.Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(position, New System.Windows.Forms.ToolStripSeparator())
                        position += 1
                    End If
                    CType(Me.Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(position, Me.MenuItem)
                End If
            End If
            ' Handlers are attached only when a menu item exists, so a popup under any other kind
            ' of parent gets no event wiring here.
            If Me.MenuItem IsNot Nothing Then
                AddHandlers()
            End If
            Me.MenuItem.DropDownItems.Add(New System.Windows.Forms.ToolStripMenuItem(""))
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ''' <summary>
    ''' Turns each child element into a CommandBarControl, or into a generated button list for
    ''' CommandBarButtonList elements. It then moves the entry for the inherited parent class
    ''' forward. When ParseControlsOnClick is False, it also builds nested popups straight away.
    ''' Nothing happens if Controls or the element is missing.
    ''' </summary>
    Public Sub ParseControls(ByVal element As XElement)
        If Me.XmlElement IsNot Nothing Then element = Me.XmlElement
        If Me.Controls Is Nothing Then Return
        If element Is Nothing Then Return

        ' Removes the blank placeholder added by Parse, along with anything else already shown,
        ' before the children are rebuilt.
        Me.MenuItem.DropDownItems.Clear()

        For Each x As XElement In element.Elements()
            ' Stops building part-way once the toolbar is shutting down.
            If AppToolbar.Terminated Then Exit For
            ' Enable and visibility rule elements describe this popup, not a menu entry, so they
            ' are skipped.
            If x.Name = CommandBarControl.ElementEnabledIfs OrElse x.Name = CommandBarControl.ElementVisibleIfs Then Continue For
            If x.Name = CommandBarButtonListElement Then
                PrepareButtonList(x)
            Else
                ' The index of -1 asks for the control to be appended; the popup Parse above
                ' likewise treats a negative index as the end of the list.
                Dim control As New CommandBarControl(x, Me, -1)
                ' If adding fails, ParseControls ends here without setting _buildCompleted, so the
                ' next opening tries again.
                Try
                    Me.Controls.Add(control)
                Catch e As Exception
                    Return
                End Try
            End If
        Next

        ' The class name is inherited from the nearest ancestor popup that has one, and is cached
        ' on this popup.
        If String.IsNullOrEmpty(Me.ParentClass) Then
            Me.ParentClass = GetParentClass()
        End If

        ' Moves the first item whose text contains "ParentClass." to just after the last separator
        ' seen before it, or to the top if there was none. Example with ParentClass "Cls": [X,
        ' Sep, Y, Cls.Z] gives posSep 1, so Cls.Z is reinserted at 2, which yields [X, Sep, Cls.Z,
        ' Y].
        If String.IsNullOrEmpty(Me.ParentClass) = False Then
            Dim pos As Integer = -1
            Dim posSep As Integer = -1
            Dim itemClass As ToolStripMenuItem = Nothing
            For Each x In Me.MenuItem.DropDownItems
                pos += 1
                If TypeOf x Is System.Windows.Forms.ToolStripMenuItem Then
                    Dim mnuItem As System.Windows.Forms.ToolStripMenuItem = CType(x, System.Windows.Forms.ToolStripMenuItem)
                    If mnuItem.Text.Contains(Me.ParentClass + ".") = False Then Continue For
                    itemClass = mnuItem
                    Exit For
                ElseIf TypeOf x Is System.Windows.Forms.ToolStripSeparator Then
                    posSep = pos
                    Continue For
                End If
            Next
            If (itemClass IsNot Nothing) Then
                Me.MenuItem.DropDownItems.Remove(itemClass)
                Me.MenuItem.DropDownItems.Insert(posSep + 1, itemClass)
            End If
        End If

        ' Eager mode: each child popup that has its own XML is built now, and recursively its
        ' children too, instead of waiting for the user to open it. This runs only once per popup.
        If ParseControlsOnClick=False AndAlso _buildCompleted = False Then
            For Each control As CommandBarControl In Me.Controls
                If control.Inherited IsNot Nothing AndAlso TypeOf control.Inherited Is CommandBarPopup Then
                    Dim popup As CommandBarPopup = CType(control.Inherited, CommandBarPopup)
                    If popup.XmlElement IsNot Nothing Then popup.ParseControls(popup.XmlElement)
                End If
            Next
        End If

        _buildCompleted = True
    End Sub

    ''' <summary>
    ''' DropDownOpening is wired to MenuItem_Click, so the content is built just before the
    ''' drop-down is shown, every time it opens. RemoveHandlers must undo exactly these
    ''' subscriptions.
    ''' </summary>
    Friend Sub AddHandlers()
        AddHandler Me.MenuItem.DropDownOpening, AddressOf MenuItem_Click
        AddHandler Me.MenuItem.DropDownOpened, AddressOf MenuItem_Opened
        AddHandler Me.MenuItem.DropDownClosed, AddressOf MenuItem_Closed
        AddHandler Me.MenuItem.MouseHover, AddressOf MenuItem_MouseHover
    End Sub

    Friend Sub RemoveHandlers()
        RemoveHandler Me.MenuItem.DropDownOpening, AddressOf MenuItem_Click
        RemoveHandler Me.MenuItem.DropDownOpened, AddressOf MenuItem_Opened
        RemoveHandler Me.MenuItem.DropDownClosed, AddressOf MenuItem_Closed
        RemoveHandler Me.MenuItem.MouseHover, AddressOf MenuItem_MouseHover
        If _dropDown IsNot Nothing Then
            RemoveHandler _dropDown.KeyDown, AddressOf DropDown_KeyDown
            RemoveHandler _dropDown.PreviewKeyDown, AddressOf DropDown_PreviewKeyDown
        End If
    End Sub

    ''' <summary>
    ''' Set when ShowToolTip found extended tooltip data. If that happened before the drop-down was
    ''' open, MenuItem_Opened shows the tooltip once the drop-down is open and then clears the flag.
    ''' </summary>
    Dim _isToolTipShown As Boolean = False
    Private Sub MenuItem_Closed(sender As Object, e As EventArgs)
        _isDropDownOpened = False
    End Sub

    ''' <summary>
    ''' True while this popup's drop-down is open. ShowToolTip uses it to decide whether to show the
    ''' tooltip now or leave it for MenuItem_Opened.
    ''' </summary>
    Dim _isDropDownOpened As Boolean = False

    ''' <summary>
    ''' After opening, it hides redundant separators among the visible items. It then re-evaluates
    ''' every child's enable and visibility rules, ignoring errors, and shows a tooltip left pending
    ''' by ShowToolTip.
    ''' </summary>
    Private Sub MenuItem_Opened(sender As Object, e As EventArgs)
        _isDropDownOpened = True
        If Me.MenuItem IsNot Nothing AndAlso Me.MenuItem.DropDownItems IsNot Nothing Then
            Dim afterSeparator As Boolean = False
            Dim afterMenuItem As Boolean = False
            For Each item In Me.MenuItem.DropDownItems
                ' A visible separator is hidden if it comes first or follows another visible
                ' separator. Example: [Sep, A, Sep, Sep, B] shows [A, Sep, B]. A separator after
                ' the last menu item is left as it is.
                If TypeOf item Is System.Windows.Forms.ToolStripSeparator AndAlso item.visible Then
                    If afterSeparator = True Then
                        item.visible = False
                    ElseIf afterMenuItem = False Then
                        item.visible = False
                    End If
                    afterSeparator = True
                    afterMenuItem = False
                ElseIf TypeOf item Is System.Windows.Forms.ToolStripMenuItem AndAlso item.visible Then
                    afterMenuItem = True
                    afterSeparator = False
                End If
            Next
        End If

        Try
            For Each x As CommandBarControl In Me.Controls
                x.EvaluateRules()
            Next
        Catch ex As Exception
        End Try

        If _isToolTipShown = True Then
            ' Hover tooltips are on only when the stored preference is the text "-1".
            If Preferences.preferenceTable.ContainsKey("ShowTooltipOnMouseHover") AndAlso Preferences.preferenceTable("ShowTooltipOnMouseHover") = "-1" Then
                AppToolbar.Menu.ExToolTip.Show(Me.MenuItem)
            End If
            _isToolTipShown = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds for reflected objects on every opening. Otherwise the XML is loaded and parsed only
    ''' until _buildCompleted is set, and then either the deferred named list or the fragment folder
    ''' is rebuilt on every opening. Afterwards the placeholder and stray separators are tidied, and
    ''' key handlers are attached to the drop-down once.
    ''' </summary>
    Private Sub MenuItem_Click(ByVal sender As Object, e As EventArgs) 'Construct the list for the dropdown when user clicks on the parent toolbar button.
        Try

            If Me.ReflectedObject <> roReflectedObject.roNothing Then
                If Me.ReflectedObject = roReflectedObject.roCurrentProject Then
                    ' The cast assumes a popup that reflects the current project is a
                    ' CommandBarPopupProject.
                    CType(Me, CommandBarPopupProject).ParseProject()
                Else
                    Me.MenuItem.DropDownItems.Clear()
                    If Me.Controls.Count > 0 Then
                        ' Disposes and drops each control until the list is empty, then starts
                        ' from a new list, so rebuilding from XmlElement does not leave old
                        ' entries behind.
                        While Me.Controls.Count <> 0
                            Me.Controls(0).Dispose()
                            Me.Controls(0) = Nothing
                            Me.Controls.Remove(Me.Controls.Item(0))
                        End While
                        Me.Controls = New List(Of CommandBarControl)
                    End If
                    If Me.XmlElement IsNot Nothing Then ParseControls(Me.XmlElement)
                End If
            Else
                ' With the default empty SourceFile, the combined path is AppPath itself, which
                ' File.Exists reports as False for a folder, so nothing is loaded.
                If ParseControlsOnClick AndAlso Me.XmlElement Is Nothing AndAlso (_buildCompleted = False) AndAlso Me.SourceFile IsNot Nothing Then
                    If System.IO.File.Exists(System.IO.Path.Combine(AppSettings.AppPath, Me.SourceFile)) Then
                        Dim settings As New System.Xml.XmlReaderSettings()
                        ' DTDs are skipped and no external resources are resolved while the
                        ' definition file is read. Whitespace nodes are dropped so that only
                        ' elements and text reach ParseControls.
                        settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
                        settings.XmlResolver = Nothing
                        settings.IgnoreWhitespace = True
                        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(System.IO.Path.Combine(AppSettings.AppPath, Me.SourceFile), settings)
                            Me.XmlElement = XDocument.Load(reader).Root
                        End Using
                    End If
                End If
                If ParseControlsOnClick AndAlso (_buildCompleted = False) AndAlso Me.XmlElement IsNot Nothing Then ParseControls(Me.XmlElement)
                ' A list whose name was deferred by PrepareButtonList is created again on each
                ' opening, so its items follow current data; the PrepareButtonList overload it
                ' calls disposes the previous buttons first.
                If _prepareListOnClick Then
                    Dim list As List(Of CommandBarButtonList.PopListItem) = CommandBarButtonList.CreateList(_listName)
                    PrepareButtonList(list, _listName)
                    list = Nothing
                Else
                    ReflectFragments()
                End If
            End If

            ' An empty drop-down gets a blank placeholder again so it can still be opened.
            ' Otherwise the first blank-text item is removed, and the loop exits at once because
            ' the collection has just changed.
            If Me.MenuItem.DropDownItems.Count = 0 Then
                Me.MenuItem.DropDownItems.Add(New System.Windows.Forms.ToolStripMenuItem(""))
            Else
                For Each item In Me.MenuItem.DropDownItems
                    If TypeOf item Is System.Windows.Forms.ToolStripMenuItem Then
                        If CType(item, System.Windows.Forms.ToolStripMenuItem).Text = "" Then
                            Me.MenuItem.DropDownItems.Remove(item)
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Fragment items put separators beside themselves, and the removed placeholder or
            ' reflected items can leave them at the top, at the bottom or side by side.
            For x As Integer = Me.MenuItem.DropDownItems.Count - 1 To 0 Step -1
                ' Scanning from the end keeps the indexes ahead valid after a removal. Example:
                ' [Sep, A, Sep, Sep, B] removes index 3 (it follows a separator) and then index 0
                ' (it is first), leaving [A, Sep, B].
                If TypeOf Me.MenuItem.DropDownItems.Item(x) Is System.Windows.Forms.ToolStripSeparator AndAlso (x = 0 OrElse x = Me.MenuItem.DropDownItems.Count - 1 OrElse TypeOf Me.MenuItem.DropDownItems.Item(x - 1) Is System.Windows.Forms.ToolStripSeparator) Then Me.MenuItem.DropDownItems.RemoveAt(x)
            Next
            ' The drop-down object is captured on the first opening only, so its key handlers are
            ' attached once.
            If _dropDown Is Nothing Then
                _dropDown = Me.MenuItem.DropDown
                AddHandler _dropDown.KeyDown, AddressOf DropDown_KeyDown
                AddHandler _dropDown.PreviewKeyDown, AddressOf DropDown_PreviewKeyDown
                AddHandler _dropDown.KeyUp, AddressOf DropDown_KeyUp
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    Dim _dropDown As ToolStripDropDown = Nothing
    ''' <summary>
    ''' Returns the highlighted child item, or the popup's own menu item when no child is selected.
    ''' DropDown_KeyUp uses it to track keyboard selection.
    ''' </summary>
    Private Function GetSelectedMenuItem() As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem = Nothing

        For Each x In Me.MenuItem.DropDownItems
            If TypeOf x Is ToolStripMenuItem Then
                If (CType(x, ToolStripMenuItem)).Selected = True Then
                    mnuItem = CType(x, ToolStripMenuItem)
                    Exit For
                End If
            End If
        Next
        If mnuItem Is Nothing Then
            mnuItem = Me.MenuItem
        End If
        Return mnuItem
    End Function

    ''' <summary>
    ''' When keyboard navigation moves the highlight to a different item, it hides the extended
    ''' tooltip and records the new item as the toolbar's selected menu item.
    ''' </summary>
    Private Sub DropDown_KeyUp(sender As Object, e As KeyEventArgs)
        Dim mnuItem As ToolStripMenuItem = GetSelectedMenuItem()
        If AppToolbar.SelectedMenuItem IsNot mnuItem Then
            AppToolbar.Menu.ExToolTip.Hide(True)
            AppToolbar.SelectedMenuItem = mnuItem
        End If
    End Sub

    ''' <summary>
    ''' Handles keys before the drop-down processes them. Right on a selected item that has no
    ''' submenu is marked as an input key and goes no further here. F12 opens an ArgumentsMenu for a
    ''' selected call-procedure button. F1 shows the extended tooltip, or opens its help address if
    ''' the tooltip is already visible.
    ''' </summary>
    Private Sub DropDown_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        Static suppressNextKey As Boolean
        Select Case e.KeyCode
            Case Keys.Right
                ' A selected item that has a submenu leaves Right to the normal submenu opening.
                For Each x In MenuItem.DropDownItems
                    If TypeOf x Is ToolStripMenuItem Then
                        If (CType(x, ToolStripMenuItem)).Selected = True Then
                            If (CType(x, ToolStripMenuItem)).HasDropDownItems Then
                                Exit For
                            Else
                                e.IsInputKey = True
                                Exit Sub
                            End If
                        End If
                    End If
                Next

            Case Keys.F12
                If suppressNextKey Then
                    suppressNextKey = False
                    Return
                End If
                ' The selected menu item is matched to its CommandBarControl by reference; only a
                ' CommandBarButton whose own Inherited object is a CommandBarButtonCallProcedure
                ' gets the arguments menu.
                If MenuItem.HasDropDownItems Then
                    Dim sel As ToolStripMenuItem = Nothing
                    For Each x In MenuItem.DropDownItems
                        If TypeOf x Is ToolStripMenuItem Then
                            If (CType(x, ToolStripMenuItem)).Selected = True Then
                                sel = CType(x, ToolStripMenuItem)
                                Exit For
                            End If
                        End If
                    Next
                    If sel IsNot Nothing Then

                        For Each item As CommandBarControl In Me.Controls
                            If item.MenuItem Is sel AndAlso TypeOf item.Inherited Is CommandBarButton Then
                                Dim button As CommandBarButton = CType(item.Inherited, CommandBarButton)
                                If TypeOf button.Inherited Is CommandBarButtonCallProcedure Then
                                    Dim callProcedure As CommandBarButtonCallProcedure = CType(button.Inherited, CommandBarButtonCallProcedure)
                                    Dim menu As New ArgumentsMenu()
                                    menu.Procedure = callProcedure.Procedure
                                    menu.Show()
                                Else
                                    MsgBox("This menu item is not a procedure")
                                End If
                            End If
                        Next
                    End If
                End If
            Case Keys.F1
                If suppressNextKey Then
                    suppressNextKey = False
                    Return
                End If
                ' First F1 press: the tooltip is shown for the selected child, through the
                ' button's own ShowToolTip when it is a CommandBarButton, or for the popup itself
                ' when nothing is selected.
                If AppToolbar.Menu.ExToolTip.Visible = False Then
                    If MenuItem.HasDropDownItems Then
                        Dim sel As ToolStripMenuItem = Nothing
                        For Each x In MenuItem.DropDownItems
                            If TypeOf x Is ToolStripMenuItem Then
                                If (CType(x, ToolStripMenuItem)).Selected = True Then
                                    sel = CType(x, ToolStripMenuItem)
                                    Exit For
                                End If
                            End If
                        Next
                        If sel IsNot Nothing Then
                            For Each item As CommandBarControl In Me.Controls
                                If item.MenuItem Is sel Then
                                    If TypeOf item.Inherited Is CommandBarButton Then
                                        CType(item.Inherited, CommandBarButton).ShowToolTip()
                                    Else
                                        ShowToolTip(item)
                                    End If
                                End If
                            Next
                        Else
                            ShowToolTip(Me)
                        End If
                    End If
                Else
                    ' Second F1 press while the tooltip is visible: its help address, if any, is
                    ' opened with the shell's default handler.
                    If String.IsNullOrEmpty(AppToolbar.Menu.ExToolTip.HelpUrl) = False Then
                        Process.Start(AppToolbar.Menu.ExToolTip.HelpUrl)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The key press is suppressed for every key that reaches KeyDown, so no character handling
    ''' follows in the drop-down.
    ''' </summary>
    Private Sub DropDown_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Hovering hides any previous extended tooltip and marks this popup as selected. It then asks
    ''' for its tooltip only when the hover preference is on.
    ''' </summary>
    Private Sub MenuItem_MouseHover(sender As Object, e As EventArgs)
        AppToolbar.Menu.ExToolTip.Hide(True)
        AppToolbar.SelectedMenuItem = Me.MenuItem
        If Preferences.preferenceTable.ContainsKey("ShowTooltipOnMouseHover") AndAlso Preferences.preferenceTable("ShowTooltipOnMouseHover") = "-1" Then ShowToolTip(Me)
    End Sub

    ''' <summary>
    ''' Works only for controls without their own ToolTipText. It builds lookup keys from the
    ''' caption with "&amp;" removed, and a class-qualified key when under a "Properties" popup
    ''' whose XML has a CallProcedure with a Class attribute. The source comes from that element, or
    ''' else from the topmost popup caption, or "VB". If data is found, it is shown now when the
    ''' drop-down is open, or deferred through _isToolTipShown. Otherwise the menu item gets this
    ''' popup's ToolTipText.
    ''' </summary>
    Friend Sub ShowToolTip(control As CommandBarControl)
        AppToolbar.Menu.ExToolTip.Hide(True)
        If control.ToolTipText Is Nothing Then
            AppToolbar.Menu.ExToolTip.Keys.Clear()
            Dim src As String = ""
            Dim cls As String = ""
            If TypeOf Me.Parent Is CommandBarPopup AndAlso (CType(Me.Parent, CommandBarPopup).Caption.Replace("&", "") = "Properties") Then
                ' Only the first CallProcedure descendant of this popup's own XML supplies Source
                ' and Class.
                Dim elements As List(Of XElement) = (From item In XmlElement.Descendants Where (item.Name = System.Xml.Linq.XName.Get("CallProcedure")) Select item).ToList
                If elements.Count > 0 Then
                    If elements(0).Attribute(XName.Get("Source")) IsNot Nothing Then src = elements(0).Attribute(XName.Get("Source")).Value
                    If elements(0).Attribute(XName.Get("Class")) IsNot Nothing Then cls = elements(0).Attribute(XName.Get("Class")).Value
                End If
            End If
            ' Example: caption "&Name" with Class "Form" gives the keys "Form.Name" and then
            ' "Name".
            If String.IsNullOrEmpty(cls) = False Then AppToolbar.Menu.ExToolTip.Keys.Add(cls + "." + control.Caption.Replace("&", ""))
            AppToolbar.Menu.ExToolTip.Keys.Add(control.Caption.Replace("&", ""))
            If String.IsNullOrEmpty(src) Then
                Dim topControl As CommandBarControl = control
                If TypeOf control Is CommandBarPopup Then topControl = control
                ' Walks up through popup parents to the top one. Example: an item under a popup
                ' "&Files" at the top of the toolbar gives src "Files", which is used only if
                ' AppToolbar.ToolTipsIndexes has that key.
                While TypeOf topControl.Parent Is CommandBarPopup
                    topControl = topControl.Parent
                End While
                src = topControl.Caption.Replace("&", "")
                If AppToolbar.ToolTipsIndexes.ContainsKey(src) = True Then
                    AppToolbar.Menu.ExToolTip.Source = src
                Else
                    AppToolbar.Menu.ExToolTip.Source = "VB"
                End If
            Else
                AppToolbar.Menu.ExToolTip.Source = src
            End If
            AppToolbar.Menu.ExToolTip.Code = ""
            AppToolbar.Menu.ExToolTip.GetData()
            If AppToolbar.Menu.ExToolTip.HasData = True Then
                ' The standard tooltip is cleared so that it does not appear alongside the
                ' extended one.
                control.MenuItem.ToolTipText = ""
                If _isDropDownOpened Then
                    AppToolbar.Menu.ExToolTip.Show(control.MenuItem)
                End If
                _isToolTipShown = True
            End If
        End If
        If _isToolTipShown = False Then control.MenuItem.ToolTipText = Me.ToolTipText
    End Sub

    ''' <summary>
    ''' Keeps the children in line with the fragment folder for this popup. Subfolders become popups
    ''' and *.vb6 files become items, matched to existing controls by caption without "&amp;" and
    ''' ignoring case. Fragment-folder controls whose entry has gone are removed and disposed. New
    ''' subfolders, then new files, each sorted by name, are inserted after the matched fragment
    ''' controls, followed by public procedures read from the folder's .bas files.
    ''' </summary>
    Private Sub ReflectFragments()
        Dim fragmentPath As String = Helper.CommandBarControlPath(Me)
        Dim di As New System.IO.DirectoryInfo(fragmentPath)
        If di.Exists Then
            Dim files As List(Of System.IO.FileInfo) = (From f In di.GetFiles("*.vb6") Order By f.Name).ToList()
            Dim subDirs As List(Of System.IO.DirectoryInfo) = (From f In di.GetDirectories() Order By f.Name).ToList()
            Dim insertPos As Integer = 0
            ' Walks the controls backwards so removals do not shift controls that are still to be
            ' checked. A matched entry is dropped from its pending list so it is not added twice.
            ' Example: controls [A from the folder, B from the XML] with files a.vb6 and c.vb6: B
            ' has no match but is kept, and A matches, making insertPos 1. C is then inserted at
            ' 1, giving [A, C, B].
            For x As Integer = Me.Controls.Count - 1 To 0 Step -1
                Dim item As CommandBarControl = Me.Controls.Item(x)
                If TypeOf item.Inherited Is CommandBarPopup Then
                    Dim dirInfo As System.IO.DirectoryInfo = Nothing
                    For Each subDir In subDirs
                        If subDir.Name.ToLower = item.Caption.Replace("&", "").ToLower Then
                            dirInfo = subDir
                            Exit For
                        End If
                    Next
                    If dirInfo IsNot Nothing Then
                        subDirs.Remove(dirInfo)
                        If item.IsFromVBAFragmentFolder Then insertPos += 1
                    Else
                        If item.IsFromVBAFragmentFolder = True Then
                            Me.Controls.Remove(item)
                            item.Dispose()
                        End If
                    End If
                Else
                    Dim fi As System.IO.FileInfo = Nothing
                    For Each f In files
                        If System.IO.Path.GetFileNameWithoutExtension(f.Name).ToLower = item.Caption.Replace("&", "").ToLower Then
                            fi = f
                            Exit For
                        End If
                    Next
                    If fi IsNot Nothing Then
                        files.Remove(fi)
                        If item.IsFromVBAFragmentFolder Then insertPos += 1
                    Else
                        If item.IsFromVBAFragmentFolder Then
                            Me.Controls.Remove(item)
                            item.Dispose()
                        End If
                    End If
                End If
            Next
            
            ' Leading separators left by removed fragment controls are dropped. The loop stops if
            ' the drop-down becomes empty.
            If Me.MenuItem.HasDropDownItems Then
                While TypeOf Me.MenuItem.DropDownItems.Item(0) Is System.Windows.Forms.ToolStripSeparator
                    Me.MenuItem.DropDownItems.RemoveAt(0)
                    If Me.MenuItem.DropDownItems.Count=0 Then Exit While
                End While
            End If

            For Each f As System.IO.DirectoryInfo In subDirs
                Dim control As New CommandBarControl(f, Me, insertPos)
                Me.Controls.Insert(insertPos, control)
                insertPos += 1
            Next

            For Each f As System.IO.FileInfo In files
                Dim control As New CommandBarControl(f, Me, insertPos)
                Me.Controls.Insert(insertPos, control)
                insertPos += 1
            Next

            ' Procedures from all .bas files are merged and sorted by name. Each new control is
            ' told whether it is the first and the last of that sorted set.
            Dim lstProcsAll As New List(Of Procedure)
            files = (From f In di.GetFiles("*.bas")).ToList()
            For Each f As System.IO.FileInfo In files
                GetPublicProceduresFromFile(f, lstProcsAll)
            Next
            lstProcsAll = (From f In lstProcsAll Order By f.Name).ToList

            Dim insertCnt As Integer = 0
            Dim separators As Integer = 0

            For Each proc In lstProcsAll
                Dim cbc As New CommandBarControl(proc, Me, insertPos, separators, insertCnt = 0, insertCnt = lstProcsAll.Count - 1)
                Me.Controls.Insert(insertPos, cbc)
                insertPos += 1
                insertCnt += 1
            Next

        End If
    End Sub

    ''' <summary>
    ''' Adds a Procedure for each line that, once trimmed, starts with "Public Function", "Public
    ''' Sub", "Function" or "Sub"; other Private declarations do not match. Errors are reported and
    ''' end the scan. Each Procedure's Source is "file:" plus the full path.
    ''' </summary>
    Private Sub GetPublicProceduresFromFile(ByVal fi As System.IO.FileInfo, ByRef procedures As List(Of Procedure))
        Try
            Dim pos As Integer = 0
            Dim ln As String
            Dim lines() As String = System.IO.File.ReadAllLines(fi.FullName)
            For pos = 0 To lines.Length - 1
                ln = lines(pos)
                If ln.Trim.StartsWith("Public Function") _
                    OrElse ln.Trim.StartsWith("Public Sub") _
                    OrElse ln.Trim.StartsWith("Function") _
                    OrElse ln.Trim.StartsWith("Sub") Then
                    Dim s As String = ""
                    ' A declaration continues only while the untrimmed line ends exactly in "_",
                    ' which is replaced by a space before joining. Example: "Public Sub F(a As
                    ' Long, _" and "  b As Long)" join to "Public Sub F(a As Long,  " + "  b As
                    ' Long)".
                    If ln.EndsWith("_") = False Then
                        s = ln
                    Else
                        Do While ln.EndsWith("_")
                            ln = ln.Substring(0, ln.Length - 1) + " "
                            s += ln
                            pos += 1
                            ln = lines(pos)
                        Loop
                        s += ln
                    End If
                    If String.IsNullOrEmpty(s) = False Then
                        Dim proc As New Procedure(s)
                        proc.Source = "file:" + fi.FullName
                        procedures.Add(proc)
                    End If
                End If
            Next
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ''' <summary>
    ''' Reads a CommandBarButtonList element. The first child that is not a rule element names the
    ''' operation and supplies the template and the InsertName Type. The List attribute then decides
    ''' the outcome: VbaTypes and VbaTypesEx are built at once here, a comma-separated name goes to
    ''' PrepareCustomButtonList, and any other name, even an empty one, is recorded for building
    ''' when the drop-down opens.
    ''' </summary>
    Private Sub PrepareButtonList(ByVal element As XElement)
        If element Is Nothing Then Return
        Dim list As List(Of CommandBarButtonList.PopListItem)

        Dim listTemplate As String = ""
        Dim operation As String = ""

        If element.Elements IsNot Nothing Then
            For Each e As XElement In element.Elements
                If e.Name.ToString <> CommandBarControl.ElementEnabledIfs AndAlso e.Name.ToString <> CommandBarControl.ElementVisibleIfs Then
                    operation = e.Name.ToString
                    If operation = "InsertName" AndAlso e.Attribute(XName.Get("Type")) IsNot Nothing Then _insertNameType = CStr(e.Attribute(XName.Get("Type")))
                    Dim cd As XCData = (From item In e.DescendantNodes Where TypeOf item Is XCData Select CType(item, XCData)).FirstOrDefault
                    If cd IsNot Nothing Then
                        _template = cd.Value
                    Else
                        _template = e.Value
                    End If
                    Exit For
                End If
            Next
        End If

        Dim listName As String = String.Empty

        list = Nothing

        If element.Attribute(XName.Get("List")) IsNot Nothing Then listName = element.Attribute(XName.Get("List")).Value

        Select Case listName
            Case "VbaTypes"
                list = CommandBarButtonList.VbaTypes
            Case "VbaTypesEx"
                list = CommandBarButtonList.VbaTypesEx
            ' Data lists are only recorded together with the operation. MenuItem_Click builds them
            ' through CommandBarButtonList.CreateList on each opening.
            Case "Worksheets", "NamedRanges", "Tables", "Queries", "Classes", "Forms", "Reports", "Labels"
                _prepareListOnClick = True
                _listName = listName
                _operation = operation
                Return
            Case Else
                'Custom button list
                If listName.Contains(",") Then
                    list = CommandBarButtonList.CreateList(listName)
                    PrepareCustomButtonList(list, element)
                Else
                    ' A single custom name is recorded as well, but the operation is not recorded
                    ' on this path.
                    _prepareListOnClick = True
                    _listName = listName
                End If
                Exit Sub
        End Select

        ' Each list item becomes a CommandBarControl with its own menu item and a
        ' CommandBarButton. Its concrete class comes from the first child named after one of the
        ' Declare operations.
        If list IsNot Nothing Then
            For Each item As CommandBarButtonList.PopListItem In list
                Dim cbc As New CommandBarControl
                cbc.Parent = Me
                cbc.Type = MsoControlType.msoControlButton
                cbc.Caption = CommandBarButtonList.Caption(item)
                cbc.BeginGroup = False
                cbc.Style = MsoButtonStyle.msoButtonIconAndCaption

                Dim itm As New System.Windows.Forms.ToolStripMenuItem()
                itm.Text = cbc.Caption
                itm.AutoToolTip = False
                itm.Image = IconHandling.IconSelector.Icon(item.IconFile, cbc.Caption)
                cbc.MenuItem = itm

                Dim cbb As CommandBarButton = Helper.Construct(Of CommandBarControl, CommandBarButton)(cbc)
                With cbb
                    If element.HasElements Then
                        For Each e As XElement In element.Elements
                            Select Case e.Name
                                Case "DeclareVariable"
                                    .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonDeclareVariable)(cbb)
                                Case "DeclareArray"
                                    .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonDeclareArray)(cbb)
                                Case "DeclareConstant"
                                    .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonDeclareConstant)(cbb)
                                Case "DeclareProcedure"
                                    .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonDeclareProcedure)(cbb)
                                Case "DeclareProperty"
                                    .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonDeclareProperty)(cbb)
                            End Select
                            ' The child element's Type attribute is set to the item's name before
                            ' the element is parsed, so each button gets its own type. Only the
                            ' first child that yields a button class is used.
                            If .Inherited IsNot Nothing Then
                                e.SetAttributeValue(XName.Get("Type"), item.Name)
                                Dim args() As Object = {e}
                                ' Parse is invoked by name through reflection on the concrete
                                ' class, whether public or not, so the subclass's own Parse
                                ' handles the element.
                                .Inherited.GetType.InvokeMember("Parse", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, .Inherited, args)
                                Exit For
                            End If
                        Next
                    End If
                End With
                ' Button handlers are added only after the concrete class has parsed its element.
                cbb.AddButtonHandlers()
                cbc.Inherited = cbb

                Me.MenuItem.DropDownItems.Add(itm)
                Me.Controls.Add(cbc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used for deferred lists. It clears the shown items and, when a new list exists, disposes and
    ''' discards the old controls before building the new ones. The listName argument does not
    ''' affect the result.
    ''' </summary>
    Friend Sub PrepareButtonList(ByVal list As List(Of CommandBarButtonList.PopListItem), ByVal listName As String)
        Me.MenuItem.DropDownItems.Clear()
        If list IsNot Nothing AndAlso Me.Controls.Count > 0 Then
            While Me.Controls.Count <> 0
                Me.Controls(0).Dispose()
                Me.Controls(0) = Nothing
                Me.Controls.Remove(Me.Controls.Item(0))
            End While
            Me.Controls = New List(Of CommandBarControl)
        End If
        PrepareButtonList(list)
    End Sub

    ''' <summary>
    ''' Appends one button per list item, choosing its class from _operation. GenerateClass gets a
    ''' Table attribute, InsertFragment gets the template with the item name put in, and any other
    ''' operation gives an InsertName button with Name and ListName attributes.
    ''' </summary>
    Friend Sub PrepareButtonList(ByVal list As List(Of CommandBarButtonList.PopListItem))
        If list IsNot Nothing Then
            For Each item As CommandBarButtonList.PopListItem In list
                Dim cbc As New CommandBarControl
                cbc.Parent = Me
                cbc.Type = MsoControlType.msoControlButton
                cbc.Caption = CommandBarButtonList.Caption(item)
                cbc.BeginGroup = False
                cbc.Style = MsoButtonStyle.msoButtonIconAndCaption

                Dim itm As New System.Windows.Forms.ToolStripMenuItem()
                itm.Text = cbc.Caption
                itm.AutoToolTip = False
                ' Items of data lists get no icon. Only other list names look up an icon for the
                ' item.
                Select Case _listName
                    Case "Worksheets", "NamedRanges", "Tables", "Queries", "Classes", "Forms", "Reports", "Labels"

                    Case Else
                        itm.Image = IconHandling.IconSelector.Icon(item.IconFile, cbc.Caption)
                End Select

                cbc.MenuItem = itm

                Dim cbb As CommandBarButton = Helper.Construct(Of CommandBarControl, CommandBarButton)(cbc)
                With cbb
                    Dim e As XElement = Nothing
                    Select Case _operation
                        Case "GenerateClass"
                            .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonGenerateClass)(cbb)
                            e = New XElement(XName.Get("GenerateClass"), New XAttribute("Table", item.Name))
                        Case "InsertFragment"
                            .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonInsertFragment)(cbb)
                            e = New XElement(XName.Get("InsertFragment"))
                            ' Example: template "Dim x As <ListItem>" for item "Customer" becomes
                            ' "Dim x As Customer". ":ListItem" keeps its colon, as in ":Customer".
                            Dim s As String = _template.Replace(":ListItem", ":" + item.Name).Replace("<ListItem>", item.Name)
                            Dim c As New XCData(s)
                            e.Add(c)
                        Case Else
                            .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonInsertName)(cbb)
                            e = New XElement(XName.Get("InsertName"), New XAttribute("Name", item.Name))
                            ' The recorded InsertName Type is passed on only for the "Labels"
                            ' list.
                            If _listName = "Labels" AndAlso String.IsNullOrEmpty(_insertNameType) = False Then
                                e.Add(New XAttribute("Type", _insertNameType))
                            End If
                            e.Add(New XAttribute("ListName", _listName))
                    End Select
                    If .Inherited IsNot Nothing Then
                        Dim args() As Object = {e}
                        .Inherited.GetType.InvokeMember("Parse", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, .Inherited, args)
                    End If
                End With
                cbb.AddButtonHandlers()
                cbc.Inherited = cbb

                Me.MenuItem.DropDownItems.Add(itm)
                Me.Controls.Add(cbc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds buttons for a comma-separated custom list, using the first child element of the list
    ''' element as the pattern for every item. Each caption gets the Caption attribute as a prefix,
    ''' and only the first new button starts a group, and only when controls already exist.
    ''' </summary>
    Private Sub PrepareCustomButtonList(ByVal list As List(Of CommandBarButtonList.PopListItem), ByVal element As XElement)
        If element.HasElements = False Then Return
        Dim captionPrefix As String = ""
        If element.Attribute(XName.Get("Caption")) IsNot Nothing Then captionPrefix = element.Attribute(XName.Get("Caption")).Value

        Dim startGroup As Boolean = (Me.Controls.Count > 0)

        If list IsNot Nothing Then
            For Each item As CommandBarButtonList.PopListItem In list
                Dim cbc As New CommandBarControl
                cbc.Parent = Me
                cbc.Type = MsoControlType.msoControlButton
                cbc.Caption = captionPrefix + CommandBarButtonList.Caption(item)
                cbc.BeginGroup = startGroup
                startGroup = False
                cbc.Style = MsoButtonStyle.msoButtonIconAndCaption

                Dim itm As New System.Windows.Forms.ToolStripMenuItem()
                itm.Text = cbc.Caption
                itm.AutoToolTip = False

                itm.Image = IconHandling.IconSelector.Icon(item.IconFile, cbc.Caption)


                cbc.MenuItem = itm

                Dim cbb As CommandBarButton = Helper.Construct(Of CommandBarControl, CommandBarButton)(cbc)
                With cbb
                    ' The pattern is taken from the first child element, whatever its name. Only
                    ' InsertFragment and CallProcedure produce a parsed button; any other name
                    ' leaves e as Nothing, so no Parse runs.
                    Dim elem As XElement = (From item1 In element.Elements Select (item1)).First
                    Dim e As XElement = Nothing
                    Select Case elem.Name
                        Case "InsertFragment"
                            Dim s As String = ""
                            .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonInsertFragment)(cbb)
                            e = New XElement(XName.Get("InsertFragment"))
                            Dim cd As XCData = (From itm1 In elem.DescendantNodes Where TypeOf itm1 Is XCData Select CType(itm1, XCData)).FirstOrDefault
                            If cd IsNot Nothing Then
                                s = cd.Value
                            Else
                                s = elem.Value
                            End If
                            ' The template comes from the first CDATA section, or else from the
                            ' element's text, with the item name substituted. Example: "Call
                            ' Run(<ListItem>)" for item "Orders" becomes "Call Run(Orders)".
                            s = s.Replace(":ListItem", ":" + item.Name).Replace("<ListItem>", item.Name)
                            Dim c As New XCData(s)
                            e.Add(c)
                        Case "CallProcedure"
                            .Inherited = Helper.Construct(Of CommandBarButton, CommandBarButtonCallProcedure)(cbb)
                            Dim s As String = elem.ToString
                            ' The element is parsed from its serialized text, where a "<ListItem>"
                            ' in text content appears escaped as "&lt;ListItem&gt;". Both forms
                            ' are replaced before the text is parsed again.
                            s = s.Replace(":ListItem", ":" + item.Name).Replace("&lt;ListItem&gt;", item.Name)
                            e = XDocument.Parse(s).Root
                    End Select
                    If e IsNot Nothing AndAlso .Inherited IsNot Nothing Then
                        Dim args() As Object = {e}
                        .Inherited.GetType.InvokeMember("Parse", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, .Inherited, args)
                    End If
                End With
                cbb.AddButtonHandlers()
                cbc.Inherited = cbb

                Me.MenuItem.DropDownItems.Add(itm)
                Me.Controls.Add(cbc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Climbs through popup parents and returns the first non-empty ParentClass. It returns "" when
    ''' none is found or an error occurs.
    ''' </summary>
    Private Function GetParentClass() As String
        Dim className As String = ""
        Try
            Dim p As Object = Me.Parent
            Do
                If TypeOf p Is CommandBarPopup = False Then Exit Do
                className = CType(p, CommandBarPopup).ParentClass
                If String.IsNullOrEmpty(className) = False Then Exit Do
                p = CType(p, CommandBarPopup).Parent
            Loop
        Catch ex As Exception
        End Try
        Return className
    End Function

    ''' <summary>
    ''' Disposing drops the reference to the child control list and marks the popup as disposed;
    ''' repeated calls do nothing further.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                Me.Controls = Nothing
            End If
        End If
        disposed = True
    End Sub

    ' Track whether Dispose has been called.
    Private disposed As Boolean = False


End Class
