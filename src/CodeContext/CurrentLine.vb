' Tracks the single code line under the caret in the active VBIDE code module and classifies it
' for the rest of the add-in. Initialize must run first: it clears all state, takes the line
' number from a selection that starts and ends on one line, caches that line's text and calls
' GetLinePosition, which sets the position properties. Text and Procedure are loaded lazily and
' cached until the next Initialize, and the line tests below all read that cached Text.
' ReplaceLine writes new code at the line and moves the caret to a marked spot.
Imports System.Text.RegularExpressions
Imports VBIDE

Namespace CodeContext
Friend Module CurrentLine
#Region "Properties"

#Region "Position"

    ''' <summary>
    ''' These position results stay at their NA or empty defaults until GetLinePosition sets them,
    ''' and Initialize puts all five back to those defaults.
    ''' </summary>
    Friend Property PositionInModule As cpimCursorPositionInModule = cpimCursorPositionInModule.cpimNA
    Friend Property PositionInModuleDeclarationSection As cpimdsCursorPositionInModuleDeclarationSection = cpimdsCursorPositionInModuleDeclarationSection.cpimdsNA
    Friend Property PositionInProcedure As cpipCursorPositionInProcedure = cpipCursorPositionInProcedure.cpipNA
    ''' <summary>
    ''' Holds the variable of the innermost With block enclosing the line, or stays empty when the
    ''' line is in none.
    ''' </summary>
    Friend Property WithVariableName As String = ""
    Friend Property CursorPositionLastModuleDeclarationLine As Boolean = False

