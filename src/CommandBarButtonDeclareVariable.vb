''' <summary>
''' Menu button that replaces the current line with a variable declaration from VariableDeclarer,
''' using the type read from the element, which must carry a Type attribute. A Nothing result leaves
''' the line unchanged, and GetCode turns it into an empty preview.
''' </summary>
Friend Class CommandBarButtonDeclareVariable

    Inherits CommandBarButton

    Friend Property VBAType As String

    Friend Overrides Sub Parse(element As XElement)
        Me.VBAType = element.Attribute("Type").Value.Replace("&", "")
    End Sub

    Friend Sub Execute()
        If Not CodeContext.HasCurrentModule _
            OrElse Not CurrentModule.HasCurrentLine _
            Then
            Exit Sub
        End If
        Dim returnedCode As String = VariableDeclarer.DeclareVariable(Me.VBAType, Me)
        If returnedCode Is Nothing Then
            Exit Sub
        Else
            CodeContext.CurrentLine.ReplaceLine(returnedCode)
        End If
    End Sub

    Friend Overloads Function GetCode() As String
        Return If(VariableDeclarer.DeclareVariable(Me.VBAType, Me), "").Replace("<cursor>", "")
    End Function

End Class
