' Builds a button on an Office command bar that opens a Windows Forms drop-down menu. Parse stores
' the element and adds the button. The first click turns the element's children into
' CommandBarControl items of a ContextMenuStrip. Every click refreshes the code context, shows the
' strip under the clicked button and re-evaluates each child's rules. AppToolbar.Menu and
' AppToolbar.ActionButton hold the menu shown last and the button clicked last, and closing the
' menu from the keyboard starts a short timer that shows and closes it once more.
Imports fenrodex.IconHandling
Imports System.Windows.Forms
Imports System.Drawing
Partial Public Class CommandBarButtonMenu
    Inherits CommandBarControlMSO
    Private _buttonEvents As VBIDE.CommandBarEvents = Nothing
    Private _xElement As XElement = Nothing
    Friend MenuStrip As ContextMenuStrip = Nothing
    Friend Property Button As Office.CommandBarButton = Nothing
    Friend Property ExToolTip As ToolTipContent = Nothing
    ''' <summary>
    ''' _timer is only non-Nothing between a keyboard close of the menu and the next tick.
    ''' </summary>
    Friend _timer As Timer = Nothing

    ''' <summary>
    ''' Adds the Office button to the parent bar's controls and records this menu in AppToolbar.Menu.
    ''' Failures while adding or styling the button are ignored. The drop-down itself is only built
    ''' on the first click.
    ''' </summary>
    Friend Overloads Sub Parse(element As XElement)
        ' CreateContextMenuStrip reads this element later, so clearing it in Dispose makes any
        ' later build do nothing.
        _xElement = element
        Dim bar As Office.CommandBar = CType(Me.Parent, CommandBar).OfficeBar
        If Not bar Is Nothing Then
            Dim button As Office.CommandBarButton
            Try
                Dim ctrls As Office.CommandBarControls = CType(bar.GetType.InvokeMember("Controls", Reflection.BindingFlags.GetProperty, Nothing, bar, Nothing), Office.CommandBarControls)
                Dim i = Me.Index
                ' Any Index below 1 appends after the existing controls.
                If i < 1 Then i = ctrls.Count + 1
                button = DirectCast(ctrls.Add(Office.MsoControlType.msoControlButton,
                        System.Type.Missing, System.Type.Missing,
                        i, True), Office.CommandBarButton)
                With button
                    .Caption = Me.Caption
                    .BeginGroup = Me.BeginGroup
                    .Style = Me.Style
                    .TooltipText = Me.ToolTipText
                End With
                If Not Me.Image Is Nothing Then
                    CommandBarControlMSO.SetImage(button, Me.Image)
                End If
                Me.Button = button
                Me.AddHandlerButtonClick()
            Catch ex As Exception
            End Try
            ' Menu is set even when adding the button failed, but not when the parent has no
            ' Office bar.
            AppToolbar.Menu = Me
        End If
    End Sub

    Private Sub Button_Click(Ctrl As Object, ByRef Handled As Boolean, ByRef CancelDefault As Boolean)
        AppToolbar.ActionButton = DirectCast(Ctrl, Office.CommandBarButton)
        If MenuStrip Is Nothing Then
            CreateContextMenuStrip()
        End If
        ShowContextMenuStrip()
    End Sub
    Friend Sub ShowContextMenuStrip()
        ' Hovering an item shows the tooltip of the menu that is open.
        AppToolbar.Menu = Me
        ' AppToolbar.ActionButton must already be set. The strip opens at the button's lower-left
        ' corner, so a button at Left 120, Top 40, Height 22 opens it at (120, 62).
        Dim x As Integer = AppToolbar.ActionButton.Left
        Dim y As Integer = AppToolbar.ActionButton.Top + AppToolbar.ActionButton.Height
        Try
            ' A failed refresh is reported, and the menu still opens.
            CodeContext.CodeContext.Refresh()
        Catch ex As Exception
            ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
        ' A separator in first place is hidden so the menu does not open with a leading divider;
        ' separators further down stay as built.
        If MenuStrip.Items.Count > 0 AndAlso TypeOf MenuStrip.Items(0) Is ToolStripSeparator Then
            DirectCast(MenuStrip.Items(0), ToolStripSeparator).Visible = False
        End If
        MenuStrip.Show(x, y)
        ' The rules of each child are re-evaluated on every opening, after the strip is already on
        ' screen.
        For Each ctrl As CommandBarControl In Controls
            ctrl.EvaluateRules()
        Next
    End Sub

    Private Sub CreateContextMenuStrip()
        If _xElement Is Nothing Then Exit Sub
        MenuStrip = New ContextMenuStrip
        AddHandler MenuStrip.Closed, New System.Windows.Forms.ToolStripDropDownClosedEventHandler(AddressOf MenuStrip_Closed)
        AddHandler MenuStrip.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf MenuStrip_KeyDown)
        AddHandler MenuStrip.PreviewKeyDown, New System.Windows.Forms.PreviewKeyDownEventHandler(AddressOf MenuStrip_PreviewKeyDown)
        For Each node In _xElement.Elements
            ' Building stops as soon as AppToolbar.Terminated is set, which leaves a partial menu.
            If AppToolbar.Terminated Then Exit For
            ' Only these two rule nodes are skipped. Every other child becomes a CommandBarControl
            ' with this menu as parent and index -1.
            If node.Name = "EnabledIfs" OrElse node.Name = "VisibleIfs" Then Continue For
            Dim control As New CommandBarControl(node, Me, -1)
            Try
                ' The control enters Controls before its item enters the strip, so if Items.Add
                ' fails the control is still disposed with Controls.
                Controls.Add(control)
                MenuStrip.Items.Add(control.MenuItem)
            Catch ex As Exception
                ' The first failure stops the build: the remaining nodes are skipped, and ExToolTip
                ' is still created.
                Exit For
            End Try
        Next
        ExToolTip = New ToolTipContent
    End Sub
    Private Sub MenuStrip_Closed(sender As Object, e As System.Windows.Forms.ToolStripDropDownClosedEventArgs)
        ExToolTip.Hide(False)
        ' Only a keyboard close, such as Escape, starts the 200 ms timer; closing by mouse does
        ' not.
        If e.CloseReason = ToolStripDropDownCloseReason.Keyboard Then
            _timer = New Timer
            _timer.Interval = 200
            AddHandler _timer.Tick, New System.EventHandler(AddressOf Timer_Tick)
            _timer.Start()
        End If
    End Sub

    ''' <summary>
    ''' The timer fires once: it is stopped, unhooked and disposed before the menu is shown and
    ''' closed again.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As System.EventArgs)
        _timer.Stop()
        RemoveHandler _timer.Tick, New System.EventHandler(AddressOf Timer_Tick)
        _timer.Dispose()
        _timer = Nothing
        MenuStrip.Show()
        MenuStrip.Close()
    End Sub

    ''' <summary>
    ''' Left is flagged as an input key so it reaches the strip as an ordinary key event.
    ''' </summary>
    Private Sub MenuStrip_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Select Case e.KeyCode
            Case Keys.Left
                e.IsInputKey = True
        End Select
    End Sub

    Private Sub MenuStrip_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Every key that reaches KeyDown is suppressed, so no KeyPress follows it.
        e.SuppressKeyPress = True
    End Sub

    Private disposed As Boolean = False
    ''' <summary>
    ''' The click handler is removed before the Office button is deleted. Then the strip is
    ''' disposed, the tooltip closed, and each child control disposed before the list is cleared.
    ''' The disposed flag stops repeat work.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If Not Me.Button Is Nothing Then
                    RemoveHandlerButtonClick()
                    Try
                        Me.Button.Delete()
                    Catch ex As Exception
                    End Try
                    Me.Button = Nothing
                End If
                If Not MenuStrip Is Nothing Then MenuStrip.Dispose()
                If Not ExToolTip Is Nothing Then
                    ExToolTip.Close()
                    ExToolTip = Nothing
                End If
                _xElement = Nothing
                MenuStrip = Nothing
                If Not Me.Controls Is Nothing Then
                    For Each item In Me.Controls
                        item.Dispose()
                    Next
                    Me.Controls.Clear()
                    Me.Controls = Nothing
                End If
                Me.Inherited = Nothing
                Me.Parent = Nothing
                Me.Image = Nothing
            End If
        End If
        Me.disposed = True
    End Sub
End Class