#End Region

    ''' <summary>
    ''' Nothing means the text has not been read yet; the Text getter fills it from the code module
    ''' on first use.
    ''' </summary>
    Private _strText As String = Nothing
    ''' <summary>
    ''' Zero means no single line is current, as after Initialize with a multi-line selection, and
    ''' Text then stays Nothing.
    ''' </summary>
    Private _lineNumber As Integer = 0
    Private _strModuleText As String = Nothing
    ''' <summary>
    ''' Built once by the Procedure getter and kept until Initialize clears it.
    ''' </summary>
    Private _procedure As CurrentProcedure = Nothing

    Friend Property Text As String
        Get
            If _strText Is Nothing Then
                If CurrentCodeModule.CountOfLines > 0 AndAlso LineNumber > 0 Then
                    _strText = CurrentCodeModule.Lines(LineNumber, 1)
                End If
            End If
            Return _strText
        End Get
        Set(value As String)
            _strText = value
        End Set
    End Property

    Friend Property LineNumber As Integer
        Get
            Return _lineNumber
        End Get
        Set(value As Integer)
            _lineNumber = value
        End Set
    End Property

    Friend ReadOnly Property IsComment As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                ' Only a leading apostrophe or REM followed by a space counts, so a bare Rem
                ' without a following space, or code before the comment, gives False.
                result = (Text.Trim.StartsWith("'") OrElse
                          Text.TrimStart.ToUpper.StartsWith("REM "))
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property HasSingleWord_ScopeConst As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                Dim strText As String = Text.Trim
                ' The whole trimmed line must be one scope keyword, compared case-insensitively,
                ' so "Private x" gives False.
                result = (strText.Equals("Private", StringComparison.InvariantCultureIgnoreCase) OrElse
                          strText.Equals("Public", StringComparison.InvariantCultureIgnoreCase) OrElse
                          strText.Equals("Global", StringComparison.InvariantCultureIgnoreCase) OrElse
                          strText.Equals("Friend", StringComparison.InvariantCultureIgnoreCase))
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property HasSingleWord_ScopeVar As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                result = (HasSingleWord_ScopeConst OrElse
                          Text.Trim.Equals("Static", StringComparison.InvariantCultureIgnoreCase))
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property HasSingleWord_ScopeProcedure As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                ' The two-word forms match only with exactly one space between the words, so
                ' "Public  Static" does not match.
                result = (HasSingleWord_ScopeVar OrElse
                          Text.Trim.Equals("Public Static", StringComparison.InvariantCultureIgnoreCase) OrElse
                          Text.Trim.Equals("Private Static", StringComparison.InvariantCultureIgnoreCase) OrElse
                          Text.Trim.Equals("Friend Static", StringComparison.InvariantCultureIgnoreCase))
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property LineContainsComment As Boolean
        Get
            Return TextContainsComment(Text)
        End Get
    End Property

    Friend ReadOnly Property IsPartOfSplittedLine As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                ' A trailing " _" counts only when the line has no comment, so " _" standing after
                ' an apostrophe is not taken as a continuation marker.
                If Text.TrimEnd.EndsWith(" _") AndAlso
                   Not TextContainsComment(Text) Then
                    result = True
                Else
                    If CurrentCodeModule.CountOfLines > 0 AndAlso
                       LineNumber > 1 Then
                        Dim prevline As String = CurrentCodeModule.Lines(LineNumber - 1, 1)
                        If prevline.TrimEnd.EndsWith(" _") AndAlso
                           Not TextContainsComment(prevline) Then
                            result = True
                        End If
                    End If
                End If
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Matches a keyword at the start of already left-trimmed text, case-insensitively, either
    ''' followed by a space or as the whole text. Example: "dim x" and "Dim" both match "Dim", while
    ''' "Dimension" does not.
    ''' </summary>
    Private Function StartDeclareWithOrWithoutSpace(strDeclare As String, strTextTrimStart As String) As Boolean
        Dim str As String
        Dim strText = strTextTrimStart.ToLower
        str = strDeclare.ToLower
        Return (strText.StartsWith(str & " ") Or ((strText.StartsWith(str) And strTextTrimStart.Length = strDeclare.Length)))
    End Function

    Friend ReadOnly Property IsVariableDeclarationLine As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                Dim strText = Text.TrimStart
                result = (StartDeclareWithOrWithoutSpace("Dim", strText) OrElse
                          StartDeclareWithOrWithoutSpace("Static", strText) OrElse
                          StartDeclareWithOrWithoutSpace("Global", strText) OrElse
                          StartDeclareWithOrWithoutSpace("Private", strText) OrElse
                          StartDeclareWithOrWithoutSpace("Public", strText))
                If result Then
                    ' A second word of Static excludes the line, so "Private Static Function F()"
                    ' is not a variable declaration while "Private x As Long" is.
                    If strText.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries).Count > 1 Then
                        result = Not strText.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)(1).Equals("Static", StringComparison.InvariantCultureIgnoreCase)
                    End If
                End If
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property IsProcedureDeclarationLine As Boolean
        Get
            ' True only when the whole trimmed line is one bare scope word, Static, or Public,
            ' Private or Friend followed by Static; any further text on the line gives False.
            Return HasSingleWord_ScopeProcedure
        End Get
    End Property

    Friend ReadOnly Property IsConstantDeclarationLine As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                Dim strText = Text.TrimStart
                ' A bare Global, Private or Public line also counts, but a bare Friend line does
                ' not; the same second-word Static rule as for variables is applied afterwards.
                result = (StartDeclareWithOrWithoutSpace("Const", strText) OrElse
                        StartDeclareWithOrWithoutSpace("Global Const", strText) OrElse
                        StartDeclareWithOrWithoutSpace("Private Const", strText) OrElse
                        StartDeclareWithOrWithoutSpace("Public Const", strText) OrElse
                        Text.Trim.Equals("Global", StringComparison.OrdinalIgnoreCase) OrElse
                        Text.Trim.Equals("Private", StringComparison.OrdinalIgnoreCase) OrElse
                        Text.Trim.Equals("Public", StringComparison.OrdinalIgnoreCase))
                If result Then
                    If strText.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries).Count > 1 Then
                        result = Not strText.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)(1).Equals("Static", StringComparison.InvariantCultureIgnoreCase)
                    End If
                End If
            End If
            Return result
        End Get
    End Property

#End Region

