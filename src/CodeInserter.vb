''' <summary>
''' Builds new text for the current line of the active VBA code module and writes it in place of
''' that line. The constructor captures the line's text, number and cursor or selection columns, and
''' the active pane's module. Callers then set the write-only properties and call Execute. Execute
''' inserts module-level declarations after the declarations section. It then joins local Dim lines
''' and the code block with CRLF and replaces the current line with the result. Along the way
''' GetCursorPosition strips a "&lt;cursor&gt;" marker and records where it was, and
''' SetCursorPosition puts the caret there, with fallbacks when no line carried a marker.
''' </summary>
Class CodeInserter
    Dim _CurrentCodeLine As String
    Dim _CurrentLineNumber As Integer
    ''' <summary>
    ''' Both are 1-based columns of the current line. A single-line block keeps the text left of
    ''' _CurrentPositionInLine and the text from _CurrentPositionInLineRight on. With a plain cursor
    ''' they are equal, so nothing is lost; with a selection, the selected text is replaced.
    ''' </summary>
    Dim _CurrentPositionInLine As Integer
    Dim _CurrentPositionInLineRight As Integer
    Dim _CurrentCodeModule As VBIDE.CodeModule = Nothing
    Dim _ActiveCodePane As VBIDE.CodePane = Nothing
    ''' <summary>
    ''' Stays 0 until a marker is found. Execute appends a marker to an assignment only while it is
    ''' 0, so the first assignment keeps the caret.
    ''' </summary>
    Dim _SetCursorOnLineNumber As Integer = 0
    Dim _SetPositionInLine As Integer = 0
    ''' <summary>
    ''' Lines already added to the new text. GetCursorPosition adds this to _CurrentLineNumber to
    ''' locate the marker, so each line is counted only after it has passed through
    ''' GetCursorPosition.
    ''' </summary>
    Private _insertedLines As Integer = 0
    Private _VariablesToDeclare As New List(Of Variable)
    Private _CodeBlock As New List(Of String)
    Private _ExtraArguments As New List(Of String)
    ''' <summary>
    ''' Set when the marker followed a space. Execute then deletes the Chr(160) placeholder after
    ''' writing and moves the caret back one column.
    ''' </summary>
    Private _useBackSpace As Boolean = False
    Private _isCursorPositioningMissing As Boolean = True
    Dim _moduleVariablesToDeclare As New List(Of Variable)

    Public WriteOnly Property ModuleVariablesToDeclare As List(Of Variable)
        Set(ByVal value As List(Of Variable))
            _moduleVariablesToDeclare = value
        End Set
    End Property

    Public WriteOnly Property VariablesToDeclare As List(Of Variable)
        Set(ByVal value As List(Of Variable))
            _VariablesToDeclare = value
        End Set
    End Property

    Public WriteOnly Property CodeBlock As List(Of String)
        Set(ByVal value As List(Of String))
            _CodeBlock = value
        End Set
    End Property

    Public WriteOnly Property CurrentCodeLine As String
        Set(ByVal value As String)
            _CurrentCodeLine = value
        End Set
    End Property

    Public WriteOnly Property CurrentLineNumber As Integer
        Set(ByVal value As Integer)
            _CurrentLineNumber = value
        End Set
    End Property

    Public WriteOnly Property CurrentPositionInLine As Integer
        Set(ByVal value As Integer)
            _CurrentPositionInLine = value
        End Set
    End Property

    Public WriteOnly Property CurrentPositionInLineRight As Integer
        Set(ByVal value As Integer)
            _CurrentPositionInLineRight = value
        End Set
    End Property

    Public WriteOnly Property ExtraArguments As List(Of String)
        Set(ByVal value As List(Of String))
            _ExtraArguments = value
        End Set
    End Property

    ''' <summary>
    ''' The order of steps matters. Module-level inserts come first and shift _CurrentLineNumber
    ''' down. Then every other new line is joined into one string, so the caret line,
    ''' _CurrentLineNumber plus _insertedLines, still matches after ReplaceLine.
    ''' </summary>
    Public Sub Execute()
        If Not CodeContext.HasCurrentModule Then Exit Sub

        Dim strParsedLine As String

        Dim myPrefix As String
        Dim strNewCode As String
        Dim NoNewLine As Boolean = False

        Dim ReturnVariableNames As New List(Of String)


        ' "ReturnVariable=name" gives that variable a declaration without an assignment.
        ' "NoNewLine" suppresses the empty line after a block. Other arguments are ignored.
        If _ExtraArguments.Count > 0 Then
            For Each arg As String In _ExtraArguments
                ' Requires at least one character on each side of "=". "ReturnVariable=obj" adds
                ' "obj" to ReturnVariableNames, and only the text before a second "=" is kept.
                If arg Like "*?=?*" Then
                    Dim args() As String = arg.Split("=")
                    Select Case args.First
                        Case "ReturnVariable"
                            ReturnVariableNames.Add(args(1))
                    End Select
                Else
                    Select Case arg
                        Case "NoNewLine"
                            NoNewLine = True
                    End Select
                End If
            Next
        End If

        If _CurrentCodeModule Is Nothing Then Exit Sub

        strNewCode = String.Empty

        ' The current line's indentation, as spaces: "    x = 1" gives four; a tab counts as one.
        myPrefix = Space(_CurrentCodeLine.Length - _CurrentCodeLine.TrimStart().Length)

        If _moduleVariablesToDeclare.Count > 0 Then
            strParsedLine = ""
            For Each var As Variable In _moduleVariablesToDeclare
                Dim defLine As String = ""
                Dim defMyPrefix As String = ""
                If _CurrentCodeModule.CountOfDeclarationLines > 0 Then
                    defLine = _CurrentCodeModule(_CurrentCodeModule.CountOfDeclarationLines, 1)
                    defMyPrefix = Space(defLine.Length - defLine.TrimStart().Length)
                    strParsedLine += defMyPrefix
                End If
                strParsedLine = defMyPrefix + "Dim " + DeclarationMinusDim(var)

                If InsertCodeAtLineNumber(strParsedLine, _CurrentCodeModule.CountOfDeclarationLines + 1) Then
                    _CurrentLineNumber += 1
                End If
            Next
        End If

        ' On a non-empty line the completed line takes the value, so the return variables get
        ' neither a declaration nor an assignment.
        If _CurrentCodeLine.Trim.Length > 0 Then _VariablesToDeclare = _VariablesToDeclare.Where(Function(var) Not ReturnVariableNames.Contains(var.Name)).ToList()

        ' A preference value of "-1" gives each local variable its own Dim line; otherwise they
        ' share one Dim statement.
        If _VariablesToDeclare.Count > 0 Then
            strParsedLine = ""
            If Preferences.preferenceTable("VariablesSeparateLines") = "-1" Then
                For Each var As Variable In _VariablesToDeclare

                    ' ReturnVariable names get only a declaration. Other variables get ": " and an
                    ' assignment, using Set and an optional default instance for object types.
                    Dim includeReturnVariableName As Boolean
                    includeReturnVariableName = Not ReturnVariableNames.Contains(var.Name)

                    strParsedLine = myPrefix & "Dim " & DeclarationMinusDim(var)
                    If includeReturnVariableName Then
                        strParsedLine += ": "
                        Dim str As String = String.Empty
                        If VB6Helper.IsObjectType(var.Type) Then
                            str = "Set " & var.Name & " = " & DefaultInstance(var)
                        Else
                            str = var.Name & " = "
                        End If
                        If _SetCursorOnLineNumber = 0 Then
                            str += "<cursor>"
                        End If
                        strParsedLine += str
                        strParsedLine = ReplaceWithVariableName(strParsedLine)
                        GetCursorPosition(strParsedLine)
                    End If
                    _insertedLines += 1
                    If strNewCode.Length > 0 Then strNewCode += vbCrLf
                    strNewCode += strParsedLine

                Next var
            Else
                For Each var As Variable In _VariablesToDeclare
                    If strParsedLine = "" Then
                        strParsedLine = DeclarationMinusDim(var)
                    Else
                        strParsedLine = strParsedLine & ", " & DeclarationMinusDim(var)
                    End If
                Next var

                strParsedLine = "Dim " & strParsedLine
                If strNewCode.Length > 0 Then strNewCode += vbCrLf
                ' A lone variable keeps its assignment on the Dim line, e.g. "Dim i As Long: i = "
                ' with the caret at the end.
                If _VariablesToDeclare.Count = 1 Then
                    Dim includeReturnVariableName As Boolean
                    includeReturnVariableName = Not ReturnVariableNames.Contains(_VariablesToDeclare.First.Name)
                    If includeReturnVariableName Then
                        strParsedLine += ": "
                        Dim str As String = String.Empty
                        If VB6Helper.IsObjectType(_VariablesToDeclare.First.Type) Then
                            str = "Set " & _VariablesToDeclare.First.Name & " = " & DefaultInstance(_VariablesToDeclare.First)
                        Else
                            str = _VariablesToDeclare.First.Name & " = "
                        End If
                        If _SetCursorOnLineNumber = 0 Then
                            str += "<cursor>"
                        End If
                        strParsedLine += str
                        strParsedLine = myPrefix & strParsedLine
                        If strParsedLine.Contains("<cursor>") Then
                            ' The newer marker takes the caret, so the backspace step would never
                            ' remove a placeholder left by an earlier marker; it is stripped here
                            ' instead.
                            strNewCode = strNewCode.Replace(Microsoft.VisualBasic.Chr(160), "")
                            _useBackSpace = False
                        End If
                        strParsedLine = ReplaceWithVariableName(strParsedLine)
                        GetCursorPosition(strParsedLine)
                        strNewCode += strParsedLine
                        _insertedLines += 1
                    Else
                        strNewCode += myPrefix & strParsedLine
                        _insertedLines += 1
                    End If
                Else
                    ' With several variables the shared Dim line comes first, then one assignment
                    ' line per variable at the same indentation.
                    strNewCode += myPrefix & strParsedLine
                    _insertedLines += 1

                    For Each var As Variable In _VariablesToDeclare
                        Dim includeReturnVariableName As Boolean
                        includeReturnVariableName = Not ReturnVariableNames.Contains(var.Name)

                        If includeReturnVariableName Then
                            Dim str As String = String.Empty
                            If VB6Helper.IsObjectType(var.Type) Then
                                str = myPrefix & "Set " & var.Name & " = " & DefaultInstance(var)
                            Else
                                str = myPrefix & var.Name & " = "
                            End If
                            ' Only the first assignment line gets the marker and runs through
                            ' ReplaceWithVariableName and GetCursorPosition.
                            If _SetCursorOnLineNumber = 0 Then
                                str += "<cursor>"
                                strNewCode = strNewCode.Replace(Microsoft.VisualBasic.Chr(160), "")
                                _useBackSpace = False
                                str = ReplaceWithVariableName(str)
                                GetCursorPosition(str)
                            End If
                            strNewCode += vbCrLf + str
                            _insertedLines += 1
                        End If
                    Next var
                End If


            End If
        End If


        strParsedLine = String.Empty
        ' A single-line block is spliced in at the cursor. For "x = foo" with the cursor at column
        ' 5, the left part is "x = " and the right part is "foo".
        If _CodeBlock.Count = 1 Then
            Dim CodeBlockLeft As String = String.Empty
            Dim CodeBlockRight As String = String.Empty
            If Not String.IsNullOrEmpty(_CurrentCodeLine) Then
                If _CurrentPositionInLine > 1 Then
                    CodeBlockLeft = _CurrentCodeLine.Substring(0, _CurrentPositionInLine - 1)
                    If CodeBlockLeft.EndsWith(":") Then
                        CodeBlockLeft += " "
                    End If
                End If

                ' A right column past the end of the line, such as just after the last character,
                ' keeps nothing on the right.
                If _CurrentPositionInLineRight <= _CurrentCodeLine.Length Then
                    CodeBlockRight = _CurrentCodeLine.Substring(_CurrentPositionInLineRight - 1).TrimEnd
                End If
            End If

            strParsedLine = CodeBlockLeft & _CodeBlock(0) & CodeBlockRight
            strParsedLine = strParsedLine.Replace(vbTab, Space(AppSettings.TabWidth))

            If strParsedLine.Contains("<cursor>") Then
                strNewCode = strNewCode.Replace(Microsoft.VisualBasic.Chr(160), "")
                _useBackSpace = False
            End If
            strParsedLine = ReplaceWithVariableName(strParsedLine)
            GetCursorPosition(strParsedLine)

            _insertedLines += 1
            If strNewCode.Length > 0 Then strNewCode += vbCrLf
            strNewCode += strParsedLine


            'Cursor in leere Zeile platzieren und unnötige Zeilenenden einfügen
            If _CurrentCodeLine.Trim.Length = 0 AndAlso Not NoNewLine Then
                strNewCode += vbCrLf + Space(strParsedLine.Length - strParsedLine.TrimStart.Length)
            End If
        ElseIf _CodeBlock.Count > 0 Then
            ' Each line of a multi-line block gets the current indentation; block lines that start
            ' with a tab become one level deeper. The text around the cursor is not kept.
            For Each strCode As String In _CodeBlock
                If strNewCode.Length > 0 Then strNewCode += vbCrLf
                strParsedLine = myPrefix & strCode
                strParsedLine = strParsedLine.Replace(vbTab, Space(AppSettings.TabWidth))

                If strParsedLine.Contains("<cursor>") Then
                    strNewCode = strNewCode.Replace(Microsoft.VisualBasic.Chr(160), "")
                    _useBackSpace = False
                End If
                strParsedLine = ReplaceWithVariableName(strParsedLine)
                GetCursorPosition(strParsedLine)
                strNewCode += strParsedLine

                _insertedLines += 1
            Next

            If Not NoNewLine Then
                strNewCode += vbCrLf + Space(strParsedLine.Length - strParsedLine.TrimStart.Length)
            End If
        End If

        ' If the current line lies beyond the module's end, an empty line is added first so
        ' ReplaceLine has a line to replace.
        If _CurrentLineNumber > _CurrentCodeModule.CountOfLines Then
            _CurrentCodeModule.InsertLines(_CurrentLineNumber, "")
        End If
        _CurrentCodeModule.ReplaceLine(_CurrentLineNumber, strNewCode)

        SetCursorPosition(_SetCursorOnLineNumber, _SetPositionInLine)

        If _useBackSpace Then
            ' Removes the character just left of the caret, which is the placeholder. For "x = "
            ' plus the placeholder, the marker column was 6, index 4 is removed, and the caret
            ' moves to column 5, right after the space.
            _CurrentCodeModule.ReplaceLine(_SetCursorOnLineNumber, _CurrentCodeModule.Lines(_SetCursorOnLineNumber, 1).Remove(_SetPositionInLine - 2, 1))
            SetCursorPosition(_SetCursorOnLineNumber, _SetPositionInLine - 1)
        End If
    End Sub

    ''' <summary>
    ''' Inside a With block, drops the With variable before a member access. With the variable "wb",
    ''' "Set ws = wb.Sheets(1)" becomes "Set ws = .Sheets(1)". The leading word boundary leaves
    ''' "xwb." unchanged.
    ''' </summary>
    Private Function ReplaceWithVariableName(ByVal code As String) As String
        If CurrentModule.HasCurrentLine Then
            If Not String.IsNullOrEmpty(fenrodex.CodeContext.CurrentLine.WithVariableName) Then
                Dim Search As String = "\b" + System.Text.RegularExpressions.Regex.Escape(fenrodex.CodeContext.CurrentLine.WithVariableName) + "\.\b"
                code = System.Text.RegularExpressions.Regex.Replace(code, Search, ".")
            End If
        End If

        Return code
    End Function

    ''' <summary>
    ''' Gives "name As Type", with "()" after array names, e.g. "arr() As Long"; an empty type
    ''' becomes Variant.
    ''' </summary>
    Private Function DeclarationMinusDim(ByVal var As Variable) As String
        Dim strAsType As String

        strAsType = var.Type

        'String.Empty wenn der Type als Metadaten
        If String.IsNullOrEmpty(strAsType) Then
            strAsType = "Variant"
        End If

        Dim arraySuffix As String = IIf(var.IsArray = True, "()", "")

        Return var.Name & arraySuffix & " As " & strAsType
    End Function
    ''' <summary>
    ''' Text after "Set x = ". When the preference is "-1", it is the Helper.DefaultInstances entry
    ''' for the variable's type; otherwise it is empty, so the user completes the assignment.
    ''' </summary>
    Private Function DefaultInstance(ByVal var As Variable) As String
        DefaultInstance = String.Empty
        If Preferences.GetPreferenceValue("UseDefaultInstanceWithSet") = "-1" Then
            If Helper.DefaultInstances.ContainsKey(var.Type) Then
                DefaultInstance = Helper.DefaultInstances(var.Type)
            End If
        End If
    End Function

    ''' <summary>
    ''' Changes the line by reference. Outside comment lines, runs of two or more spaces after the
    ''' indentation shrink to one. A marker in any letter case is then recorded as line and column
    ''' and removed. Until any marker is seen, lines without one only reset the fallback column.
    ''' </summary>
    Private Sub GetCursorPosition(ByRef codeLine As String)

        If Not codeLine.TrimStart.StartsWith("'") Then
            Dim mySpace As String = Space(codeLine.Length - codeLine.TrimStart.Length)
            codeLine = mySpace + System.Text.RegularExpressions.Regex.Replace(codeLine.Substring(mySpace.Length), "[ ]{2,}", " ")
        End If
        If codeLine.ToLower.Contains("<cursor>") Then
            _isCursorPositioningMissing = False
            If codeLine.EndsWith(" <cursor>") Then
                _useBackSpace = True
                ' The space before the marker is followed by a non-breaking space (Chr 160), so
                ' the ordinary space is never the last character. After the cursor is placed,
                ' Execute deletes this placeholder as one backspace would, leaving the cursor just
                ' after the space.
                codeLine = codeLine.Replace(" <cursor>", " " & Microsoft.VisualBasic.Chr(160) & "<cursor>")
            Else
                _useBackSpace = False
            End If


            _SetCursorOnLineNumber = _CurrentLineNumber + _insertedLines
            ' IndexOf is 0-based and columns are 1-based. In "foo(<cursor>)" the marker at index 4
            ' gives column 5, just after "(".
            _SetPositionInLine = codeLine.IndexOf("<cursor>", StringComparison.OrdinalIgnoreCase) + 1

            codeLine = System.Text.RegularExpressions.Regex.Replace(codeLine, "<cursor>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ElseIf _isCursorPositioningMissing Then
            _SetPositionInLine = GetBetterCursorPlacement(codeLine)

        End If
    End Sub
    Private Sub SetCursorPosition(ByVal lineNumber As Integer, ByVal positionInLine As Integer)
        'Cursor reposition
        If _isCursorPositioningMissing Then
            lineNumber = CodeContext.CurrentLine.LineNumber + _insertedLines
            If _CodeBlock.Count = 1 Then
                lineNumber -= 1
                positionInLine = _SetPositionInLine
            Else
                positionInLine = fenrodex.CodeContext.CursorPosition.Position
            End If
        End If
        If lineNumber > 0 AndAlso positionInLine > 0 Then
            _ActiveCodePane.SetSelection(lineNumber, positionInLine, lineNumber, positionInLine)
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when a line was inserted; Execute then moves _CurrentLineNumber down to
    ''' stay on the same code.
    ''' </summary>
    Private Function InsertCodeAtLineNumber(ByVal strCode As String, ByVal lineNumber As Integer) As Boolean

        If _CurrentCodeModule Is Nothing Then
            Return False ' unsere Objektvariable enthält keinen Wert
        End If

        If lineNumber > 0 Then
            _CurrentCodeModule.InsertLines(lineNumber, strCode)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Without a current line every field keeps its default, and Execute writes nothing. With
    ''' neither a cursor position nor a selection, both columns stay 0.
    ''' </summary>
    Public Sub New()
        If CodeContext.HasCurrentModule AndAlso CurrentModule.HasCurrentLine Then
            _CurrentCodeLine = fenrodex.CodeContext.CurrentLine.Text
            _CurrentLineNumber = fenrodex.CodeContext.CurrentLine.LineNumber

            If fenrodex.CodeContext.CurrentLine.HasCursorPosition Then
                _CurrentPositionInLine = fenrodex.CodeContext.CursorPosition.Position
                _CurrentPositionInLineRight = _CurrentPositionInLine
            ElseIf fenrodex.CodeContext.CurrentLine.HasSelectedString Then
                _CurrentPositionInLine = fenrodex.CodeContext.SelectedString.StartColumn
                _CurrentPositionInLineRight = fenrodex.CodeContext.SelectedString.EndColumn
            End If

            _ActiveCodePane = Connect.CurrentVBE.ActiveCodePane
            If Not _ActiveCodePane Is Nothing Then
                _CurrentCodeModule = _ActiveCodePane.CodeModule
            End If
        End If
    End Sub

    ''' <summary>
    ''' Patterns are tried in list order and the first match wins. The column is the index plus the
    ''' pattern length, which places the caret before the pattern's last character. "Foo(,)" gives
    ''' column 5, between "(" and ",".
    ''' </summary>
    Private Function GetBetterCursorPlacement(ByVal codeLine As String) As Integer
        Dim pos As Integer = 0
        For Each situation As String In New List(Of String) From {":=,", ":= ,", ":=)", ":= )", "(,", "( ,", ",,", ", ,", ",)", ", )", ": =", "()", "( )"}
            Dim i As Integer = codeLine.IndexOf(situation)
            If i > -1 Then
                pos = i + situation.Length
                Exit For
            End If
        Next

        ' A line starting with "=" gets the column of the "=" itself: "  = x" gives column 3.
        If pos = 0 AndAlso codeLine.TrimStart.StartsWith("=") Then
            pos = codeLine.IndexOf("=") + 1
        End If

        If pos = 0 Then pos = codeLine.Length + 1
        Return pos
    End Function
End Class
