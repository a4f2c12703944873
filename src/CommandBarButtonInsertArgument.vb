''' <summary>
''' Menu button whose Execute opens the arguments form for the procedure the last menu click called.
''' Once AddHandlers has run, clicking the item inserts its caption, without ampersands, as an
''' argument on the current line.
''' </summary>
Public Class CommandBarButtonInsertArgument

    Inherits CommandBarButton

    Friend Overrides Sub Parse(element As XElement)
    End Sub

    Friend Sub Execute()
        Dim argsForm As New ArgumentsMenu
        argsForm.Procedure = AppToolbar.LastMenuClickCalledProcedure
        argsForm.Show()
    End Sub

    Friend Sub InsertArgument()
        If CodeContext.HasCurrentModule AndAlso CurrentModule.HasCurrentLine Then
            ArgumentInserter.Execute(Me.Caption.Replace("&", ""))
        End If
    End Sub

    Friend Sub AddHandlers()
        AddHandler Me.MenuItem.Click, AddressOf MenuItem_Click
    End Sub

    Friend Sub RemoveHandlers()
        RemoveHandler Me.MenuItem.Click, AddressOf MenuItem_Click
    End Sub

    Private Sub MenuItem_Click(sender As Object, e As EventArgs)
        Me.InsertArgument()
    End Sub

End Class
