''' <summary>
''' The Office button's clicks reach the menu and the plain button through the IDE's
''' CommandBarEvents for that button.
''' </summary>
Partial Public Class CommandBarButtonMenu
    Friend Sub AddHandlerButtonClick()
        _buttonEvents = Connect.CurrentVBE.Events.CommandBarEvents(Button)
        AddHandler _buttonEvents.Click, AddressOf Button_Click
    End Sub

    Friend Sub RemoveHandlerButtonClick()
        If _buttonEvents Is Nothing Then Exit Sub
        RemoveHandler _buttonEvents.Click, AddressOf Button_Click
        _buttonEvents = Nothing
    End Sub
End Class

Partial Public Class CommandBarButtonMSO
    Friend Sub AddButtonHandlers()
        If Button Is Nothing Then Exit Sub
        _buttonEvents = Connect.CurrentVBE.Events.CommandBarEvents(Button)
        AddHandler _buttonEvents.Click, AddressOf Button_Click
    End Sub

    Friend Sub RemoveButtonHandlers()
        If _buttonEvents Is Nothing Then Exit Sub
        RemoveHandler _buttonEvents.Click, AddressOf Button_Click
        _buttonEvents = Nothing
    End Sub
End Class
