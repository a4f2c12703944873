' Edits the active VBE code pane in three ways: inserting text at a line or over the selection,
' inserting a block of lines at the caret with indentation and caret placement, and adding or
' removing a leading apostrophe on each selected line. Both InsertCode overloads do nothing unless
' HasCurrentModule is set. Before editing, they execute the Reset control of the Run command bar,
' ignoring any error, and process pending window messages. The array overload gets the caret line,
' its number and its column through CurrentCodeLine. CommentBlock and UnCommentBlock share one
' selection rule: a selection ending at column 1 of a later line leaves that line out, and the
' selection is set again afterwards.
Imports fenrodex.CodeContext.CodeContext

Public Class Code

	''' <summary>
	''' With a positive lineNumber, strCode is inserted as new lines before that line. Otherwise
	''' strCode replaces the current selection, keeping the text left of the selection start and
	''' right of the selection end.
	''' </summary>
	Friend Shared Sub InsertCode(strCode As String, lineNumber As Integer)
		If Not HasCurrentModule Then Exit Sub
		Dim currentPane As VBIDE.CodePane = Connect.CurrentVBE.ActiveCodePane
                If currentPane IsNot Nothing Then
                    ' A missing command bar or control raises an error that is skipped here, so
                    ' the edit still goes ahead.
                    On Error Resume Next
                    Connect.CurrentVBE.CommandBars.Item("Run").Controls.Item("Reset").Execute()
                    System.Windows.Forms.Application.DoEvents()
                    On Error GoTo 0
                    
                    If lineNumber > 0 Then
				    currentPane.CodeModule.InsertLines(lineNumber, strCode)
			    Else
                        Dim objCodeModule As VBIDE.CodeModule
                        Dim activePane As VBIDE.CodePane = Connect.CurrentVBE.ActiveCodePane
                        objCodeModule = activePane.CodeModule
                        Dim startLine As Integer, startColumn As Integer, endLine As Integer, endColumn As Integer
                        activePane.GetSelection(startLine, startColumn, endLine, endColumn)
                        ' Columns are 1-based. On the line "    abcdefgh" with columns 5 to 9
                        ' selected, textBefore is "    " and textAfter is "efgh", so only "abcd"
                        ' is replaced.
                        Dim textBefore As String = objCodeModule.Lines(startLine, 1).Substring(0, startColumn - 1)
                        Dim textAfter As String = objCodeModule.Lines(endLine, 1).Substring(endColumn - 1)
                        ' A selection ending at column 1 of a later line covers none of that line,
                        ' so the line is left out and no text after the selection is kept.
                        If (endLine > startLine) And (endColumn = 1) Then
                            endLine = endLine - 1
                            textAfter = ""
                        End If
                        strCode = textBefore & strCode & textAfter
                        ' Every touched line is deleted and the merged text goes back as one block
                        ' at startLine.
                        objCodeModule.DeleteLines(startLine, endLine - startLine + 1)
                        objCodeModule.InsertLines(startLine, strCode)
                End If
                End If
	End Sub

    ''' <summary>
    ''' The elements of strCodeLines are joined with no separator, so each element must carry its
    ''' own line break. cursorPosition is a column inside the inserted text, and -1 means no column
    ''' was given. cursorOnLine is added to the caret's line. useBackspace sends one Backspace
    ''' keystroke after the caret is placed.
    ''' </summary>
    Friend Shared Sub InsertCode(strCodeLines() As String, Optional cursorPosition As Integer = -1, Optional useNewLine As Boolean = True, Optional useBackspace As Boolean = False, Optional useCurrentIndent As Boolean = True, Optional cursorOnLine As Integer = 0, Optional replaceCurrentLine As Boolean = False)
        If Not HasCurrentModule Then Exit Sub
        Dim currentPane As VBIDE.CodePane = Connect.CurrentVBE.ActiveCodePane
        Dim textPosition As Integer, intIndentation As Integer, line As Integer
        If currentPane IsNot Nothing Then
            On Error Resume Next
            Connect.CurrentVBE.CommandBars.Item("Run").Controls.Item("Reset").Execute()
            System.Windows.Forms.Application.DoEvents()
            On Error GoTo 0
            Dim strCurrentLine As String, strText As String
            ' With fAtStartSelection True, line and textPosition come from the selection start.
            ' intIndentation counts the leading whitespace characters of the line text.
            strCurrentLine = CurrentCodeLine(line, textPosition, True)
            intIndentation = strCurrentLine.Length - strCurrentLine.TrimStart.Length
            With currentPane
                If replaceCurrentLine = True Then
                    .CodeModule.DeleteLines(line, 1)
                    ' Stepping back one line makes each branch's later increment insert where the
                    ' deleted line was.
                    line -= 1
                End If
                For i = 0 To strCodeLines.Length - 1
                    ' Elements ending in a colon followed by a line break are left unindented.
                    If Not strCodeLines(i).EndsWith(":" & vbNewLine) And useCurrentIndent = True Then strCodeLines(i) = Space(intIndentation) & strCodeLines(i)
                Next i
                strText = String.Join("", strCodeLines)
                ' There are three cases. A non-blank line gets the text on a new line below it, or
                ' spliced in at the caret when useNewLine is False. A blank line is overwritten.
                If strCurrentLine.Trim.Length > 0 And useNewLine = True Then
                    line += 1
                    .CodeModule.InsertLines(line, strText)
                ElseIf strCurrentLine.Trim.Length > 0 And useNewLine = False Then
                    If replaceCurrentLine = True Then
                        line += 1
                        .CodeModule.InsertLines(line, strText)
                    Else
                        ' textPosition is 1-based, so index textPosition - 2 is the character left
                        ' of the caret and textPosition - 1 the one right of it. An added space
                        ' moves the caret one column right.
                        If textPosition > 1 AndAlso strCurrentLine.Substring(textPosition - 2, 1) <> " " Then
                            strText = " " & strText
                            cursorPosition += 1
                        End If
                        ' A space is added only where the neighbouring character is not one
                        ' already. With the caret past the line's end, no trailing space is added.
                        If textPosition <= strCurrentLine.Length AndAlso strCurrentLine.Substring(textPosition - 1, 1) <> " " Then strText = strText & " "
                        strText = strCurrentLine.Substring(0, textPosition - 1) & strText & strCurrentLine.Substring(textPosition - 1)
                        ' textPosition already includes the indentation, so clearing
                        ' intIndentation stops the caret step below from adding it twice. Example:
                        ' "x=y" with the caret at column 3 and "foo" with cursorPosition 4 gives
                        ' "x= foo y", and cursorPosition becomes 4 + 1 + 2 = 7, just after "foo".
                        intIndentation = 0
                        cursorPosition += textPosition - 1
                        .CodeModule.ReplaceLine(line, strText)
                    End If
                Else
                    ' ReplaceLine needs an existing line, so a caret past the last line first gets
                    ' an empty one, as does the place of a deleted current line.
                    If replaceCurrentLine = True Then line += 1 : .CodeModule.InsertLines(line, "")
                    If line > .CodeModule.CountOfLines Then .CodeModule.InsertLines(line, "")
                    .CodeModule.ReplaceLine(line, strText)
                End If
                If cursorPosition <> -1 Then
                    If useCurrentIndent = True Then cursorPosition += intIndentation
                    line += cursorOnLine
                Else
                    cursorPosition = 1
                    line += 1
                End If
                .SetSelection(line, cursorPosition, line, cursorPosition)
                ' SendWait returns only after the keystroke has been processed.
                If useBackspace = True Then System.Windows.Forms.SendKeys.SendWait("{BS}")
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns one line of the active pane and passes a line and column out through ByRef. With
    ''' fAtStartSelection, the position is the selection start and the text comes from the end line.
    ''' Otherwise the position is the selection end and the text comes from the start line. For a
    ''' bare caret both refer to the same line. On any error the result is Nothing, and the ByRef
    ''' values keep whatever they held.
    ''' </summary>
    Friend Shared Function CurrentCodeLine(ByRef rintLine As Integer, Optional ByRef rintCol As Integer = Nothing, Optional fAtStartSelection As Boolean = False) As String
        On Error GoTo PROC_ERR
        Dim s As String, cp As VBIDE.CodePane
        Dim startLine As Integer, startColumn As Integer, endLine As Integer, endColumn As Integer
        cp = Connect.CurrentVBE.ActiveCodePane
        cp.GetSelection(startLine, startColumn, endLine, endColumn)
        If fAtStartSelection = True Then
            rintLine = startLine
            rintCol = startColumn
            s = cp.CodeModule.Lines(endLine, 1)
        Else
            rintLine = endLine
            rintCol = endColumn
            s = cp.CodeModule.Lines(startLine, 1)
        End If
        cp = Nothing
