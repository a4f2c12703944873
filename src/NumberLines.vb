''
' Module for the numbering and debugging purposes
Module NumberLines

    ''
    ' Defines the possible types of declarations
    Private Enum TypeOfDeclaration
        declNone = 0&
        declPrivate = 1&
        declGlobal = 2&
        declPublic = 3&
        declFriend = 4&
    End Enum

    ''
    ' Defines the possible types of procedures
    Private Enum TypeOfProcs
        procNothing = 0&
        procSub = 1&
        procFunction = 2&
        procProperty = 3&
    End Enum

    ''
    ' Defines the possible types of identifiers (ex: module names, etc...)
    Private Enum Types
        tpProcedure = 0&
        tpVariable = 1&
        tpNothing = 2&
    End Enum

    Public Sub NumberLinesAdd(Optional ByVal lngAddingNumber As Integer = 0)
        Dim blnIsDeclaration As Boolean
        Dim blnIsDeclarationProcedure As Boolean
        Dim blnPreviousLineContinues As Boolean
        Dim lngInt%, lngOther%
        Dim strLine$, strLineNoSpaces$
        Dim Declarations$
        Dim intStartLine%
        Dim intStartColumn%
        Dim intEndColumn As Integer
        Dim intEndLine%

        On Error GoTo CatchExceptions
        ' Matching is by prefix, ignoring case, against the trimmed line. Any line starting with
        ' one of these prefixes is never numbered, so "Dimension = 1" is caught by "Dim".
        Declarations = "Dim,Const,Static,End Function,End Sub,End Property"
        Dim IndentKeyWords$
        ' Lines starting with these keywords are left unnumbered as well. Prefix matching means
        ' "Else" also covers "ElseIf", and "End" covers every End form.
        IndentKeyWords = "Case,Else,End If,End Select,End With,Wend,Next,Exit,End,Resume,GoTo,GoSub,Return,With,Doevents"

        ' Remove the line numbering of the selection
        NumberLinesRemove()

        Dim objCP As VBIDE.CodePane
        Dim objCM As VBIDE.CodeModule
        With Connect.CurrentVBE
            ''
            ' Get the current selection position, then, gets the active CodePane and CodeModule
            objCP = .ActiveCodePane
        End With
        ' GetSelection returns start line, start column, end line and end column, in that order,
        ' into these variables.
        objCP.GetSelection(intStartLine, intStartColumn, _
                            intEndLine, intEndColumn)
        ' An end column of 1 means no text of the last line is selected, so that line drops out of
        ' the range unless it is also the first line.
        If intEndColumn = 1 Then
            If intEndLine > intStartLine Then
                intEndLine -= 1
            End If
        End If
        If lngAddingNumber = 0 Then
            lngAddingNumber = 1000
        End If
        objCM = objCP.CodeModule
        ' now do number line addition
        With objCM

            ''
            ' Start to set the line number, from the selected line, or the first line after the
            ' declarations, to the last line of the selection
            For lngInt = Math.Max(intStartLine, .CountOfDeclarationLines + 1) To intEndLine

                ' Get the line
                strLine = .Lines(lngInt, 1)
                strLineNoSpaces = Trim(strLine)
                If Len(strLineNoSpaces) > 0 Then

                    ' A line continuing the previous one never gets a number
                    blnIsDeclarationProcedure = blnPreviousLineContinues
                    ' Blank lines are skipped before this point, so the continuation state carries
                    ' across them to the next line with text.
                    blnPreviousLineContinues = (Right(strLineNoSpaces, 1) = "_")

                    ' We now needs to check if there is a subprocedure or any
                    ' declaration line. If yes, the line number will not be added
                    ' Line such as Getsetting(REG_KEY) shouldn't be checked => Trim.
                    With Declarations
                        blnIsDeclaration = False
                        For lngOther = 0 To UBound(Split(Declarations, ","))
                            blnIsDeclaration = (StrComp(Mid(strLineNoSpaces, 1, Len(Split(Declarations, ",")(lngOther))), Split(Declarations, ",")(lngOther), CompareMethod.Text) = 0)
                            If blnIsDeclaration Then Exit For
                        Next
                    End With


                    ' The keyword check runs only when the line is neither a declaration nor a
                    ' continuation, so a true result here always comes from a keyword.
                    If Not blnIsDeclaration And Not blnIsDeclarationProcedure Then

                        With IndentKeyWords
                            ' Don't check the declarations, since there is no need
                            ' for debugging a DIM statement, for example.
                            For lngOther = 0 To UBound(Split(IndentKeyWords, ","))
                                blnIsDeclarationProcedure = (StrComp(Mid(strLineNoSpaces, 1, Len(Split(IndentKeyWords, ",")(lngOther))), Split(IndentKeyWords, ",")(lngOther), CompareMethod.Text) = 0)
                                If blnIsDeclarationProcedure Then Exit For
                            Next
                        End With

                    End If

                    ' Check if what we are going to add a line number
                    If Not blnIsDeclaration And _
                        Not blnIsDeclarationProcedure And _
                        Not IsLabel(strLine) And _
                        Not fnblnIsOnProcedure(fnsGetNextLine(objCP, lngInt + 1)) Then
                        ' If returned = false then the code line cam be numbered

                        If Not SkipLine(strLineNoSpaces) Then

                            ''
                            ' Write the line
                            If blnIsDeclarationProcedure Then
                                .ReplaceLine(lngInt, Space(4) & strLineNoSpaces)
                            Else
                                If Left(.Lines(lngInt, 1), 1) = " " Then
                                    .ReplaceLine(lngInt, lngInt + lngAddingNumber & " " & strLine)
                                Else
                                    .ReplaceLine(lngInt, lngInt + lngAddingNumber & " " & strLineNoSpaces)
                                End If
                            End If
                        End If
                    End If

                End If

            Next

        End With

        ' Restores the selection that was read at the start, using the possibly shortened end
        ' line.
        objCP.SetSelection(intStartLine, intStartColumn, _
                            intEndLine, intEndColumn)

        objCM = Nothing
        objCP = Nothing
