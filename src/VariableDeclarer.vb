' Builds the new text of the current code line after a variable declaration for the given type
' name is inserted, with a "<cursor>" marker where the caret should land. It returns Nothing when
' there is no current module or line, or when nothing is to be inserted. It reads the shared
' CodeContext state for the current line, the cursor or selection, and where the cursor sits in
' the module. From that it picks one of three shapes: a new declaration statement, a parameter in
' a procedure's declaration, or one more variable in an existing declaration statement. Finally it
' joins the text before the cursor, the insertion and the text after, and normalises the spacing.
Imports fenrodex.CodeContext

Module VariableDeclarer
    ''' <summary>
    ''' The short overload passes Nothing as the array flag, so the declaration gets no array
    ''' bounds.
    ''' </summary>
    Friend Function DeclareVariable(TypeName As String, Optional button As CommandBarButton = Nothing) As String
        Return DeclareVariable(TypeName, Nothing, button)
    End Function
    Friend Function DeclareVariable(TypeName As String, DynamicArray As Object, Optional button As CommandBarButton = Nothing) As String
        Dim Result As String = Nothing

        Dim Keyword As String
        Dim ArrayBounds As String
        Dim TypeNameFormatted As String

        ' Keyword starts as "Dim " followed by the prefix from GetPrefix; the new-line branch
        ' drops "Dim " again when a scope word is put in front.
        Dim Prefix As String = GetPrefix(TypeName)
        Keyword = "Dim " & Prefix
        ArrayBounds = ""
        TypeNameFormatted = " As " & TypeName
        ' The array flag goes through CStr and Boolean.Parse, so it may be a Boolean or text such
        ' as "True"; True gives unsized "()", False gives fixed "(0 To 10)", and Nothing leaves
        ' ArrayBounds empty.
        If DynamicArray IsNot Nothing Then
            If Boolean.Parse(CStr(DynamicArray)) = True Then
                ArrayBounds = "()"
            ElseIf Boolean.Parse(CStr(DynamicArray)) = False Then
                ArrayBounds = "(0 To 10)"
            End If
        End If

        ' Without a current module and line there is no text to edit, so Nothing is returned and
        ' callers must handle it.
        If Not CodeContext.HasCurrentModule Then
            Return Result
        End If
        If Not CurrentModule.HasCurrentLine Then
            Return Result
        End If

        Dim KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement As New List(Of String)
            KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Add("Dim")
            KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Add("Private")
            KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Add("Public")
            KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Add("Global")
            KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Add("Static")
        Dim codeToInsert As String = String.Empty
        Dim codeBeforeCursor As String = String.Empty
        Dim codeBeforeCursorTrimmed As String = String.Empty
        Dim textAfterCursor As String = String.Empty
        ' Cursor columns are 1-based: on "Dim a" with Position 5, the text before is "Dim " from
        ' Substring(0, 4) and the text after is "a"; a position past the line end leaves the after
        ' text empty. With a selection, the text from StartColumn up to EndColumn is in neither
        ' part, so the insertion replaces it.
        If CodeContext.CurrentLine.HasCursorPosition Then
            If CodeContext.CursorPosition.Position > 1 Then
                codeBeforeCursor = CodeContext.CurrentLine.Text.Substring(0, CodeContext.CursorPosition.Position - 1)
            End If
            If CodeContext.CursorPosition.Position <= CodeContext.CurrentLine.Text.Length Then
                textAfterCursor = CodeContext.CurrentLine.Text.Substring(CodeContext.CursorPosition.Position - 1)
            End If
        ElseIf CodeContext.CurrentLine.HasSelectedString Then
            If CodeContext.SelectedString.StartColumn > 1 Then
                codeBeforeCursor = CodeContext.CurrentLine.Text.Substring(0, CodeContext.SelectedString.StartColumn - 1)
            End If
            If CodeContext.SelectedString.EndColumn <= CodeContext.CurrentLine.Text.Length Then
                textAfterCursor = CodeContext.CurrentLine.Text.Substring(CodeContext.SelectedString.EndColumn - 1)
            End If
        End If
        codeBeforeCursorTrimmed = codeBeforeCursor.TrimEnd

        ' Example: with no button and prefix p, this branch yields "Dim p<cursor> As Long"; when
        ' GetScope returns a scope word, "Dim " is removed so the scope word starts the statement
        ' instead.
        If CodeContext.CurrentLine.IsNewLine Then
            ' The cursor is on a new line (not necessarily an empty new line) within the procedure's declarations section
            If button IsNot Nothing Then
                codeToInsert += GetScope(button)
            End If

            If Not String.IsNullOrEmpty(codeToInsert) Then
                Keyword = Keyword.Replace("Dim ", "")
            End If
            codeToInsert += Keyword & "<cursor>" & ArrayBounds & TypeNameFormatted
        ElseIf CodeContext.CursorPosition.CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimInsideProcedure _
            AndAlso CodeContext.CursorPosition.CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipInsideDeclaration Then

            ' The cursor is inside the procedure's declarations section
            If button IsNot Nothing Then
                codeToInsert += GetScope(button)
            End If
            ' The cursor follows a closing parenthesis at the end of the line, so only the As
            ' clause is appended, without the scope word.
            If textAfterCursor.Trim.Length = 0 AndAlso codeBeforeCursorTrimmed.EndsWith(")") Then
                ' The cursor is at the end of the line
                If DynamicArray IsNot Nothing Then
                    TypeNameFormatted += "()"
                End If
                codeToInsert = " " & TypeNameFormatted & "<cursor>"
            Else
                ' A parameter is built only when the text before the cursor is blank, ends with
                ' "(" or ",", or contains "("; otherwise codeToInsert keeps only what GetScope
                ' added, if anything.
                If codeBeforeCursorTrimmed.Trim.Length = 0 OrElse codeBeforeCursorTrimmed.EndsWith("(") OrElse codeBeforeCursorTrimmed.EndsWith(",") OrElse codeBeforeCursorTrimmed.Contains("(") Then
                    If codeBeforeCursorTrimmed.Trim.Length <> 0 Then
                        If codeBeforeCursorTrimmed.EndsWith("(") Then
                            ' No additional delimiter is needed.
                        ElseIf codeBeforeCursorTrimmed.EndsWith(",") Then
                            codeToInsert += " "
                        ElseIf codeBeforeCursorTrimmed.Contains("(") AndAlso Not (codeBeforeCursorTrimmed.EndsWith("Optional", StringComparison.OrdinalIgnoreCase) OrElse codeBeforeCursorTrimmed.EndsWith("ByRef", StringComparison.OrdinalIgnoreCase) OrElse codeBeforeCursorTrimmed.EndsWith("ByVal", StringComparison.OrdinalIgnoreCase) OrElse codeBeforeCursorTrimmed.EndsWith("ParamArray", StringComparison.OrdinalIgnoreCase)) Then
                            codeToInsert = ", " & codeToInsert
                        End If
                    End If
                    codeToInsert += Prefix & "<cursor>" & ArrayBounds & TypeNameFormatted
                    ' When text follows that does not start with ")" or ",", a comma separates the
                    ' new parameter from it, and a space is added unless that text already starts
                    ' with ")" or a space.
                    If textAfterCursor.Trim.Length > 0 AndAlso Not (textAfterCursor.Trim.StartsWith(")") OrElse textAfterCursor.Trim.StartsWith(",")) Then
                        codeToInsert += ","
                    End If
                    If textAfterCursor.Trim.Length > 0 AndAlso Not (textAfterCursor.StartsWith(")") OrElse textAfterCursor.StartsWith(" ")) Then
                        codeToInsert += " "
                    End If
                End If
            End If
        ElseIf CodeContext.CurrentLine.IsVariableDeclarationLine AndAlso codeBeforeCursorTrimmed.Length > 0 Then
            ' Example: "Dim a As Long" before the cursor gets a "," appended, while a bare keyword
            ' such as "Dim", or text already ending in ",", needs none.
            If Not codeBeforeCursorTrimmed.EndsWith(",") AndAlso Not KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Contains(codeBeforeCursorTrimmed.Trim, StringComparer.OrdinalIgnoreCase) Then
                codeToInsert += ","
            End If
            ' The first word runs up to the first space, so indented text yields an empty word and
            ' no recasing; a keyword typed in other casing, such as "dim", is title-cased to
            ' "Dim".
            Dim firstWord As String = String.Join("", codeBeforeCursorTrimmed.TakeWhile(Function(x As Char) x <> " "c))
            If KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Contains(firstWord, StringComparer.OrdinalIgnoreCase) AndAlso Not KeywordsWhichCanBeFollowedByAnotherVariableInTheSameDeclarationStatement.Contains(firstWord) Then
                codeBeforeCursor = Threading.Thread.CurrentThread.CurrentUICulture.TextInfo.ToTitleCase(firstWord) & codeBeforeCursor.Substring(firstWord.Length)
            End If

            codeToInsert += " " & Prefix & "<cursor>" & ArrayBounds & TypeNameFormatted
            ' A comma goes before any following text unless that text starts with a comma or with
            ' a "'" comment mark.
            If textAfterCursor.Trim.Length > 0 AndAlso Not textAfterCursor.Trim.StartsWith(",") AndAlso Not textAfterCursor.Trim.StartsWith("'") Then
                codeToInsert += ","
            End If
            If textAfterCursor.Trim.Length > 0 AndAlso Not textAfterCursor.StartsWith(" ") Then
                codeToInsert += " "
            End If
        End If

        If codeToInsert.Trim.Length > 0 Then
            ' Example: on the declaration line "    Dim a As Long" with the cursor at the end, the
            ' insertion is ", p<cursor> As Integer"; since it starts with a comma, trailing spaces
            ' are trimmed, giving "    Dim a As Long, p<cursor> As Integer".
            If codeToInsert.StartsWith(",") Then
                codeBeforeCursor = codeBeforeCursor.TrimEnd
            ElseIf codeBeforeCursor.Trim.Length > 0 AndAlso Not (codeBeforeCursor.EndsWith("(") OrElse codeBeforeCursor.EndsWith(" ") OrElse codeToInsert.StartsWith(" ")) Then
                codeBeforeCursor += " "
            End If
            Result = codeBeforeCursor + codeToInsert + textAfterCursor
            ' The leading whitespace is kept as the same number of spaces, so tabs become spaces;
            ' in the rest, every run of two or more spaces becomes one, which removes the doubles
            ' left by the joins above.
            Dim indentation As String = Space(Result.Length - Result.TrimStart.Length)
            Result = indentation + System.Text.RegularExpressions.Regex.Replace(Result.Substring(indentation.Length), "[ ]{2,}", " ")
        End If

        Return Result
    End Function
End Module