PROC_EXIT:
        CurrentCodeLine = s
        Exit Function
PROC_ERR:
        Resume PROC_EXIT
    End Function

	''' <summary>
	''' Puts an apostrophe before each selected line, or before the caret line, then sets a
	''' selection over the edited lines again. Any error ends the sub silently.
	''' </summary>
	Friend Shared Sub CommentBlock()
		On Error GoTo PROC_ERR
		
		Dim pane As VBIDE.CodePane
		Dim [module] As VBIDE.CodeModule
		Dim topLine As Integer
		Dim topCol As Integer
		Dim botLine As Integer
		Dim botCol As Integer
		Dim modifyLastLine As Boolean
		Dim isBareCaret As Boolean
		Dim text As String
		Dim lines As Object
		Dim i As Integer
		
		pane = Connect.CurrentVBE.ActiveCodePane
		pane.Window.SetFocus()
		
		pane.GetSelection(topLine, topCol, botLine, botCol)
		
		If (botLine > topLine) And (botCol = 1) Then
			modifyLastLine = True
			botLine = botLine - 1
		End If
		
		' A bare caret is a single line with equal columns.
		isBareCaret = (botLine = topLine) And (topCol = botCol)
		
		[module] = pane.CodeModule
		text = [module].Lines(topLine, botLine - topLine + 1)
		
		' A one-element array makes sure a single empty line still gets its apostrophe.
		If Len(text) = 0 Then
			lines = New String() {""}
		Else
			lines = Split(text, vbNewLine)
		End If
		
		For i = 0 To UBound(lines)
			lines(i) = "'" & lines(i)
		Next 
		
		' A caret below the last line has no line to replace, so an empty one is added first.
		If botLine > [module].CountOfLines Then [module].InsertLines(botLine, "")
		
		For i = topLine To botLine
			[module].ReplaceLine(i, lines(i - topLine))
		Next 
		
		[module] = Nothing
		
		' adjust the selections to account for the characters added to the beginning of
		' each line
		If modifyLastLine Then
			botLine = botLine + 1
		Else
			botCol = botCol + 1
		End If
		
		' Resetting the end column keeps a bare caret from turning into a one-character selection.
		If isBareCaret Then botCol = topCol
		
		pane.SetSelection(topLine, topCol, botLine, botCol)
		pane = Nothing
		
