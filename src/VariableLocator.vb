''' <summary>
''' Finds which of a procedure's known variables appear in the code up to the current line, and
''' orders them by where each was last mentioned. PreprocessCode first flattens the code by joining
''' continued lines, dropping comment lines and labels, and splitting lines with SplitCodeLine.
''' VariablesAboveCurrentLine then searches that text for each variable name with a regular
''' expression and sorts by each variable's last match. The three LastVariable and
''' LastObjectVariable functions all call it and scan its ordered result from the end.
''' </summary>
Module VariableLocator
    ''' <summary>
    ''' Pairs a variable with the character offset of its latest match in the preprocessed code.
    ''' </summary>
    Private Class VariablePosition
        Friend Variable As Variable
        Friend Position As Integer
    End Class
    Public Function VariablesAboveCurrentLine(ByVal VariablesInProcedure As List(Of Variable), ByVal CodeUpToCurrentLine As String) As List(Of Variable)
        Dim Result As New List(Of Variable)
        If VariablesInProcedure.Count > 0 Then
            Dim sourceCode As String = PreprocessCode(CodeUpToCurrentLine)
            Dim lastVariablePositions As New List(Of VariablePosition)
            For Each Variable As Variable In VariablesInProcedure
                ' A name counts only when whitespace precedes it and whitespace or "(" follows it,
                ' so "x" inside "maxX" does not match, nor does a name at the very start or end of
                ' the text.
                Dim pattern As String = "\s" & Variable.Name & "(\s|[(])"
                Dim matches As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(sourceCode, pattern)
                ' Matches come in text order, so each new match replaces the variable's earlier
                ' entry and only its last occurrence remains; a variable never matched gets no
                ' entry and is left out of the result.
                For Each match As System.Text.RegularExpressions.Match In matches
                    Dim lastVariablePosition As New VariablePosition
                    lastVariablePosition.Variable = Variable
                    lastVariablePosition.Position = match.Index
                    ' Remove any previous value which was stored.
                    For Each item In lastVariablePositions
                        If item.Variable.Name = lastVariablePosition.Variable.Name Then
                            lastVariablePositions.Remove(item)
                            Exit For ' We can exit as the precondition is that there could be only one previous value.
                        End If
                    Next
                    lastVariablePositions.Add(lastVariablePosition)
                Next
            Next
            ' Example: with a declared on the first line, b on the second and a used again on the
            ' third, the last positions order the result as b then a, so LastVariable returns a.
            Dim sortedVariablePositions = From item In lastVariablePositions Order By item.Position Select item
            For Each item In sortedVariablePositions
                Result.Add(item.Variable)
            Next
        End If
        Return Result
    End Function
    Public Function LastVariable(ByVal VariablesInProcedure As List(Of Variable), ByVal CodeUpToCurrentLine As String) As Variable
        Dim Result As Variable = Nothing
        If VariablesInProcedure.Count > 0 Then
            Dim Variables As List(Of Variable) = VariablesAboveCurrentLine(VariablesInProcedure, CodeUpToCurrentLine)
            If Variables.Count > 0 Then
                ' We retrieve the last variable
                Result = Variables(Variables.Count - 1)
            End If
        End If
        Return Result
    End Function
    Public Function LastVariable(ByVal VariablesInProcedure As List(Of Variable), ByVal CodeUpToCurrentLine As String, ByVal Type As String) As Variable
        Dim Result As Variable = Nothing
        If VariablesInProcedure.Count > 0 Then
            Dim Variables As List(Of Variable) = VariablesAboveCurrentLine(VariablesInProcedure, CodeUpToCurrentLine)
            ' Scanning backward returns the most recently mentioned variable whose Type equals the
            ' given string, or Nothing when none does.
            For i As Integer = Variables.Count - 1 To 0 Step -1
                ' We look from the end for the last variable of the specified type
                If Variables(i).Type = Type Then
                    Result = Variables(i)
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function
    Public Function LastObjectVariable(ByVal VariablesInProcedure As List(Of Variable), ByVal CodeUpToCurrentLine As String) As Variable
        Dim Result As Variable = Nothing
        If VariablesInProcedure.Count > 0 Then
            Dim Variables As List(Of Variable) = VariablesAboveCurrentLine(VariablesInProcedure, CodeUpToCurrentLine)
            For i As Integer = Variables.Count - 1 To 0 Step -1
                ' We look from the end for the last variable of an object type
                If IsObjectType(Variables(i).Type) Then
                    Result = Variables(i)
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Preprocesses code so that it can be easier parsed.
    ''' </summary>
    ''' <param name="sourceCode">The code which to preprocess.</param>
    Private Function PreprocessCode(ByVal sourceCode As String) As String
        Dim Result As String = sourceCode
        ' We replace any line continuations with spaces.
        ' We subsitute any instruction separator with newlines = commands split to multiple lines.
        Dim CommentPrefixes As String() = {"'", "#", "REM "}
        If Not String.IsNullOrEmpty(sourceCode) Then
            ' Empty lines are dropped by the split and the kept lines are rejoined with vbCrLf, so
            ' match positions refer to this rebuilt text and are used only for ordering.
            Dim lines As String() = sourceCode.Split(New String() {vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim items As New List(Of String)
            For lineIndex As Integer = 0 To lines.Length - 1
                Dim codeLine As String = lines(lineIndex)
                ' A trailing "_" is replaced by a space and the next line is appended; repeated
                ' continuations keep joining, and on the last line the "_" stays.
                While codeLine.EndsWith("_") AndAlso lineIndex < lines.Length - 1
                    lineIndex += 1
                    codeLine = codeLine.Substring(0, codeLine.Length - 1) & " "
                    codeLine &= lines(lineIndex)
                End While
                If Not String.IsNullOrEmpty(codeLine) Then
                    ' Only lines whose very first characters are a comment or "#" mark are dropped
                    ' whole; an indented comment line still goes through RemoveComment.
                    If Not CommentPrefixes.Any(Function(x) codeLine.StartsWith(x)) Then
                        ' A leading identifier followed directly by ":" is taken as a label, and
                        ' everything up to the first colon is removed.
                        If System.Text.RegularExpressions.Regex.IsMatch(codeLine, "^([a-zA-Z0-9_]+)(:)") Then
                            ' Remove a label if it starts at the line beginning.
                            codeLine = codeLine.Substring(codeLine.IndexOf(":") + 1).Trim
                        End If
                        codeLine = RemoveComment(codeLine)
                        Dim tempItems As List(Of String) = SplitCodeLine(codeLine)
                        For Each item As String In tempItems
                            items.Add(item)
                        Next
                    End If
                End If
            Next
            lines = items.ToArray
            Result = String.Join(vbCrLf, lines)
        End If
        Return Result
    End Function
End Module
