' Works out where the editor cursor sits on the current code line and what kind of code surrounds
' it, so callers can decide what fits at that spot. Initialize copies the selection's start column
' into the shared Position, or 0 when the module has no cursor. Every other member reads Position
' together with CurrentLine, so Initialize must run first and again whenever the cursor or current
' line changes. Three properties pass on the line's own position data. The rest inspect the text
' left and right of Position to find comments, open string literals, preceding characters and a
' finer operator or keyword context.
Namespace CodeContext

    Friend Module CursorPosition
        ''' <summary>
        ''' 1-based column of the cursor in CurrentLine, where 0 means there is no cursor;
        ''' IsInComment may overwrite it with a clamped value.
        ''' </summary>
        Friend Property Position As Integer = 0

        Friend ReadOnly Property CursorPositionInModule As cpimCursorPositionInModule
            Get
                CursorPositionInModule = CurrentLine.PositionInModule
            End Get
        End Property

        Friend ReadOnly Property CursorPositionInModuleDeclarationSection As cpimdsCursorPositionInModuleDeclarationSection
            Get
                CursorPositionInModuleDeclarationSection = CurrentLine.PositionInModuleDeclarationSection
            End Get
        End Property

        Friend ReadOnly Property CursorPositionInProcedure As cpipCursorPositionInProcedure
            Get
                CursorPositionInProcedure = CurrentLine.PositionInProcedure
            End Get
        End Property

        Friend ReadOnly Property IsInComment As Boolean
            Get
                ' A comment line always counts; a blank line or missing cursor never does;
                ' otherwise only the text left of the cursor is examined.
                IsInComment = False
                If CurrentLine.IsComment Then
                    IsInComment = True
                ElseIf CurrentLine.HasOnlySpaces OrElse Position = 0 Then
                    IsInComment = False
                Else
                    ' The clamp keeps Substring in range: on a 10-character line with Position 15,
                    ' Position becomes 11 so the whole line is examined, and the clamped value
                    ' stays in the shared Position for later reads.
                    If Position - 1 > CurrentLine.Text.Length Then
                        Position = CurrentLine.Text.Length + 1
                    End If
                    Dim textUntilCursor As String = CurrentLine.Text.Substring(0, Position - 1).Trim
                    If textUntilCursor.Length > 0 Then
                        ' Quick and dirty trick: replace matches of regular expression by empty lines. If remaining maybe it's a comment.
                        Dim regexpr = "(\[.*?\])|("".*?"")|(\(.*?\))"
                        ' The lazy patterns drop bracketed names, complete string literals and
                        ' parenthesised groups before looking for an apostrophe, so the one in
                        ' "it's" is ignored. Example: x = "it's" ' note with the cursor at the end
                        ' leaves x =  ' note, which still holds an apostrophe, so the result is
                        ' True.
                        textUntilCursor = System.Text.RegularExpressions.Regex.Replace(textUntilCursor, regexpr, "")
                        IsInComment = textUntilCursor.Contains("'")
                    End If
                End If
            End Get
        End Property

        Friend ReadOnly Property BetweenQuotes As Boolean
            Get
                BetweenQuotes = False
                If CurrentLine.HasOnlySpaces Then
                    BetweenQuotes = False
                ElseIf Position > 0 AndAlso Position < CurrentLine.Text.Length + 2 Then
                    If CurrentLine.Text.Contains("""") Then
                        ' An odd number of quote characters left of the cursor means a literal was
                        ' opened and not yet closed. Example: in s = "ab" at Position 7 the text
                        ' before is s = "a with one quote, giving True; at Position 9 it holds
                        ' two, giving False.
                        Dim quotesBeforeCursor = CountCharacter(CurrentLine.Text.Substring(0, Position - 1), """")
                        BetweenQuotes = quotesBeforeCursor = 1 Or quotesBeforeCursor Mod 2 = 1
                    End If
                End If
            End Get
        End Property

        Friend ReadOnly Property PrecededBySpace As Boolean
            Get
                PrecededBySpace = PositionPrecededByChars(" ")
            End Get
        End Property

        Friend ReadOnly Property PrecededByDot As Boolean
            Get
                PrecededByDot = PositionPrecededByChars(".")
            End Get
        End Property

        Friend ReadOnly Property PrecededByExclamation As Boolean
            Get
                PrecededByExclamation = PositionPrecededByChars("!")
            End Get
        End Property

        Friend ReadOnly Property CursorPositionInProcedureLine() As CodeContext.cpiplCursorPositionInProcedureLine
            Get
                Dim cpiplResult As CodeContext.cpiplCursorPositionInProcedureLine
                ' Stays NA when Position is 0, and is also what the Catch block returns if a check
                ' throws.
                cpiplResult = CodeContext.cpiplCursorPositionInProcedureLine.cpiplNA
                Try
                    ' A blank or whitespace-only line is classed at once, whatever the cursor
                    ' column.
                    If CurrentLine.Text.Trim = String.Empty Then
                        CursorPositionInProcedureLine = cpiplCursorPositionInProcedureLine.cpiplHasOnlySpaces
                        Exit Property
                    End If
                    If Position > 0 Then
                        Dim textUntilCursor As String = String.Empty
                        Dim textTrimmedFromRight As String = String.Empty
                        Dim textAfterCursor As String = String.Empty
                        Dim textTrimmedFromLeft As String = String.Empty
                        Dim chLastCharUntilCursor As Char = String.Empty
                        Dim chFirstCharAfterCursor As Char = String.Empty

                        'textUntilCursor does not include the character on which the cursor is positioned
                        If Position > 1 Then
                            ' Math.Min caps the length so a cursor past the end of the line takes
                            ' the whole line.
                            textUntilCursor = CurrentLine.Text.Substring(0, Math.Min(Position - 1, CurrentLine.Text.Length))
                            textTrimmedFromRight = textUntilCursor.TrimEnd()
                            If textTrimmedFromRight.Length > 0 Then
                                chLastCharUntilCursor = textTrimmedFromRight.Substring(textTrimmedFromRight.Length - 1)
                            End If
                        End If

                        'textAfterCursor includes the character on which the cursor is positioned
                        If Position <= CurrentLine.Text.Length Then
                            ' When the cursor is past the end of the line, textAfterCursor and the
                            ' first character after it stay unset.
                            textAfterCursor = CurrentLine.Text.Substring(Position - 1)
                            textTrimmedFromLeft = textAfterCursor.TrimStart()
                            If textTrimmedFromLeft.Length > 0 Then
                                chFirstCharAfterCursor = textTrimmedFromLeft.Substring(0, 1)
                            End If
                        End If

                        ' Tested first, so a line ending in " Then" wins over any operator test
                        ' below.
                        If textTrimmedFromRight.EndsWith(" Then") Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplAfterThen
                            Return cpiplResult
                        End If

                        ' Pairs the nearest non-blank character on each side of the cursor.
                        ' Example: Foo(a=|) gives "=)" and is classed as an argument position
                        ' before the "=" test below can see it.
                        Select Case chLastCharUntilCursor & chFirstCharAfterCursor
                            Case "(,", "()", "=)", ",)"
                                cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLRinArgumentPosition
                                Return cpiplResult
                        End Select

                        If textTrimmedFromRight.EndsWith("=") Then
                            ' ":=" must be tested before plain "=", since both end with "=".
                            If textTrimmedFromRight.EndsWith(":=") Then
                                cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLOperatorAssign
                                Return cpiplResult
                            Else
                                cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLOperatorEqual
                                Return cpiplResult
                            End If
                        End If

                        Dim objOperators = New String() {"=", ">", "<"}

                        ' A trailing "=" has already returned above, so "=" can only match here
                        ' through the text right of the cursor, as in a |= b.
                        If objOperators.Any(Function(x) textTrimmedFromRight.EndsWith(x)) Or objOperators.Any(Function(x) textTrimmedFromLeft.StartsWith(x)) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLROperatorRelational
                            Return cpiplResult
                        End If

                        objOperators = New String() {"+", "-", "*", "/", "\", "Mod", "^"}
                        ' Compared without regard to case, so a trailing mod matches; the word is
                        ' not checked for boundaries, so any name ending in "mod" also matches.
                        If objOperators.Any(Function(x) textTrimmedFromRight.EndsWith(x, StringComparison.InvariantCultureIgnoreCase)) Or objOperators.Any(Function(x) textTrimmedFromLeft.StartsWith(x, StringComparison.InvariantCultureIgnoreCase)) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLROperatorArithmetic
                            Return cpiplResult
                        End If

                        If textTrimmedFromRight.EndsWith("&") Or textTrimmedFromLeft.StartsWith("&") Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLROperatorConcatenation
                            Return cpiplResult
                        End If

                        ' Uses the untrimmed text with spaces on both sides, so Like must be a
                        ' whole word and the cursor must sit right after its trailing space.
                        If textUntilCursor.EndsWith(" Like ", StringComparison.InvariantCultureIgnoreCase) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLOperatorLike
                            Return cpiplResult
                        End If

                        If textUntilCursor.EndsWith(" Is ", StringComparison.InvariantCultureIgnoreCase) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLOperatorIs
                            Return cpiplResult
                        End If

                        objOperators = New String() {" And ", " Or ", " Xor ", " Eqv ", " Imp ", " Not "}
                        ' The right-hand test uses the untrimmed textAfterCursor, so it matches
                        ' only when the cursor sits just before the leading space, as in a| And b.
                        If objOperators.Any(Function(x) textUntilCursor.EndsWith(x, StringComparison.InvariantCultureIgnoreCase)) Or objOperators.Any(Function(x) textAfterCursor.StartsWith(x, StringComparison.InvariantCultureIgnoreCase)) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplLROperatorLogical
                            Return cpiplResult
                        End If

                        Dim keywords = New String() {"If ", "While ", "Until ", "IIf("}
                        ' These keywords start a condition, so a cursor right after them, or right
                        ' before them, expects a Boolean expression.
                        If keywords.Any(Function(x) textUntilCursor.EndsWith(x, StringComparison.InvariantCultureIgnoreCase)) Or keywords.Any(Function(x) textAfterCursor.StartsWith(x, StringComparison.InvariantCultureIgnoreCase)) Then
                            cpiplResult = cpiplCursorPositionInProcedureLine.cpiplExpectsBooleanExpression
                            Return cpiplResult
                        End If

                        ' Reached only when the cursor is set and no earlier test returned.
                        cpiplResult = cpiplCursorPositionInProcedureLine.cpiplInsideProcedureOther
                    End If
                Catch ex As Exception
                    ' The error is reported to the user and the result set so far is still
                    ' returned, rather than the exception reaching the caller.
                    ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
                End Try
                Return cpiplResult
            End Get
        End Property

        Friend Sub Initialize()
            ' Reset first so a module without a cursor never keeps the column from an earlier
            ' call.
            Position = 0
            If CurrentModule.HasCursorPosition Then
                Position = CurrentModule.SelectedArea.StartColumn
            End If
        End Sub

        ''' <summary>
        ''' Compares the text left of the cursor with chars, ignoring case; the length check makes
        ''' sure enough text precedes the cursor. Example: obj. with Position 5 takes obj. and
        ''' returns True for "."; Position 1 returns False.
        ''' </summary>
        Private Function PositionPrecededByChars(ByVal chars As String) As Boolean
            PositionPrecededByChars = False
            If Not String.IsNullOrEmpty(chars) Then
                If Position < CurrentLine.Text.Length + 2 Then
                    If Position > chars.Length Then
                        PositionPrecededByChars = CurrentLine.Text.Substring(0, Position - 1).EndsWith(chars, StringComparison.OrdinalIgnoreCase)
                    End If
                End If
            End If
        End Function

    End Module

End Namespace
