''' <summary>
''' Menu button that uses CallByName to run the Commands method named in the element's Command
''' attribute.
''' </summary>
Friend Class CommandBarButtonExecuteCommand

    Inherits CommandBarButton

    Friend Property Command As String

    Friend Overrides Sub Parse(element As XElement)
        Me.Command = element.Attribute("Command").Value
    End Sub

    Friend Sub Execute()
        Dim cmds As New Commands
        CallByName(cmds, Me.Command, CallType.Method)
        cmds = Nothing
    End Sub

End Class
