' Stand-in for the Office command bars (Microsoft.Office.Core), which cannot be had here (a COM library of Windows Office): bars and controls kept in memory, written from the add-in's calls; a popup bar shows itself as a Windows Forms context menu.
Option Strict Off

Namespace Microsoft.Office.Core
    ''' <summary>
    ''' Office's MsoControlType has many more members, such as edit, dropdown and combo box
    ''' controls; this stub knows only the button and the popup, with Office's values.
    ''' </summary>
    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum
    Public Enum MsoBarPosition
        msoBarLeft = 0
        msoBarTop = 1
        msoBarRight = 2
        msoBarBottom = 3
        msoBarFloating = 4
        msoBarPopup = 5
        msoBarMenuBar = 6
    End Enum
    ''' <summary>
    ''' Office's MsoButtonStyle also has wrap-caption and caption-below styles, and Office draws a
    ''' button by its Style; the popup menu drawn here never reads Style.
    ''' </summary>
    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum
    ''' <summary>
    ''' Office's MsoTriState also has msoCTrue, msoTriStateMixed and msoTriStateToggle; only the two
    ''' plain values exist here.
    ''' </summary>
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Friend Module Args
        ' Optional Object arguments may be left out, Nothing, or Type.Missing.
        Function Given(arg As Object) As Boolean
            Return arg IsNot Nothing AndAlso Not TypeOf arg Is System.Reflection.Missing
        End Function

        Function NoAmpersand(caption As String) As String
            Return If(caption, "").Replace("&", "")
        End Function
    End Module

    Public Class CommandBars
        Inherits Global.VBIDE.ItemList(Of CommandBar)

        ''' <summary>A bar by 1-based number or by name; throws when there is none.</summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                If TypeOf Index Is String Then
                    Dim bar = Items.FirstOrDefault(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If bar Is Nothing Then Throw New ArgumentException("No command bar named '" & CStr(Index) & "'.")
                    Return bar
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > Items.Count Then Throw New IndexOutOfRangeException("No command bar number " & i & ".")
                Return Items(i - 1)
            End Get
        End Property

        ''' <summary>A new, hidden bar; the name must not be taken (CustomN when left out).</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional Position As Object = Nothing, Optional MenuBar As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBar
            ' MenuBar and Temporary are ignored here; in Office, MenuBar True makes the bar the
            ' application's menu bar and Temporary True deletes the bar when the host closes.
            Dim barName As String
            If Given(Name) Then
                barName = CStr(Name)
            Else
                Dim n = 1
                While Items.Any(Function(b) String.Equals(b.Name, "Custom" & n, StringComparison.OrdinalIgnoreCase))
                    n += 1
                End While
                barName = "Custom" & n
            End If
            If Items.Any(Function(b) String.Equals(b.Name, barName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("A command bar named '" & barName & "' already exists.")
            End If
            Dim bar As New CommandBar(Me, barName, If(Given(Position), CType(Position, MsoBarPosition), MsoBarPosition.msoBarFloating))
            Items.Add(bar)
            Return bar
        End Function

        Friend Function AddBuiltIn(name As String, position As MsoBarPosition) As CommandBar
            Dim bar = Add(name, position)
            bar.BuiltIn = True
            Return bar
        End Function

        Friend Sub Remove(bar As CommandBar)
            Items.Remove(bar)
        End Sub

        ''' <summary>The first control on any bar (popups included) matching every criterion given.</summary>
        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As CommandBarControl
            For Each bar In Items.ToList()
                Dim found = Find(bar.Controls, Type, Id, Tag, Visible)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Private Shared Function Find(controls As CommandBarControls, type As Object, id As Object, tag As Object, visible As Object) As CommandBarControl
            For Each c As CommandBarControl In controls
                If (Not Given(type) OrElse c.Type = CType(type, MsoControlType)) AndAlso
                   (Not Given(id) OrElse c.Id = CInt(id)) AndAlso
                   (Not Given(tag) OrElse c.Tag = CStr(tag)) AndAlso
                   (Not Given(visible) OrElse Not CBool(visible) OrElse c.Visible) Then Return c
                If TypeOf c Is CommandBarPopup Then
                    Dim inner = Find(CType(c, CommandBarPopup).Controls, type, id, tag, visible)
                    If inner IsNot Nothing Then Return inner
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class CommandBar
        Friend BuiltIn As Boolean
        Friend ReadOnly Bars As CommandBars
        Public Property Name As String
        Public Property Position As MsoBarPosition
        Public Property Visible As Boolean
        Public Property Enabled As Boolean = True
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public ReadOnly Property Controls As CommandBarControls

        Friend Sub New(bars As CommandBars, name As String, position As MsoBarPosition)
            Me.Bars = bars
            _Name = name
            _Position = position
            _Controls = New CommandBarControls(Me)
        End Sub

        Public Sub Delete()
            If BuiltIn Then Throw New InvalidOperationException("The built-in bar '" & Name & "' cannot be deleted.")
            Bars.Remove(Me)
        End Sub

        ''' <summary>Shows a popup bar as a context menu at (x, y), by default at the mouse; picking an
        ''' item executes its control.</summary>
        Public Sub ShowPopup(Optional x As Object = Nothing, Optional y As Object = Nothing)
            If Position <> MsoBarPosition.msoBarPopup Then Throw New InvalidOperationException("'" & Name & "' is not a popup bar.")
            Dim menu As New System.Windows.Forms.ContextMenuStrip()
            Fill(menu.Items, Controls)
            Dim p = System.Windows.Forms.Cursor.Position
            If Given(x) Then p.X = CInt(x)
            If Given(y) Then p.Y = CInt(y)
            menu.Show(p)
        End Sub

        Private Shared Sub Fill(items As System.Windows.Forms.ToolStripItemCollection, controls As CommandBarControls)
            For Each c As CommandBarControl In controls
                If Not c.Visible Then Continue For
                If c.BeginGroup AndAlso items.Count > 0 Then items.Add(New System.Windows.Forms.ToolStripSeparator())
                Dim item As New System.Windows.Forms.ToolStripMenuItem(c.Caption) With {.Enabled = c.Enabled, .ToolTipText = c.TooltipText}
                If TypeOf c Is CommandBarPopup Then
                    Fill(item.DropDownItems, CType(c, CommandBarPopup).Controls)
                Else
                    If TypeOf c Is CommandBarButton Then item.Image = CType(c, CommandBarButton).Picture
                    AddHandler item.Click, Sub() c.Execute()
                End If
                items.Add(item)
            Next
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits Global.VBIDE.ItemList(Of CommandBarControl)
        Public ReadOnly Property Parent As CommandBar

        Friend Sub New(parent As CommandBar)
            _Parent = parent
        End Sub

        ''' <summary>A control by 1-based number or by caption (accelerator "&amp;" ignored); throws when there is none.</summary>
        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is String Then
                    Dim c = Items.FirstOrDefault(Function(x) String.Equals(NoAmpersand(x.Caption), NoAmpersand(CStr(Index)), StringComparison.OrdinalIgnoreCase))
                    If c Is Nothing Then Throw New ArgumentException("No control captioned '" & CStr(Index) & "' on '" & Parent.Name & "'.")
                    Return c
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > Items.Count Then Throw New IndexOutOfRangeException("No control number " & i & " on '" & Parent.Name & "'.")
                Return Items(i - 1)
            End Get
        End Property

        ''' <summary>Adds a button (or a popup for msoControlPopup) before control number Before (at the end
        ''' by default). With the Id of a built-in control the new one copies its caption, face and action.</summary>
        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            Dim kind = If(Given(Type), CType(Type, MsoControlType), MsoControlType.msoControlButton)
            Dim c As CommandBarControl
            If kind = MsoControlType.msoControlPopup Then c = New CommandBarPopup(Parent.Bars) Else c = New CommandBarButton(kind)
            If Given(Id) AndAlso CInt(Id) <> 1 Then
                Dim model = Parent.Bars.FindControl(Id:=CInt(Id))
                If model Is Nothing Then Throw New ArgumentException("No built-in control with Id " & CInt(Id) & ".")
                c.CopyBuiltIn(model)
            End If
            If Given(Parameter) Then c.Parameter = CStr(Parameter)
            c.Attach(Parent)
            Dim at = If(Given(Before), Math.Min(Math.Max(CInt(Before), 1), Items.Count + 1), Items.Count + 1)
            Items.Insert(at - 1, c)
            Return c
        End Function
    End Class

    Public Class CommandBarControl
        Private _caption As String = ""
        Private _action As Action
        Friend CaptionSource As Func(Of String)
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property BeginGroup As Boolean
        Public Property TooltipText As String = ""
        Public Property Tag As String = ""
        Public Property Parameter As String = ""
        ''' <summary>Place on screen; a host window that draws the bar sets these.</summary>
        Public Property Left As Integer
        ''' <summary>
        ''' Left and Top can be set here, so that a host window can record where it drew the
        ''' control; in Office they are read-only and report the control's place on the screen.
        ''' </summary>
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public ReadOnly Property Id As Integer = 1
        Public ReadOnly Property Type As MsoControlType
        Public ReadOnly Property Parent As CommandBar
        ''' <summary>Raised by Execute (and by a click on a shown popup); CancelDefault stops a built-in action.</summary>
        Public Event Click(Ctrl As CommandBarControl, ByRef CancelDefault As Boolean)

        Friend Sub New(type As MsoControlType)
            _Type = type
        End Sub

        Friend Sub Attach(parent As CommandBar)
            _Parent = parent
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

        Public ReadOnly Property Index As Integer
            Get
                Return If(Parent Is Nothing, 0, Parent.Controls.Items.IndexOf(Me) + 1)
            End Get
        End Property

        Public Sub Delete()
            If Parent IsNot Nothing Then Parent.Controls.Items.Remove(Me)
            _Parent = Nothing
        End Sub

        ''' <summary>Raises Click, then runs the built-in action unless a handler cancelled it.</summary>
        Public Sub Execute()
            Dim cancel As Boolean = False
            RaiseEvent Click(Me, cancel)
            If Not cancel AndAlso _action IsNot Nothing Then _action()
        End Sub

        Friend Sub MakeBuiltIn(id As Integer, caption As String, action As Action)
            _Id = id
            Me.Caption = caption
            _action = action
        End Sub

        Friend Overridable Sub CopyBuiltIn(model As CommandBarControl)
            _Id = model.Id
            _caption = model.Caption
            CaptionSource = model.CaptionSource
            _action = model._action
            TooltipText = model.TooltipText
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Property Style As MsoButtonStyle = MsoButtonStyle.msoButtonAutomatic
        ''' <summary>The button's face.</summary>
        Public Property Picture As System.Drawing.Image

        Friend Sub New(type As MsoControlType)
            MyBase.New(type)
        End Sub

        ''' <summary>Takes a copy of the clipboard's image, if any, as the face, as the host keeps its
        ''' own; does nothing otherwise.</summary>
        Public Sub PasteFace()
            Try
                If System.Windows.Forms.Clipboard.ContainsImage() Then Picture = New System.Drawing.Bitmap(System.Windows.Forms.Clipboard.GetImage())
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Puts the face on the clipboard (a button without one leaves the clipboard alone).</summary>
        Public Sub CopyFace()
            If Picture Is Nothing Then Exit Sub
            Try
                System.Windows.Forms.Clipboard.SetImage(Picture)
            Catch ex As Exception
            End Try
        End Sub

        Friend Overrides Sub CopyBuiltIn(model As CommandBarControl)
            MyBase.CopyBuiltIn(model)
            If TypeOf model Is CommandBarButton Then Picture = CType(model, CommandBarButton).Picture
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        ''' <summary>The bar dropped down by the popup; it is not listed in CommandBars.</summary>
        Public ReadOnly Property CommandBar As CommandBar

        Friend Sub New(bars As CommandBars)
            MyBase.New(MsoControlType.msoControlPopup)
            _CommandBar = New CommandBar(bars, "", MsoBarPosition.msoBarPopup)
        End Sub

        Public ReadOnly Property Controls As CommandBarControls
            Get
                Return CommandBar.Controls
            End Get
        End Property
    End Class
End Namespace