Exit_Proc:
        Exit Sub
CatchExceptions:
        ' An error stops the loop, and lines numbered before it keep their numbers.
        MessageBox.Show(Err.Description, "NumberLines.NumberLinesAdd")
        Resume Exit_Proc
    End Sub

    '////////////////////////////////////////////////////////////////
    ' If line is label(ex. jmp:) - return True
    ' Else return false
    '////////////////////////////////////////////////////////////////
    Public Function IsLabel(ByVal vstrLine As String) As Boolean
        ' A label is a line ending in ":" with no spaces. "ErrH:" qualifies, while an indented "
        ' ErrH:" does not, because the caller passes the untrimmed line.
        Dim booReturn As Boolean = False
        If Microsoft.VisualBasic.Right(vstrLine, 1) = ":" Then
            booReturn = (UBound(Split(vstrLine, " ")) = 0)
        End If
        Return booReturn
    End Function

    ''' <summary>
    ''' Returns "" when there is no pane, when the line is not positive, or when any read error
    ''' occurs.
    ''' </summary>
    Private Function fnsGetNextLine(ByVal CodePanel As VBIDE.CodePane, ByVal WhereLine As Integer) As String
        Dim strReturn$

        On Error GoTo CatchExceptions
        If CodePanel Is Nothing Then
            strReturn = ""
            GoTo Exit_Proc
        End If
        If WhereLine <= 0 Then
            strReturn = ""
            GoTo Exit_Proc
        End If
        strReturn = CodePanel.CodeModule.Lines(WhereLine, 1)
Exit_Proc:
        fnsGetNextLine = strReturn
        Exit Function
CatchExceptions:
        Resume Exit_Proc
    End Function

    ''' <summary>
    ''' True for procedure headers, blank lines and lines that start with a comment, and false for
    ''' every other line.
    ''' </summary>
    Private Function SkipLine(ByVal LineX$) As Boolean
        Dim lngCommentStart As Integer, blnReturn As Boolean = True
        If fnblnIsOnProcedure(LineX) Then

            ' Do not add number to Function/Sub/others name line
            GoTo Exit_Proc

        Else

            If Len(Trim(LineX)) = 0 Then

            Else

                lngCommentStart = BeginComment(Trim(LineX))
                ' BeginComment returns 0 when there is no comment, so only a comment at position 1
                ' of the trimmed line prevents numbering. Lines with trailing comments are still
                ' numbered.
                If lngCommentStart <> 1 Then
                    ' Add number to line not begin with "'" and not in function name
                    blnReturn = False
                End If

            End If

        End If
