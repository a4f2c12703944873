' Keeps one module's source text in shared module state and answers line-based questions about it:
' ranges of lines, the selected text, the declaration section before the first procedure, and
' which procedure holds a given line. An Initialize overload must run first, since it stores Text,
' splits it into _codeLines and derives _declaration, and every property reads those. Line and
' column numbers passed in or returned are 1-based, while _codeLines is indexed from 0. Procedures
' are found purely by text, as trimmed lines that start with "Sub ", "Function " or "Property "
' once leading scope words are removed.
Imports System.Collections.Generic
Imports System.ComponentModel

Friend Module CurrentModule 


#Region "ATTRIBUTORS"
    ''' <summary>
    ''' struct defining the type of procedure.
    ''' </summary>
    Friend Structure Proc
        ''' <summary>
        ''' Name is "" and Kind is vbext_pk_Proc when no procedure is found. Kind also stays
        ''' vbext_pk_Proc for Sub, Function and a Property line without Get, Let or Set.
        ''' </summary>
        Public Name As String
        Public Kind As VBIDE.vbext_ProcKind
    End Structure

    ''' <summary>
    ''' struct defining a selected code area.
    ''' </summary>
    Friend Structure Selection
        ''' <summary>
        ''' Lines and columns are 1-based, and 0 means unset, so a default Selection means there is
        ''' no cursor. A cursor is a range whose start equals its end, and SelectedString treats
        ''' EndColumn as exclusive.
        ''' </summary>
        Public StartLine As Integer
        Public StartColumn As Integer
        Public EndLine As Integer
        Public EndColumn As Integer
    End Structure

    ''' <summary>get/set the whole code-text, including declaration and procedural code</summary>
    Friend Property Text() As String


    ''' <summary>get/set to current selected area</summary>
    Friend Property SelectedArea() As Selection

    ''' <summary>Array of non-empty non-comment declaration lines.</summary>
    Private _declaration As String

    ''' <summary>Array of code lines.</summary>
    Dim _codeLines() As String = New String() {}
#End Region

#Region "Initialize"
    Friend Sub Initialize(ByVal CodeLines() As String)
        Dim SelectedCode As Selection
        Dim LineNumber, CharColumn As Integer
        LineNumber = 1
        CharColumn = 0
        ' An empty array leaves this Nothing, so _codeLines ends up empty. The first += works
        ' because string concatenation treats Nothing as an empty string.
        Dim JoinedText As String = Nothing
        'We need to search the selected code, if available.
        For Each CodeLine As String In CodeLines
            If LineNumber > 1 Then
                ' LF alone matches the split in Initialize(strCode), so each input element without
                ' its own line breaks becomes one entry of _codeLines.
                JoinedText += vbLf
            End If
            ' InStr is 1-based and returns 0 when the marker is absent. Since the marker is
            ' removed, the column is that of the character it stood before.
            CharColumn = InStr(CodeLine, "[cp]")
            ' Only the first marker sets the cursor, which relies on Selection starting zeroed.
            ' Later markers are just removed by the Replace below.
            If SelectedCode.StartColumn = 0 AndAlso CharColumn > 0 Then
                SelectedCode.StartColumn = CharColumn
                SelectedCode.EndColumn = CharColumn
                SelectedCode.StartLine = LineNumber
                SelectedCode.EndLine = LineNumber
            End If
            JoinedText += CodeLine.Replace("[cp]", "")
            LineNumber += 1
        Next
        Initialize(JoinedText, SelectedCode)
    End Sub

    Friend Sub Initialize(ByVal strCode As String, ByVal selectedCode As Selection)
        Initialize(strCode)
        SelectedArea = selectedCode
    End Sub

    ''' <summary>
    ''' Assigning Text directly leaves _codeLines and _declaration unchanged; only this method
    ''' rebuilds them.
    ''' </summary>
    Friend Sub Initialize(ByVal strCode As String)
        Text = strCode

        If Text IsNot Nothing Then
            ' Dropping CR before splitting on LF gives the same lines for CRLF and LF text. An
            ' empty string still yields one empty line, so CountOfLines is 1, not 0.
            _codeLines = Text.Replace(ControlChars.Cr, "").Split(vbLf)
        Else
            _codeLines = New String() {}
        End If

        ' This must follow the split, because GetTextBeforeFirstProcedure reads _codeLines through
        ' CountOfLines and Lines. CountOfDeclarationLines and all procedure lookups depend on this
        ' value.
        _declaration = GetTextBeforeFirstProcedure()
    End Sub
#End Region

#Region "Property list"
    ''' <summary>
    ''' true, if the cursor is set in a line.
    ''' </summary>
    Friend ReadOnly Property HasCurrentLine() As Boolean
        Get
            ' Reads CodeContext.CurrentLine, not the SelectedArea set by Initialize.
            Return (CodeContext.CurrentLine.LineNumber > 0)
        End Get
    End Property

    ''' <summary>
    ''' true, if a selection of lines exists.
    ''' </summary>
    Friend ReadOnly Property HasSelectedLines() As Boolean
        Get
            If Text IsNot Nothing Then
                If SelectedArea.StartLine > 0 Then
                    ' A range inside one line returns False; only a selection that ends on a later
                    ' line than it starts counts.
                    If SelectedArea.EndLine > SelectedArea.StartLine Then
                        Return True
                    End If
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' true, if the cursor is set.
    ''' </summary>
    Friend ReadOnly Property HasCursorPosition() As Boolean
        Get
            If Text IsNot Nothing Then
                If SelectedArea.StartColumn > 0 Then
                    If SelectedArea.StartLine > 0 Then
                        If (SelectedArea.StartColumn = SelectedArea.EndColumn) AndAlso (SelectedArea.StartLine = SelectedArea.EndLine) Then
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the selected strings. Values, if multiple linws.
    ''' </summary>
    Friend ReadOnly Property SelectedString() As String
        Get
            Dim strResult As String = ""

            If Text IsNot Nothing Then
                ' A cursor, with equal start and end, returns an empty string.
                If SelectedArea.StartLine <> SelectedArea.EndLine OrElse SelectedArea.StartColumn <> SelectedArea.EndColumn Then
                    For Line As Integer = SelectedArea.StartLine To (SelectedArea.EndLine)
                        If Line > SelectedArea.StartLine Then
                            strResult += ControlChars.CrLf
                        End If

                        If Line = SelectedArea.StartLine AndAlso Line = SelectedArea.EndLine Then
                            ' EndColumn is exclusive: for the line "Dim abc" with columns 5 to 8,
                            ' Substring(4, 3) gives "abc". Columns beyond the line length make
                            ' Substring throw.
                            strResult += Lines(Line, 1).Substring(SelectedArea.StartColumn - 1, SelectedArea.EndColumn - SelectedArea.StartColumn)
                        ElseIf Line = SelectedArea.StartLine Then
                            strResult += Lines(Line, 1).Substring(SelectedArea.StartColumn - 1)
                        ElseIf Line = SelectedArea.EndLine Then
                            ' On the last line of a multi-line range, only the text before
                            ' EndColumn is taken.
                            strResult += Lines(Line, 1).Substring(0, SelectedArea.EndColumn - 1)
                        Else
                            strResult += Lines(Line, 1)
                        End If
                    Next
                End If
            End If

            Return strResult
        End Get
    End Property

    ''' <summary>
    '''If no text is selected, the Array is empty
    ''' </summary>
    Friend ReadOnly Property SelectedLines() As String()
        Get
            Dim aResult() As String = New String() {}

            If Text IsNot Nothing Then
                ' Whole lines are returned and the columns are ignored. With no selection
                ' StartLine is 0, so Lines returns "" and the result holds one empty element. The
                ' array is empty only when Text is Nothing.
                Dim selectedLinesText As String = Lines(SelectedArea.StartLine, (SelectedArea.EndLine - SelectedArea.StartLine + 1))
                ' Lines joins with CRLF, so removing CR and splitting on LF separates the lines
                ' again.
                aResult = selectedLinesText.Replace(ControlChars.Cr, "").Split(vbLf)
            End If

            Return aResult
        End Get
    End Property

    ''' <summary>
    ''' Return the code of given lines.
    ''' </summary>
    ''' <param name="StartLine">First of the selected lines.</param>
    ''' <param name="Count">Count of lines</param>
    Friend ReadOnly Property Lines(ByVal StartLine As Integer, ByVal Count As Integer) As String
        Get
            Dim strResult As String = ""

            Dim iStartLine As Integer = StartLine - 1

            If Count > 0 Then
                If (StartLine <= _codeLines.Length) AndAlso (StartLine > 0) Then
                    For Line As Integer = iStartLine To (StartLine + Count - 2)
                        If Line > _codeLines.Length - 1 Then
                            Exit For
                        End If

                        If Line > iStartLine Then
                            strResult += ControlChars.CrLf
                        End If

                        strResult += _codeLines(Line)
                    Next
                End If
            End If

            Return strResult
        End Get
    End Property

    ''' <summary>
    ''' Returns the count of code lines.
    ''' </summary>
    Friend ReadOnly Property CountOfLines() As Integer
        Get
            Return _codeLines.Length
        End Get
    End Property

    ''' <summary>
    ''' Returns the count of code lines in the declaration.
    ''' </summary>
    Friend ReadOnly Property CountOfDeclarationLines() As Integer
        Get
            Dim iResult As Integer = 0

            If Not (_declaration Is Nothing) Then
                ' _declaration was built by Lines, which joins with CRLF, so splitting on CR
                ' counts its lines: "Option Explicit" & vbCrLf & "Dim x" gives 2. Nothing gives 0.
                iResult = _declaration.Split(ControlChars.Cr).Length
            End If

            Return iResult
        End Get
    End Property

    ''' <summary>
    ''' Returns the line index of the last nonemty line in declaration.
    ''' </summary>
    Friend ReadOnly Property LastNonEmtyDeclarationLineNumber() As Integer
        Get
            ' Find the last non-empty line of the declaration
            Dim decLine As Integer
            Dim iResult As Integer = 0

            ' Declaration lines are the first lines of the module, so decLine is also the module
            ' line number. Comment lines count as non-empty, since only whitespace is trimmed. The
            ' result is 0 when every declaration line is blank or there is none.
            For decLine = CountOfDeclarationLines To 1 Step -1
                Dim strLine As String = Lines(decLine, 1).Trim()

                If strLine.Length > 0 Then
                    iResult = decLine
                    Exit For
                End If
            Next

            Return iResult
        End Get
    End Property

    ''' <summary>
    ''' Returns the line index of first line inside a procedure.
    ''' </summary>
    Friend ReadOnly Property ProcBodyLine(ByVal ProcName As String, ByVal ProcKind As VBIDE.vbext_ProcKind) As Integer
        Get
            Dim iResult As Integer = 0

            If Not String.IsNullOrEmpty(ProcName) Then
                ' For property kinds this becomes, for example, "Property Get Name(". For
                ' vbext_pk_Proc it stays unused and the Sub/Function test below applies.
                Dim prefix As String = "Property {0} " & ProcName & "("
                Select Case ProcKind
                    Case VBIDE.vbext_ProcKind.vbext_pk_Get
                        prefix = [String].Format(prefix, "Get")
                        Exit Select
                    Case VBIDE.vbext_ProcKind.vbext_pk_Let
                        prefix = [String].Format(prefix, "Let")
                        Exit Select
                    Case VBIDE.vbext_ProcKind.vbext_pk_Set
                        prefix = [String].Format(prefix, "Set")
                        Exit Select
                End Select

                If CountOfLines > 0 Then
                    ' The search starts at the 0-based index equal to the declaration line count,
                    ' which is the first line after the declaration, and it returns the 1-based
                    ' number of the definition line itself. For "Option Explicit", "", "Public Sub
                    ' Foo()", index 2 matches and the result is 3. A result of 0 means not found.
                    For Line As Integer = CountOfDeclarationLines To (CountOfLines) - 1
                        Dim strText As String = RemoveScopeWords(_codeLines(Line))

                        If ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc Then
                            ' Matching is case-sensitive and needs "(" directly after the name, so
                            ' "Sub Foo (" is not matched.
                            If Not strText.StartsWith("Sub " & ProcName & "(") AndAlso Not strText.StartsWith("Function " & ProcName & "(") Then
                                Continue For
                            End If
                            iResult = Line + 1
                            Exit For
                        ElseIf strText.StartsWith(prefix) Then
                            iResult = Line + 1
                            Exit For
                        End If
                    Next
                End If

            End If
            Return iResult
        End Get
    End Property


    ''' <summary>
    ''' calculates the count of lines in a procedure. 
    ''' </summary>
    Friend ReadOnly Property ProcCountLines(ByVal ProcName As String, ByVal ProcKind As VBIDE.vbext_ProcKind) As Integer
        Get
            Dim iResult As Integer = 0
            ' Counts from the definition line through the matching End line, both included, so
            ' "Sub A()", "x = 1", "End Sub" gives 3. An unknown procedure gives 0, and a missing
            ' End line makes the count run to the end of the module.
            Dim iBodyLine As Integer = ProcBodyLine(ProcName, ProcKind)

            If iBodyLine > 0 Then
                For iIndex As Integer = iBodyLine - 1 To (CountOfLines) - 1
                    iResult += 1

                    Dim strLine As String = _codeLines(iIndex).Trim()

                    ' Whole-line comments are counted but skip the End test, so a commented-out
                    ' "End Sub" does not stop the count.
                    If strLine.StartsWith("'") OrElse strLine.StartsWith("REM ") Then
                        Continue For
                    End If

                    strLine = Helper.RemoveComment(strLine).Trim()

                    If ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc Then
                        If strLine.EndsWith("End Sub") Then
                            Exit For
                        End If
                        If strLine.EndsWith("End Function") Then
                            Exit For
                        End If
                    Else
                        If strLine.EndsWith("End Property") Then
                            Exit For
                        End If
                    End If
                Next
            End If

            Return iResult
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of procedure on a given code line.
    ''' </summary>
    Friend ReadOnly Property ProcNameOfLine(ByVal Line As Integer, ByVal ProcKind As VBIDE.vbext_ProcKind) As String
        Get
            Dim strResult As String = ""
            Dim iCountLines As Integer = CountOfLines

            ' Only lines after the declaration and inside the module are looked up; any other line
            ' gives "".
            If (Line > 0) AndAlso (iCountLines > 0) AndAlso (Line <= iCountLines) AndAlso (Line > CountOfDeclarationLines) Then
                ' Scans upward from the given line to the nearest definition line, which names the
                ' procedure.
                For Index As Integer = Line - 1 To CountOfDeclarationLines - 1 Step -1
                    Dim strLineOrig As String = _codeLines(Index).Trim()
                    Dim strLine As String = RemoveScopeWords(strLineOrig)
                    strLine = Helper.RemoveComment(strLine)

                    ' An End line on the given line itself belongs to the procedure above, so the
                    ' scan goes on unless that line is a one-line definition. An End line further
                    ' up means the given line lies between procedures.
                    If strLine.EndsWith("End Sub") OrElse strLine.EndsWith("End Function") OrElse strLine.EndsWith("End Property") Then
                        If Index = (Line - 1) Then
                            If strLine.StartsWith("Function ") OrElse strLine.StartsWith("Sub ") OrElse strLine.StartsWith("Property ") Then
                                strResult = ProcNameFromDefLine(strLine)
                                Exit For
                            End If
                        ElseIf Index < (Line - 1) Then
                            Exit For
                        Else
                            Continue For
                        End If
                    Else
                        If strLine.StartsWith("Function ") OrElse strLine.StartsWith("Sub ") OrElse strLine.StartsWith("Property ") Then
                            strResult = ProcNameFromDefLine(strLine)
                            Exit For
                        End If
                    End If
                Next
            End If
            Return strResult
        End Get
    End Property
    ''' <summary>
    ''' Drops the scope words that open a line: "Private Static Sub A()" gives "Sub A()".
    ''' </summary>
    Private Function RemoveScopeWords(line As String) As String
        ' The pattern is case-sensitive and removes any run of the listed words, so "Public Static
        ' Function F()" gives "Function F()". Words such as Declare remain, so "Private Declare
        ' Function" is not taken for a procedure.
        Return System.Text.RegularExpressions.Regex.Replace(line, "^\s*((Private|Public|Friend|Static)\s+)*", "").Trim()
    End Function

    ''' <summary>
    ''' Returns the procedure on a given code line.
    ''' </summary>
    Friend ReadOnly Property ProcOfLine(ByVal Line As Integer) As Proc
        Get
            ' Uses the same upward scan as ProcNameOfLine, but also returns the kind through
            ' ProcFromDefLine.
            Dim result As Proc
            result.Name = ""
            result.Kind = VBIDE.vbext_ProcKind.vbext_pk_Proc
            Dim iCountLines As Integer = CountOfLines

            If (Line > 0) AndAlso (iCountLines > 0) AndAlso (Line <= iCountLines) AndAlso (Line > CountOfDeclarationLines) Then
                For Index As Integer = Line - 1 To CountOfDeclarationLines - 1 Step -1
                    Dim strLineOrig As String = _codeLines(Index).Trim()
                    Dim strLine As String = RemoveScopeWords(strLineOrig)
                    strLine = Helper.RemoveComment(strLine)

                    If strLine.EndsWith("End Sub") OrElse strLine.EndsWith("End Function") OrElse strLine.EndsWith("End Property") Then
                        If Index = (Line - 1) Then
                            If strLine.StartsWith("Function ") OrElse strLine.StartsWith("Sub ") OrElse strLine.StartsWith("Property ") Then
                                result = ProcFromDefLine(strLine)
                                Exit For
                            End If
                        ElseIf Index < (Line - 1) Then
                            Exit For
                        Else
                            Continue For
                        End If
                    Else
                        If strLine.StartsWith("Function ") OrElse strLine.StartsWith("Sub ") OrElse strLine.StartsWith("Property ") Then
                            result = ProcFromDefLine(strLine)
                            Exit For
                        End If
                    End If
                Next
            End If
            Return result
        End Get
    End Property

#End Region

#Region "Searching Declaration pPart"


    ''' <summary>
    ''' Calculates the declaration code text, if a procedure exists. This code ends before the first procedure (Before comments or nonempty declaration lines).
    ''' </summary>
    ''' <returns></returns>
    Private Function GetDeclaration() As String
        ' Finds where the declaration ends by walking up from the first definition line. For
        ' "Option Explicit", "", "' helper", "Sub A()", the comment is passed over as the
        ' procedure's heading and the declaration ends at "Option Explicit". With no procedure,
        ' the whole text counts.
        Dim strResult As String = Nothing

        Dim lastLineNo As Integer = -1
        Dim hasProc As Boolean = False
        Dim hasNonCommentInLastLine As Boolean = False


        If CountOfLines > 0 Then
            For Line As Integer = 0 To CountOfLines - 1
                Dim strLine As String = _codeLines(Line).Trim()

                If strLine.Length > 0 Then
                    Dim decl As String = RemoveScopeWords(strLine)

                    If decl.StartsWith("Function ") OrElse decl.StartsWith("Sub ") OrElse decl.StartsWith("Property ") Then
                        hasProc = True

                        If Line > 0 Then
                            Dim LastLineEmpty As Boolean = False

                            For PrevLine As Integer = (Line - 1) To 0 Step -1
                                strLine = _codeLines(PrevLine).Trim()
                                If strLine.Length = 0 Then
                                    LastLineEmpty = True
                                Else
                                    ' A comment ends the declaration only when a blank line
                                    ' separates it from the procedure; comments directly above
                                    ' belong to the procedure.
                                    If strLine.StartsWith("'") OrElse strLine.StartsWith("REM ") Then
                                        If LastLineEmpty Then
                                            lastLineNo = PrevLine
                                        End If
                                    Else
                                        lastLineNo = PrevLine
                                    End If
                                End If

                                If lastLineNo > -1 Then
                                    Exit For
                                End If
                            Next
                        End If

                        Exit For
                    Else
                        ' Records that a code line, not only comments, comes before the first
                        ' procedure.
                        If (Not strLine.StartsWith("'")) AndAlso (Not strLine.StartsWith("REM ")) Then
                            hasNonCommentInLastLine = True
                        End If
                    End If
                End If
            Next
        End If

        If Not hasProc Then
            lastLineNo = CountOfLines - 1
        End If

        ' When only comments come before the procedure, the declaration is cut at the first blank
        ' line. A blank first line leaves lastLineNo at -1 and the result Nothing.
        If (lastLineNo > -1) AndAlso (Not hasNonCommentInLastLine) Then
            For Line As Integer = 0 To lastLineNo
                Dim strLine As String = _codeLines(Line).Trim()

                If strLine.Length = 0 Then
                    lastLineNo = Line - 1
                    Exit For
                End If
            Next
        End If

        If lastLineNo > -1 Then
            strResult = Lines(1, lastLineNo + 1)
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Calculates the declaration code text, if no procedure exists. This code ends before the first procedure (keyword Begin, Sub, Property or Function).
    ''' </summary>
    ''' <returns></returns>
    Private Function GetTextBeforeFirstProcedure() As String
        ' Returns every line before the first line that starts, after scope words, with "Function
        ' ", "Sub " or "Property ", including blank lines and comments just above it. "Option
        ' Explicit", "", "Sub A()" gives the first two lines. The result is Nothing when the first
        ' line is a definition or there are no lines.
        Dim lastLineNo As Integer = -1
        Dim result As String = Nothing

        If CountOfLines > 0 Then
            For Line As Integer = 0 To (CountOfLines) - 1
                Dim strLine As String = _codeLines(Line).Trim()

                If strLine.Length > 0 Then
                    Dim strText As String = RemoveScopeWords(strLine)

                    If strText.StartsWith("Function ") Then
                        Exit For
                    End If

                    If strText.StartsWith("Sub ") Then
                        Exit For
                    End If

                    If strText.StartsWith("Property ") Then
                        Exit For
                    End If
                End If

                ' This is also reached for blank lines, so the declaration ends on the line
                ' directly before the definition.
                lastLineNo = Line
            Next
        End If

        If lastLineNo > -1 Then
            result = Lines(1, lastLineNo + 1)
        End If

        Return result
    End Function

#End Region

#Region "Auxiliaries"

    ''' <summary>
    ''' Returns the Name of a procedure, defined in defLine
    ''' </summary>
    Private Function ProcNameFromDefLine(ByVal defLine As String) As String
        Dim strResult As String = ""

        ' The Like pattern requires a space and, somewhere after it, a "(", as a definition line
        ' with a parameter list has.
        If defLine IsNot Nothing AndAlso defLine Like "* *(*" Then
            Dim partIndex As Integer = 1

            If defLine.StartsWith("Property Get ") OrElse defLine.StartsWith("Property Set ") OrElse defLine.StartsWith("Property Let ") Then
                partIndex = 2
            End If

            ' The name is the second word, or the third after "Property Get/Set/Let", cut at "(".
            ' "Function F(a) As Long" gives "F", and "Property Let Value(v)" gives "Value".
            strResult = defLine.Split(" ")(partIndex)
            strResult = strResult.Substring(0, strResult.IndexOf("("))
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Returns the Name on a given code line.
    ''' </summary>
    Private Function ProcFromDefLine(ByVal defLine As String) As Proc
        Dim result As Proc
        result.Name = ""
        result.Kind = VBIDE.vbext_ProcKind.vbext_pk_Proc

        If defLine IsNot Nothing AndAlso defLine Like "* *(*" Then
            Dim partIndex As Integer = 1

            If defLine.StartsWith("Property Get ") Then
                result.Kind = VBIDE.vbext_ProcKind.vbext_pk_Get
            ElseIf defLine.StartsWith("Property Set ") Then
                result.Kind = VBIDE.vbext_ProcKind.vbext_pk_Set
            ElseIf defLine.StartsWith("Property Let ") Then
                result.Kind = VBIDE.vbext_ProcKind.vbext_pk_Let
            End If

            If result.Kind <> VBIDE.vbext_ProcKind.vbext_pk_Proc Then
                partIndex = 2
            End If

            ' Uses the same split as ProcNameFromDefLine: "Property Set Item(o)" gives Name "Item"
            ' with Kind vbext_pk_Set.
            result.Name = defLine.Split(" ")(partIndex)
            result.Name = result.Name.Substring(0, result.Name.IndexOf("("))
        End If

        Return result
    End Function
#End Region

End Module
