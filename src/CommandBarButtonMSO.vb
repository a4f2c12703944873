' Creates an Office command bar button for a CommandBarButton element and sends its clicks to an
' action object chosen from the element's children. Parse adds the button to the parent's Office
' bar and copies caption, group, style, tooltip and image onto it. It then builds the subclass
' that matches an ExecuteCommand or OpenUrl child into Inherited and calls that object's Parse
' through reflection. Button_Click later calls Execute on Inherited by reflection, so each action
' class needs only a Parse and an Execute member.
Imports fenrodex.IconHandling
Partial Public Class CommandBarButtonMSO
    Inherits CommandBarControlMSO
    Private _buttonEvents As VBIDE.CommandBarEvents = Nothing
    Friend Button As Office.CommandBarButton
    Friend Property ActionName As String
    Friend Overridable Overloads Sub Parse(element As XElement)
        ' Parent must be a CommandBar. When its OfficeBar is Nothing, no button is created, but
        ' the children are still parsed and handlers are still added.
        Dim bar As Office.CommandBar = CType(Me.Parent, CommandBar).OfficeBar
        Dim name As String
        If Not bar Is Nothing Then
            Dim button As Office.CommandBarButton
            Try
                Dim ctrls As Office.CommandBarControls = CType(bar.GetType.InvokeMember("Controls", Reflection.BindingFlags.GetProperty, Nothing, bar, Nothing), Office.CommandBarControls)
                Dim i = Me.Index
                ' Index 0 (the default) or any negative value appends: with 4 controls on the bar,
                ' the button goes to position 5.
                If i < 1 Then i = ctrls.Count + 1
                ' The final True adds the control as temporary, so Office does not keep it with
                ' the host's saved command bars.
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
            Catch ex As Exception
                ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
                ' Exit Sub skips both the child parsing and AddButtonHandlers, so a button that
                ' failed to build gets no action and no click handling.
                Exit Sub
            End Try
        End If
        If element.HasElements Then
            For Each node In element.Elements
                name = node.Name.ToString
                Select Case name
                    ' ActionName takes the child's name only for the two action names; other
                    ' children leave it unchanged.
                    Case "ExecuteCommand", "OpenUrl"
                        Me.ActionName = name
                End Select
                Select Case name
                    Case "ExecuteCommand"
                        Me.Inherited = Construct(Of CommandBarButtonMSO, CommandBarButtonMSOExecuteCommand)(Me)
                    Case "OpenUrl"
                        Me.Inherited = Construct(Of CommandBarButtonMSO, CommandBarButtonMSOOpenUrl)(Me)
                End Select
                ' Once Inherited is set, the current child is handed to its Parse and the loop
                ' ends, so any later action children are ignored.
                If Not Me.Inherited Is Nothing Then
                    Dim params() As Object = {node}
                    ' Parse is looked up by name on the runtime type, so the subclass override
                    ' receives the single child node, not the button element.
                    Me.Inherited.GetType.InvokeMember(name:="Parse",
                                                      invokeAttr:=Reflection.BindingFlags.InvokeMethod Or
                                Reflection.BindingFlags.NonPublic Or
                                Reflection.BindingFlags.Public Or
                                Reflection.BindingFlags.Instance,
                                                      Binder:=Nothing,
                                                      Target:=Me.Inherited,
                                                      args:=params)
                    Exit For
                End If
            Next
        End If
        AddButtonHandlers()
    End Sub

    Private Sub Button_Click(Ctrl As Object, ByRef Handled As Boolean, ByRef CancelDefault As Boolean)
        AppToolbar.ActionButton = DirectCast(Ctrl, Office.CommandBarButton)
        If Not Me.Inherited Is Nothing Then
            Try
                ' Execute is resolved by name on whatever subclass sits in Inherited. Exceptions
                ' it throws arrive wrapped by reflection, are reported, and the click is otherwise
                ' dropped.
                Me.Inherited.GetType.InvokeMember(name:="Execute",
                                                  invokeAttr:=Reflection.BindingFlags.InvokeMethod Or
                    Reflection.BindingFlags.NonPublic Or
                    Reflection.BindingFlags.Public Or
                    Reflection.BindingFlags.Instance,
                                                  Binder:=Nothing,
                                                  Target:=Me.Inherited,
                                                  args:=Nothing)
            Catch ex As Exception
                ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
            End Try

        End If
    End Sub

    Private disposed As Boolean = False
    ''' <summary>
    ''' The handlers are removed before the Office button is deleted, and errors from deletion are
    ''' ignored. The action object is then disposed by its concrete type and every reference is
    ''' released. The disposed flag turns repeat calls into no-ops.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If Not Me.Button Is Nothing Then
                    RemoveButtonHandlers()
                    Try
                        Me.Button.Delete()
                    Catch ex As Exception
                    End Try
                    Me.Button = Nothing
                End If
                If Not Me.Inherited Is Nothing Then
                    If TypeOf Me.Inherited Is CommandBarButtonMSOExecuteCommand Then
                        CType(Me.Inherited, CommandBarButtonMSOExecuteCommand).Dispose()
                    ElseIf TypeOf Me.Inherited Is CommandBarButtonMSOOpenUrl Then
                        CType(Me.Inherited, CommandBarButtonMSOOpenUrl).Dispose()
                    End If
                End If
                Me.Image = Nothing
                Me.Inherited = Nothing
                Me.Parent = Nothing
                Me.Controls = Nothing
            End If
        End If
        Me.disposed = True
    End Sub

End Class
''' <summary>
''' Action that calls a method on a new Commands instance, using the method name given in the
''' Command attribute.
''' </summary>
Public Class CommandBarButtonMSOExecuteCommand
    Inherits CommandBarButtonMSO

    Friend Property Command As String

    Friend Overrides Sub Parse(element As XElement)
        ' The Command attribute is required: without it, Attribute returns Nothing and reading
        ' Value throws inside the reflected Parse call.
        Me.Command = element.Attribute("Command").Value
    End Sub

    Friend Sub Execute()
        Dim c As New Commands()
        ' CallByName binds late to a method of that name with no arguments, and a fresh Commands
        ' object is made on each click.
        CallByName(c, Me.Command, CallType.Method)
        c = Nothing
    End Sub
End Class