Exit_Proc:
        SkipLine = blnReturn
    End Function

    ''' <summary>
    ''' True when the upper-cased line starts with Sub, Function or Property, either bare or after
    ''' one of the access words checked in FindISFunction.
    ''' </summary>
    Private Function fnblnIsOnProcedure(ByVal LineX As String) As Boolean
        LineX = UCase(LineX)
        fnblnIsOnProcedure = True

        If FindISFunction(LineX, TypeOfDeclaration.declFriend) <> Types.tpProcedure Then
            If FindISFunction(LineX, TypeOfDeclaration.declGlobal) <> Types.tpProcedure Then
                If FindISFunction(LineX, TypeOfDeclaration.declPrivate) <> Types.tpProcedure Then
                    If FindISFunction(LineX, TypeOfDeclaration.declPublic) <> Types.tpProcedure Then
                        If FindISFunction(LineX, TypeOfDeclaration.declNone) <> Types.tpProcedure Then
                            fnblnIsOnProcedure = False
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''
    ' Get the position of the comment in the LineToSearch string
    Private Function BeginComment(ByVal LineToSearch As String) As Integer

        ' Summary:
        '   - For each character check if the quotation mark is opened
        '   - Exit when meets a comment valid character
        '   - Return the pos. of the single quote (')

        Dim CharAt As String
        Dim QuotationMarkOpened As Boolean
        Dim index As Integer

        On Error GoTo CatchExceptions
        ' Each double quote toggles the in-string state, so an apostrophe inside a literal is not
        ' a comment, and a doubled quote toggles twice. For x = "it's" the result is 0, and for x
        ' = 1 ' note it is 7.
        For index = 1 To Len(LineToSearch)

            ' Get char by char
            CharAt = Mid(LineToSearch, index, 1)

            Select Case CharAt
                Case QuoteChar()
                    QuotationMarkOpened = Not QuotationMarkOpened
                Case "'"
                    If Not QuotationMarkOpened Then
                        BeginComment = index
                        Exit Function
                    End If
            End Select

        Next

        GoTo Exit_Proc
Exit_Proc:
        Exit Function
CatchExceptions:
        MessageBox.Show(Err.Description, "NumberLines.BeginComment")
        Resume Exit_Proc
    End Function

    ''
    ' Find if the passed string contains a sub/fun/property and lookup
    ' for private or public
    Private Function FindISFunction(ByVal Line As String, _
                                       ByVal Declaration As TypeOfDeclaration) As Types

        Dim DeclarationString As String

        On Error GoTo CatchExceptions
        ' Prelimiar steps
        Line = Microsoft.VisualBasic.UCase(Line)
        ' tpNothing is returned when no prefix applies. tpVariable marks a line that contains the
        ' access word but does not start with a procedure header.
        FindISFunction = Types.tpNothing
        DeclarationString = ""

        ' Set the declaration by the enumarated value
        Select Case Declaration
            Case TypeOfDeclaration.declFriend
                DeclarationString = "FRIEND "
            Case TypeOfDeclaration.declGlobal
                DeclarationString = "GLOBAL "
            Case TypeOfDeclaration.declPrivate
                DeclarationString = "PRIVATE "
            Case TypeOfDeclaration.declPublic
                DeclarationString = "PUBLIC "
            Case TypeOfDeclaration.declNone
                DeclarationString = ""
            Case Else
                Err.Raise(vbObjectError + 2, "Findifisfunctionorvariable", "NEVER HERE !!")
        End Select

        Line = Trim(Line)


        'declaration only lines
        If InStr(Line, DeclarationString) > 0 Then
            If Len(DeclarationString) > 0 Then FindISFunction = Types.tpVariable

            ''
            ' Check for a function line; the keyword is followed by a space, so "SUBTOTAL = 1"
            ' is no header
            If InStr(Line, DeclarationString & UCase(fnstrTypeOfProcedure(TypeOfProcs.procFunction)) & " ") = 1 Then
                FindISFunction = Types.tpProcedure
                Exit Function
            ElseIf InStr(Line, DeclarationString & UCase(fnstrTypeOfProcedure(TypeOfProcs.procProperty)) & " ") = 1 Then
                FindISFunction = Types.tpProcedure
                Exit Function
            ElseIf InStr(Line, DeclarationString & UCase(fnstrTypeOfProcedure(TypeOfProcs.procSub)) & " ") = 1 Then
                FindISFunction = Types.tpProcedure
                Exit Function
            End If
        End If


        GoTo Exit_Proc
Exit_Proc:
        Exit Function
