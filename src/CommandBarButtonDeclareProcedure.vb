''' <summary>
''' Menu button that writes a procedure declaration over the current code line. Parse reads the
''' return type from the element's Type attribute with ampersands removed, so "&amp;Long" becomes
''' "Long". Execute passes that type, plus any scope word typed on the line, to ProcedureDeclarer
''' and replaces the line with the result. A Nothing result leaves the code untouched. GetCode
''' builds the same text with no scope and strips the &lt;cursor&gt; marker for previewing.
''' </summary>
Friend Class CommandBarButtonDeclareProcedure

    Inherits CommandBarButton

    Friend Property VBAType As String = Nothing

    Friend Overrides Sub Parse(element As XElement)
        Dim oAttr = element.Attribute("Type")
        If oAttr IsNot Nothing Then
            Me.VBAType = oAttr.Value.Replace("&", "")
        End If
    End Sub

    Friend Sub Execute()
        If Not CodeContext.HasCurrentModule _
            OrElse Not CurrentModule.HasCurrentLine _
                Then
            Exit Sub
        End If
        Dim returnedCode As String = ""
        Dim scope As String = ""
        ' Only when the line holds nothing but scope words is its trimmed text passed on as the
        ' scope.
        If CodeContext.CurrentLine.HasSingleWord_ScopeProcedure Then
            scope = CodeContext.CurrentLine.Text.Trim
        End If
        returnedCode = ProcedureDeclarer.DeclareProcedure(Me.VBAType, scope, Me)
        If returnedCode Is Nothing Then
            Exit Sub
        Else
            CodeContext.CurrentLine.ReplaceLine(returnedCode)
        End If
    End Sub

    Friend Overloads Function GetCode() As String
        Return ProcedureDeclarer.DeclareProcedure(Me.VBAType, "", Me).Replace("<cursor>", "")
    End Function

End Class