PROC_EXIT: 
		Exit Sub
PROC_ERR: 
		Resume PROC_EXIT
	End Sub
	
	''' <summary>
	''' Removes the first apostrophe from each selected line whose first non-blank character is an
	''' apostrophe, and leaves other lines as they are. Lines are written back only if at least one
	''' apostrophe was removed. Any error ends the sub silently.
	''' </summary>
	Friend Shared Sub UnCommentBlock()
		On Error GoTo PROC_ERR
		
		Dim pane As VBIDE.CodePane
		Dim [module] As VBIDE.CodeModule
		Dim botLine As Integer
		Dim botCol As Integer
		Dim topCol As Integer
		Dim topLine As Integer
		Dim modifyLastLine As Boolean
		Dim isBareCaret As Boolean
		Dim text As String
		Dim lines As Object
		Dim i As Integer
		Dim line As String
		Dim nCommentCharsRemoved As Integer
		
		pane = Connect.CurrentVBE.ActiveCodePane
		pane.Window.SetFocus()
		
		pane.GetSelection(topLine, topCol, botLine, botCol)
		
		If (botLine > topLine) And (botCol = 1) Then
			modifyLastLine = True
			botLine = botLine - 1
		End If
		
		isBareCaret = (botLine = topLine) And (topCol = botCol)
		
		[module] = pane.CodeModule
		text = [module].Lines(topLine, botLine - topLine + 1)
		
		If Len(text) = 0 Then
			lines = New String() {""}
		Else
			lines = Split(text, vbNewLine)
		End If
		
		For i = 0 To UBound(lines)
			line = lines(i)
			
			If InStr(1, LTrim(line), "'") = 1 Then
				lines(i) = Replace(line, "'", "", 1, 1) ' only replace the first quote
				nCommentCharsRemoved = nCommentCharsRemoved + 1
				
				' Only the end column of the last selected line moves. When that line was left
				' out, the selection ends at column 1 of the next line, which is unaffected.
				If (i = UBound(lines)) And (Not modifyLastLine) Then
					botCol = botCol - 1
				End If
			End If
		Next 
		
		If nCommentCharsRemoved > 0 Then
			For i = topLine To botLine
				[module].ReplaceLine(i, lines(i - topLine))
			Next 
		End If
		
		[module] = Nothing
		
		' adjust the selections to account for the characters removed from the beginning of
		' each line
		If modifyLastLine Then botLine = botLine + 1
		
		If isBareCaret Then botCol = topCol
		
		pane.SetSelection(topLine, topCol, botLine, botCol)
		pane = Nothing
		
PROC_EXIT: 
		Exit Sub
PROC_ERR: 
		Resume PROC_EXIT
	End Sub
End Class