CatchExceptions:
        MessageBox.Show(Err.Description, "NumberLines.FindISFunction")
        Resume Exit_Proc
    End Function

    ''
    ' Gets the char(s) used to highlight a string quote
    Private Function QuoteChar(Optional ByVal All As Boolean = False) As String

        QuoteChar = """"
        If All Then
            QuoteChar = """"
        End If

    End Function

    Private Function fnstrTypeOfProcedure(ByVal TypeOfFunct As TypeOfProcs) As String

        Dim strReturn As String

        On Error GoTo CatchExceptions
        Select Case TypeOfFunct
            Case TypeOfProcs.procFunction
                strReturn = "Function"

            Case TypeOfProcs.procProperty
                strReturn = "Property"

            Case TypeOfProcs.procSub
                strReturn = "Sub"
        End Select

Exit_Proc:
        fnstrTypeOfProcedure = strReturn
        Exit Function
CatchExceptions:
        strReturn = ""
        Resume Exit_Proc
    End Function

    ''' <summary>
    ''' Strips leading numbers from every line in the selection. Unlike NumberLinesAdd, this
    ''' includes a last line whose selection ends at column 1.
    ''' </summary>
    Public Sub NumberLinesRemove()
        Dim lngInt As Integer
        Dim lngCodeLineStart As Integer
        Dim lngCodeLineEnd As Integer
        Dim lngStartColumn As Integer
        Dim lngEndColumn As Integer
        Dim objCM As VBIDE.CodeModule
        Dim objCP As VBIDE.CodePane
        Dim strModuleLine As String
        Dim strUnNumbered As String

        On Error GoTo CatchExceptions
        ''
        ' Get the current selection position, then, gets the active CodePane and CodeModule
1000:
        With Connect.CurrentVBE
            objCP = .ActiveCodePane
            objCP.GetSelection(lngCodeLineStart, lngStartColumn, _
                               lngCodeLineEnd, lngEndColumn)
            objCM = objCP.CodeModule
        End With

        ''
        ' Loop when the module's line is part of the selection
        With objCM
            For lngInt = lngCodeLineStart To lngCodeLineEnd
                strModuleLine = .Lines(lngInt, 1)
                ''
                ' Get the original line keeping the original tabulation
1010:
                strUnNumbered = GetLineWithoutNumber(strModuleLine)
                ' Every line in the range is rewritten, and a line that would be empty is written
                ' as a single space.
                If Len(strUnNumbered) = 0 Then strUnNumbered = " "
                ''
                ' Remove the old line and add the unnumbered one
1014:           .ReplaceLine(lngInt, strUnNumbered)
1020:

            Next

        End With

        objCP.SetSelection(lngCodeLineStart, lngStartColumn, _
                           lngCodeLineEnd, lngEndColumn)
        objCM = Nothing
        objCP = Nothing
Exit_Proc:
        Exit Sub
CatchExceptions:
        MessageBox.Show(Err.Description, "NumberLines.NumberLinesRemove")
        Resume Exit_Proc
    End Sub

    ''
    ' Delete a number followed by a single space from the begin of a string
    Private Function GetLineWithoutNumber(ByVal Line As String) As String
        Dim strBuffer As String
        Dim boolHasNumber As Boolean

        On Error GoTo CatchExceptions
        strBuffer = Line

        If Len(strBuffer) = 0 Then
            GetLineWithoutNumber = ""
            GoTo Exit_Proc
        End If

        ''
        ' Delete ALL numbers from the begin of the line
        While IsNumeric(Mid(strBuffer, 1, 1))
            ' Every leading digit is removed. After that, one colon and then one space are
            ' dropped, so "1020 x = 1" and "10: x = 1" both become "x = 1".
            strBuffer = Mid(strBuffer, 2) ' Delete the first number and then retry the loop
            boolHasNumber = True
        End While

        ''
        ' Sometimes the global/local constants are 2 numbers
        If boolHasNumber Then
            If Left(strBuffer, 1) = ":" Then strBuffer = Mid(strBuffer, 2)
            If Left(strBuffer, 1) = " " Then strBuffer = Mid(strBuffer, 2)
        End If

Exit_Proc:
        GetLineWithoutNumber = strBuffer
        Exit Function
CatchExceptions:
        MessageBox.Show(Err.Description, "NumberLines.GetLineWithoutNumber")
        Resume Exit_Proc
    End Function

End Module
