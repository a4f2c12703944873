' Builds a menu item for one button from its XML element and hands the button's action to a
' specialised subclass instance held in Inherited. Parse places a ToolStripMenuItem either at the
' end of a CommandBarButtonMenu's strip or into a popup's drop-down at Index. It then finds the
' first child element whose name matches an action constant, constructs the matching subclass
' through Construct and calls that object's own Parse by reflection. Hovering may show a shared
' extended tooltip whose preview code comes from the action's GetCode. Clicking checks the
' licence, records the last called procedure and invokes the action's Execute by reflection.
Imports System.Windows.Forms
Imports System.Xml.Linq

Public Class CommandBarButton
    Inherits CommandBarControl

    ''' <summary>
    ''' Element names recognised inside a button's XML element; in Parse each selects one action
    ''' subclass, and the matched name is kept in ActionName.
    ''' </summary>
    Friend Const DeclareVariable As String = "DeclareVariable"
    Friend Const DeclareArray As String = "DeclareArray"
    Friend Const DeclareConstant As String = "DeclareConstant"
    Friend Const DeclareProcedure As String = "DeclareProcedure"
    Friend Const DeclareProperty As String = "DeclareProperty"
    Friend Const InsertWith As String = "InsertWith"
    Friend Const InsertName As String = "InsertName"
    Friend Const InsertCollectionPattern As String = "InsertCollectionPattern"
    Friend Const InsertFragment As String = "InsertFragment"
    Friend Const InsertClassModule As String = "InsertClassModule"
    Friend Const ExecuteCommand As String = "ExecuteCommand"
    Friend Const CallProcedure As String = "CallProcedure"
    Friend Const OpenUrl As String = "OpenUrl"
    Friend Const OpenFolder As String = "OpenFolder"
    Friend Const OpenTextFile As String = "OpenTextFile"
    Friend Const ManageFragments As String = "ManageFragments"
    Friend Const AddFragment As String = "AddFragment"
    Friend Const GenerateClass As String = "GenerateClass"
    Friend Const InsertArgument As String = "InsertArgument"

    ''' <summary>
    ''' ActionName holds the matched element name; IsProcedureWithReturnType is set only for
    ''' CallProcedure children and Pattern only for InsertCollectionPattern children, and both stay
    ''' unchanged otherwise.
    ''' </summary>
    Friend Property ActionName As String
    Friend Property IsProcedureWithReturnType As Boolean
    Friend Property Pattern As String

    ''' <summary>
    ''' Guards Dispose so that handler removal and disposal of the action object happen at most
    ''' once.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Subclasses override this to read their own element, but they are reached only through the
    ''' reflection call below, which passes them the matched child element rather than the button
    ''' element.
    ''' </summary>
    Friend Overridable Shadows Sub Parse(ByVal element As XElement)
        ' Buttons inside a CommandBarButtonMenu are appended to the end of its MenuStrip, so Index
        ' plays no part on this path.
        If TypeOf (Parent) Is CommandBarButtonMenu Then
            If CType(Parent, CommandBarButtonMenu).MenuStrip IsNot Nothing Then
                If BeginGroup Then
                    CType(Parent, CommandBarButtonMenu).MenuStrip.Items.Add(New ToolStripSeparator())
                End If
                MenuItem = New ToolStripMenuItem()
                MenuItem.Text = Caption
                MenuItem.AutoToolTip = False
                ' Only the icon-and-caption style shows the image; every other style gives a
                ' text-only item.
                If Style = MsoButtonStyle.msoButtonIconAndCaption Then MenuItem.Image = Image
                CType(Parent, CommandBarButtonMenu).MenuStrip.Items.Add(MenuItem)
            End If
        ElseIf CType(Parent, CommandBarPopup).MenuItem IsNot Nothing Then
            Dim insertIndex As Integer
            Dim hideItem As Boolean = False

            ' A Parent attribute makes the caption depend on the popup's ParentClass; with an
            ' empty ParentClass the item is still created but hidden, so later code can still
            ' reach MenuItem.
            If element.Attribute("Parent") IsNot Nothing Then
                If TypeOf (Parent) Is CommandBarPopup Then
                    ParentClass = CType(Parent, CommandBarPopup).ParentClass
                End If
                hideItem = String.IsNullOrEmpty(ParentClass)
            End If
            ' The literal "parent" in the caption becomes the class name, e.g. "New parent" with
            ' ParentClass "Order" gives "New Order"; the match is case-sensitive.
            Caption = Caption.Replace("parent", ParentClass)

            ' A negative Index means append: with 4 existing drop-down items, insertIndex becomes
            ' 4.
            insertIndex = Index
            If insertIndex < 0 Then
                insertIndex = CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Count
            End If

            ' The separator takes insertIndex and the item goes one slot after it, e.g. with Index
            ' 2 the separator lands at 2 and the item at 3.
            If BeginGroup Then
                CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(insertIndex, New ToolStripSeparator())
                insertIndex = insertIndex + 1
            End If

            MenuItem = New ToolStripMenuItem()
            MenuItem.Text = Caption
            MenuItem.AutoToolTip = False
            If Style = MsoButtonStyle.msoButtonIconAndCaption Then MenuItem.Image = Image
            CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(insertIndex, MenuItem)

            ' Visibility is set after insertion, so a hidden item still keeps its slot in
            ' DropDownItems.
            MenuItem.Visible = Not hideItem
        End If

        ' Children are scanned in document order; the first child whose name matches an action
        ' wins, because the loop exits once Inherited is set.
        If element.HasElements Then
            For Each innerElement As XElement In element.Elements
                Dim elementKind As String = innerElement.Name.ToString
                Select Case elementKind
                    ' Any child named by an action constant has its name recorded; children with
                    ' other names leave ActionName untouched and the loop moves on.
                    Case DeclareVariable, DeclareArray, DeclareConstant, DeclareProcedure, _
                         DeclareProperty, _
                         InsertClassModule, InsertCollectionPattern, InsertFragment, InsertName, InsertWith, _
                         ExecuteCommand, CallProcedure, OpenUrl, OpenFolder, OpenTextFile, _
                         ManageFragments, AddFragment, GenerateClass, InsertArgument
                        ActionName = elementKind
                        If elementKind = CallProcedure Then
                            ' True only when a ReturnType attribute exists and its value is not
                            ' empty.
                            IsProcedureWithReturnType = innerElement.Attribute("ReturnType") IsNot Nothing AndAlso innerElement.Attribute("ReturnType").Value.Length > 0
                        ElseIf elementKind = InsertCollectionPattern Then
                            ' An absent or empty Pattern attribute keeps whatever Pattern already
                            ' held.
                            If innerElement.Attribute("Pattern") IsNot Nothing AndAlso innerElement.Attribute("Pattern").Value.Length > 0 Then
                                Pattern = innerElement.Attribute("Pattern").Value
                            End If
                        End If
                End Select
                ' Each action name maps to exactly one subclass here, built with this button
                ' passed to Helper.Construct.
                Select Case elementKind
                    Case DeclareVariable
                        Inherited = Construct(Of CommandBarButtonDeclareVariable)()
                    Case DeclareArray
                        Inherited = Construct(Of CommandBarButtonDeclareArray)()
                    Case DeclareConstant
                        Inherited = Construct(Of CommandBarButtonDeclareConstant)()
                    Case DeclareProcedure
                        Inherited = Construct(Of CommandBarButtonDeclareProcedure)()
                    Case InsertFragment
                        Inherited = Construct(Of CommandBarButtonInsertFragment)()
                    Case ExecuteCommand
                        Inherited = Construct(Of CommandBarButtonExecuteCommand)()
                    Case OpenUrl
                        Inherited = Construct(Of CommandBarButtonOpenUrl)()
                    Case CallProcedure
                        Inherited = Construct(Of CommandBarButtonCallProcedure)()
                        ' A Source attribute equal to "Project" removes the menu icon; this relies
                        ' on MenuItem having been created by the placement code above.
                        If innerElement.Attribute("Source") IsNot Nothing AndAlso innerElement.Attribute("Source") = "Project" Then
                            MenuItem.Image = Nothing
                        End If
                    Case InsertCollectionPattern
                        Inherited = Construct(Of CommandBarButtonInsertCollectionPattern)()
                    Case OpenFolder
                        Inherited = Construct(Of CommandBarButtonOpenFolder)()
                    Case OpenTextFile
                        Inherited = Construct(Of CommandBarButtonOpenTextFile)()
                    Case DeclareProperty
                        Inherited = Construct(Of CommandBarButtonDeclareProperty)()
                    Case InsertWith
                        Inherited = Construct(Of CommandBarButtonInsertWith)()
                    Case InsertName
                        Inherited = Construct(Of CommandBarButtonInsertName)()
                        ' A ListName attribute likewise removes the icon.
                        If innerElement.Attribute("ListName") IsNot Nothing Then
                            MenuItem.Image = Nothing
                        End If
                    Case ManageFragments
                        Inherited = Construct(Of CommandBarButtonManageFragments)()
                    Case AddFragment
                        Inherited = Construct(Of CommandBarButtonAddFragment)()
                    Case InsertClassModule
                        Inherited = Construct(Of CommandBarButtonInsertClassModule)()
                    Case InsertArgument
                        Inherited = Construct(Of CommandBarButtonInsertArgument)()
                End Select
                If Inherited IsNot Nothing Then
                    Dim args() As Object = New Object() {innerElement}
                    ' Reflection with NonPublic and Instance flags finds the Friend Parse override
                    ' on the runtime type of the action object.
                    Inherited.GetType.InvokeMember("Parse", Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod, Nothing, Inherited, args)
                    Exit For ' wish DeclareVariable would come first!!! Can avoid performing some of the tests.
                End If
            Next
        End If
        ' Handlers are attached even when no action was found; a click then does nothing because
        ' Inherited is Nothing.
        AddButtonHandlers()
    End Sub

    ''' <summary>
    ''' Does nothing when no menu item was created, e.g. when the parent had neither a strip nor a
    ''' menu item.
    ''' </summary>
    Friend Sub AddButtonHandlers()
        If MenuItem IsNot Nothing Then
            AddHandler MenuItem.Click, AddressOf MenuItem_Click
            AddHandler MenuItem.MouseHover, AddressOf MenuItem_MouseHover
        End If
    End Sub

    ''' <summary>
    ''' Mirrors AddButtonHandlers and is called from Dispose, so the menu item stops holding
    ''' delegates that point back to this button.
    ''' </summary>
    Friend Sub RemoveButtonHandlers()
        If MenuItem IsNot Nothing Then
            RemoveHandler MenuItem.Click, AddressOf MenuItem_Click
            RemoveHandler MenuItem.MouseHover, AddressOf MenuItem_MouseHover
        End If
    End Sub

    ''' <summary>
    ''' An explicit ToolTipText always gives the plain tooltip; otherwise the extended tooltip is
    ''' filled with keys, a source and preview code, and shown only when it reports data, else the
    ''' plain ToolTipText (Nothing here) is used.
    ''' </summary>
    Public Sub ShowToolTip()
        If ToolTipText Is Nothing Then
            Dim code As String = ""
            Dim ignoreList As List(Of String)
            ' Keys are cleared first because one ExToolTip object is reached by every button
            ' through AppToolbar.Menu.
            AppToolbar.Menu.ExToolTip.Keys.Clear()
            ' Ampersands mark access keys in captions; removing them gives the plain key text,
            ' e.g. "&Insert" becomes "Insert".
            AppToolbar.Menu.ExToolTip.Keys.Add(Caption.Replace("&", ""))
            ' Buttons captioned Get, Let or Set take the menu-based source branch even when their
            ' action calls a procedure.
            ignoreList = New List(Of String) From {"Get", "Let", "Set"}
            If TypeOf Inherited Is CommandBarButtonCallProcedure AndAlso Not ignoreList.Contains(Caption.Replace("&", "")) Then
                Dim calledProcedure As Procedure = CType(Me.Inherited, CommandBarButtonCallProcedure).Procedure
                AppToolbar.Menu.ExToolTip.Source = calledProcedure.Source
                ' For a procedure Save in class Document, both "Save" and "Document.Save" are
                ' added as keys.
                AppToolbar.Menu.ExToolTip.Keys.Add(calledProcedure.Name)
                AppToolbar.Menu.ExToolTip.Keys.Add(calledProcedure.ClassName + "." + calledProcedure.Name)
            Else
                ' This default source applies when the button is not inside a popup.
                Dim itemSource As String = "VB"
                If TypeOf Me.Parent Is CommandBarPopup Then
                    Dim popup As CommandBarPopup
                    popup = CType(Me.Parent, CommandBarPopup)
                    ' Walks up nested popups to the top-level one, whose caption becomes the
                    ' source, e.g. a button in "Arrays" under "&Declare" gets the source
                    ' "Declare".
                    While TypeOf popup.Parent Is CommandBarPopup
                        popup = CType(popup.Parent, CommandBarPopup)
                    End While
                    itemSource = popup.Caption.Replace("&", "")
                End If

                AppToolbar.Menu.ExToolTip.Source = itemSource
            End If
            ' Only action types that define GetCode supply preview code. For others, or with no
            ' action, the code stays empty.
            If Inherited IsNot Nothing AndAlso Inherited.GetType.GetMethod("GetCode", Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod) IsNot Nothing Then
                code = Inherited.GetType.InvokeMember("GetCode", Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod, Nothing, Inherited, Nothing)
            End If
            AppToolbar.Menu.ExToolTip.Code = code
            ' GetData runs only after Keys, Source and Code are all set, and HasData is read only
            ' after it.
            AppToolbar.Menu.ExToolTip.GetData()
            If AppToolbar.Menu.ExToolTip.HasData() Then
                ' The standard tooltip is cleared so it does not appear alongside the extended
                ' one.
                MenuItem.ToolTipText = ""
                AppToolbar.Menu.ExToolTip.Show(MenuItem)
            Else
                MenuItem.ToolTipText = ToolTipText
            End If
        Else
            MenuItem.ToolTipText = ToolTipText
        End If
    End Sub

    ''' <summary>
    ''' Passes this button to Helper.Construct and returns the new T, which is itself a
    ''' CommandBarButton.
    ''' </summary>
    Private Function Construct(Of T As {New, CommandBarButton})() As T
        Return Helper.Construct(Of CommandBarButton, T)(Me)
    End Function

    Private Sub MenuItem_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Any extended tooltip already open is hidden before the hovered item is recorded as
        ' selected.
        AppToolbar.Menu.ExToolTip.Hide(True)

        AppToolbar.SelectedMenuItem = MenuItem

        ' The preference is stored as text, and "-1" is VB's numeric value for True; without that
        ' entry, hovering shows nothing extra.
        If Preferences.preferenceTable.ContainsKey("ShowTooltipOnMouseHover") AndAlso Preferences.preferenceTable.Item("ShowTooltipOnMouseHover") = "-1" Then
            ShowToolTip()
        End If
    End Sub

    Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Without an action object the click has no effect; a refused licence check shows the
        ' licence dialog instead of running the action.
        If Inherited IsNot Nothing Then
            CodeContext.ButtonClicked.DefineProduct(Me)
            If LicManager.Allowed(Me) Then
                ' CallProcedure clicks remember their procedure; InsertArgument, OpenUrl and
                ' InsertName keep the previous value, and every other action clears it.
                If TypeOf Inherited Is CommandBarButtonCallProcedure Then
                    AppToolbar.LastMenuClickCalledProcedure = CType(Inherited, CommandBarButtonCallProcedure).Procedure
                ElseIf Not TypeOf Inherited Is CommandBarButtonInsertArgument AndAlso _
                    Not TypeOf Inherited Is CommandBarButtonOpenUrl AndAlso _
                    Not TypeOf Inherited Is CommandBarButtonInsertName Then
                    AppToolbar.LastMenuClickCalledProcedure = Nothing
                End If
                Try
                    ' Execute is found by reflection on the runtime type; an exception raised
                    ' inside it is reported, and the click still goes on to record LastPopup.
                    Inherited.GetType.InvokeMember("Execute", Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod, Nothing, Inherited, Nothing)
                Catch ex As Exception
                    Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", , "The action you requested was not performed.")
                End Try
                If TypeOf (Parent) Is CommandBarPopup Then
                    AppToolbar.LastPopup = CType(Parent, CommandBarPopup)
                End If
            Else
                Using message As New LicMessage()
                    message.ShowDialog()
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Managed cleanup runs only when disposing is True, while disposed is set in both cases so any
    ''' later call does nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                RemoveButtonHandlers()
                ' Dispose managed resources.
                If Inherited IsNot Nothing Then
                    ' The action object is disposed through reflection on its runtime type.
                    Inherited.GetType.InvokeMember("Dispose", Reflection.BindingFlags.Public + Reflection.BindingFlags.NonPublic + Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod, Nothing, Inherited, Nothing)
                End If

                ' Clearing Inherited and Parent drops this button's references to its action and
                ' to its parent control.
                Inherited = Nothing
                Parent = Nothing
            End If
        End If
        ' Remember that the object has been disposed.
        Me.disposed = True
    End Sub
End Class