#Region "Functions"

    Friend ReadOnly Property IsNewLine As Boolean
        Get
            Dim result As Boolean = False
            If Text IsNot Nothing Then
                ' AndAlso binds tighter than OrElse, so the result is True for a blank line that
                ' is not a continuation, or for a line with no comment that ends in ":" or has the
                ' caret after Then. Example: "If a Then" with the caret after Then gives True,
                ' while "x = 1 ' see:" gives False because of its comment.
                If (HasOnlySpaces AndAlso Not IsPartOfSplittedLine) OrElse
                   Not (LineContainsComment OrElse
                        Not Text.Trim.EndsWith(":") AndAlso
                        Not CursorPosition.CursorPositionInProcedureLine = cpiplCursorPositionInProcedureLine.cpiplAfterThen) Then
                    result = True
                End If
            End If
            Return result
        End Get
    End Property

    Friend ReadOnly Property HasOnlySpaces As Boolean
        Get
            ' The value -1 stands for Nothing text, so a missing line is never reported as blank.
            Dim result As Integer = -1
            If Text IsNot Nothing Then
                result = Text.Trim.Length
            End If
            Return result = 0
        End Get
    End Property

    Friend ReadOnly Property Procedure As CurrentProcedure
        Get
            ' An empty procedure name leaves _procedure Nothing, so for a line outside any
            ' procedure the lookup is repeated on each access.
            If _procedure Is Nothing Then
                If fenrodex.CodeContext.HasCurrentModule Then
                    Dim strName As String
                    Dim ptype As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
                    Dim currentProc As CurrentModule.Proc
                    currentProc = CurrentModule.ProcOfLine(LineNumber)
                    strName = currentProc.Name
                    If Not String.IsNullOrEmpty(currentProc.Name) Then
                        ptype = currentProc.Kind
                        Dim procStartLine As Integer = CurrentCodeModule.ProcBodyLine(strName, ptype)
                        ' The count from ProcCountLines is reduced by the gap between
                        ' ProcStartLine and ProcBodyLine, so the text begins at the body line.
                        ' Example: start 10, body 12 and 8 lines give 6 lines, 12 to 17, and
                        ' ProcBodyEndLine 17.
                        Dim procLineCount As Integer = CurrentCodeModule.ProcCountLines(strName, ptype) - (procStartLine - CurrentCodeModule.ProcStartLine(strName, ptype))
                        _procedure = New CurrentProcedure(CurrentCodeModule.Lines(procStartLine, procLineCount), currentProc)
                        _procedure.ProcBodyStartLine = procStartLine
                        _procedure.ProcBodyEndLine = procStartLine + procLineCount - 1
                    End If
                End If
            End If
            Return _procedure
        End Get
    End Property

    ''' <param name="newLine">Set "<cursor>" in the line where the cursor should be positionned after the Replace
    '''                       (LineNumber += number-of-linefeeds before the Replace position
    '''                        according to the character after the replace position)
    ''' </param>
    Friend Sub ReplaceLine(newLine As String)
        If newLine IsNot Nothing Then
            Dim cursor As Integer = -1
            Dim cursorlineFound As Boolean = False
            Dim cursorLineNumber As Integer = LineNumber
            Dim strLines As String() = newLine.Split({vbCrLf}, StringSplitOptions.None)
            ' Only the first line holding the marker fixes the caret: its column is the zero-based
            ' index plus one and its line is LineNumber plus that line's index, and Replace then
            ' removes every marker from the text. Example: "If a Then" & vbCrLf & "    <cursor>"
            ' puts the caret on LineNumber + 1, column 5.
            For line As Integer = 0 To strLines.Length - 1
                cursor = strLines(line).IndexOf("<cursor>")
                If cursor > -1 Then
                    newLine = newLine.Replace("<cursor>", "")
                    cursor += 1
                    cursorLineNumber += line
                    cursorlineFound = True
                    Exit For
                End If
            Next
            ' On a blank line the new code is inserted above it instead of overwriting it; without
            ' a marker the caret goes to that blank line, now below the inserted lines, after its
            ' whitespace, since Text still holds the old blank text.
            If HasOnlySpaces Then
                CurrentCodeModule.InsertLines(LineNumber, newLine)
                If Not cursorlineFound Then
                    cursor = Text.Length + 1
                    cursorLineNumber += strLines.Length
                End If
            Else
                CurrentCodeModule.ReplaceLine(LineNumber, newLine)
            End If
            ' A replacement without a marker leaves cursor at -1 from the last IndexOf, so the
            ' caret falls back to column 1 of the current line.
            If cursor < 1 Then
                cursor = 1
            End If
            ' Equal start and end positions give an empty selection, which is a plain caret.
            CurrentCodePane.SetSelection(cursorLineNumber, cursor, cursorLineNumber, cursor)
            CurrentCodePane.Window.SetFocus()
        End If
    End Sub

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Must run before the properties are read; everything is reset first, so a line or procedure
    ''' from an earlier call is not carried into the new context.
    ''' </summary>
    Friend Sub Initialize()
        PositionInModule = cpimCursorPositionInModule.cpimNA
        PositionInModuleDeclarationSection = cpimdsCursorPositionInModuleDeclarationSection.cpimdsNA
        PositionInProcedure = cpipCursorPositionInProcedure.cpipNA
        WithVariableName = ""
        CursorPositionLastModuleDeclarationLine = False
        _lineNumber = 0
        _strText = Nothing
        _strModuleText = CurrentModule.Text
        _procedure = Nothing
        If HasCurrentModule AndAlso
           CurrentModule.Text IsNot Nothing Then
            ' A selection spanning several lines leaves LineNumber at 0, so no line is current and
            ' the position properties stay at NA.
            If CurrentModule.SelectedArea.StartLine = CurrentModule.SelectedArea.EndLine Then
                _lineNumber = CurrentModule.SelectedArea.StartLine
                If _lineNumber > 0 Then
                    _strText = CurrentCodeModule.Lines(_lineNumber, 1)
                    GetLinePosition()
                End If
            End If
        End If
    End Sub

#End Region

#Region "Init-Functions"

    Friend ReadOnly Property HasCursorPosition As Boolean
        Get
            Return CursorPosition.Position > 0
        End Get
    End Property

    Friend ReadOnly Property HasSelectedString As Boolean
        Get
            ' Only the columns are compared, so a multi-line selection whose end column lies left
            ' of its start column reports False.
            Return CurrentModule.SelectedArea.EndColumn > CurrentModule.SelectedArea.StartColumn
        End Get
    End Property

    Private Function TextContainsComment(line As String) As Boolean
        Dim result As Boolean = False
        If line IsNot Nothing Then
            Dim strline As String = line.Trim
            If strline.Length = 0 Then
                result = False
            ElseIf (strline.StartsWith("'") Or strline.ToUpper.StartsWith("REM ")) Then
                result = True
            Else
                ' Bracketed, quoted and parenthesized spans, each up to its first closing mark, are
                ' removed before the search. An apostrophe inside a string literal does not count.
                Dim strPattern As String = "(\[.*?\])|("".*?"")|(\(.*?\))"
                strline = Regex.Replace(strline, strPattern, "")
                ' Example: MsgBox "It's" ' note loses "It's" and still holds the trailing
                ' apostrophe, so the result is True, while x = "a'b" gives False.
                result = strline.Contains("'")
            End If
        End If
        Return result
    End Function

    Private Sub GetLinePosition()
        ' A line within the declaration lines, or any line of a module whose lines are all
        ' declaration lines, is placed in the declaration area.
        If LineNumber <= CurrentModule.CountOfDeclarationLines OrElse
           CurrentModule.CountOfLines = CurrentModule.CountOfDeclarationLines Then
            ' Blank lines after the last non-empty declaration line count as the gap before the
            ' first procedure.
            If LineNumber > CurrentModule.LastNonEmtyDeclarationLineNumber Then
                PositionInModule = cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure
            Else
                PositionInModule = cpimCursorPositionInModule.cpimModuleDeclarationSection
                PositionInModuleDeclarationSection = ModuleDeclarationPosition()
                CursorPositionLastModuleDeclarationLine = (LineNumber = CurrentModule.LastNonEmtyDeclarationLineNumber)
            End If
        ElseIf Not Procedure Is Nothing Then
            PositionInModule = cpimCursorPositionInModule.cpimInsideProcedure
            ' Lines before ProcBodyStartLine plus DeclarationLines are taken as the declaration
            ' part of the procedure and the rest as its body.
            If LineNumber < Procedure.ProcBodyStartLine + Procedure.DeclarationLines Then
                PositionInProcedure = cpipCursorPositionInProcedure.cpipInsideDeclaration
            Else
                PositionInProcedure = cpipCursorPositionInProcedure.cpipInsideBody
            End If
            If Procedure.WithBlocks.Count > 0 Then
                Dim colWithBlocks As New List(Of WithBlock)
                For Each block In Procedure.WithBlocks
                    ' With block lines are relative to ProcBodyStartLine, and both ends are
                    ' inclusive.
                    If LineNumber >= Procedure.ProcBodyStartLine + block.StartLine AndAlso LineNumber <= Procedure.ProcBodyStartLine + block.EndLine Then
                        colWithBlocks.Add(block)
                    End If
                Next
                If colWithBlocks.Count > 0 Then
                    colWithBlocks = colWithBlocks.OrderByDescending(Function(x) x.StartLine).ToList
                    WithVariableName = colWithBlocks(0).VariableName
                End If
            End If
        Else
            ' A line past the declarations for which no procedure was found lies outside every
            ' procedure.
            PositionInModule = cpimCursorPositionInModule.cpimBetweenProcedures
        End If
    End Sub

    Private Function ModuleDeclarationPosition() As cpimdsCursorPositionInModuleDeclarationSection
        ' Walks upward from the caret line: the first Enum or Type header reached means the line
        ' is inside that block, while reaching an End line first means a block was already closed.
        ' Scope words are stripped, so "Private Type T" reads as "Type T", and matching is
        ' case-sensitive. Example: on the End Type line itself the result is between declarations.
        For iLine As Integer = LineNumber To 1 Step -1
            Dim strText As String = CurrentCodeModule.Lines(iLine, 1)
            strText = strText.Replace("Private", "").Replace("Public", "").Trim
            If strText.Trim.StartsWith("End ") Then
                Return cpimdsCursorPositionInModuleDeclarationSection.cpimdsModuleBetweenDeclarations
            ElseIf strText.StartsWith("Enum ") Or
                   strText.StartsWith("Type ") Then
                Return cpimdsCursorPositionInModuleDeclarationSection.cpimdsModuleInsideDeclaration
            End If
        Next
        Return cpimdsCursorPositionInModuleDeclarationSection.cpimdsModuleBetweenDeclarations
    End Function

#End Region

End Module
End Namespace
