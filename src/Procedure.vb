' Builds a parsed model of one VBA procedure (a Sub, a Function or a Property accessor) from a
' VBIDE code module, from the procedure's text, or from a single declaration line. Every path
' fills Name and ProcKind first, then joins the continued header lines, collapses whitespace and
' calls ParseDeclaration. ParseDeclaration finds the argument list by bracket matching and reads
' the return type. The two ScanProcedure overloads then walk the body lines to collect labels,
' Dim/Static variables, constants and With blocks. Constructors report exceptions through
' Helper.ReportError instead of throwing, so a caller can receive a partly filled object.
Imports System.Text.RegularExpressions
Imports VBIDE
Imports fenrodex.CodeContext.CodeContext
''' <summary>
''' Instances built with the parameterless constructor keep an empty Name, undefined Kind and empty
''' lists.
''' </summary>
Friend Class Procedure
    ''' <summary>
    ''' These constants are used both to recognise property headers and to rebuild fullName in
    ''' ParseDeclaration, so the rebuilt length matches the text in Declaration.
    ''' </summary>
    Private Const PropertyGetString As String = "Property Get"
    Private Const PropertyLetString As String = "Property Let"
    Private Const PropertySetString As String = "Property Set"

    Friend Property Name As String = String.Empty
    ''' <summary>
    ''' ParseDeclaration sets this to ptFunction, ptSub or ptProperty; it stays ptUndefined if that
    ''' method is never reached.
    ''' </summary>
    Friend Property Kind As ptProcedureType = ptProcedureType.ptUndefined
    ''' <summary>
    ''' For both Subs and Functions this is vbext_pk_Proc, so Kind, not ProcKind, tells those two
    ''' apart.
    ''' </summary>
    Friend Property ProcKind As vbext_ProcKind
    Friend Property KindName As String
    Friend Property ProcExitLine As Integer
    Friend Property ProcStartLine As Integer
    ''' <summary>
    ''' Line of the declaration itself, as given by ProcBodyLine; scanning starts here.
    ''' </summary>
    Friend Property ProcBodyStartLine As Integer
    Friend Property ProcEndLine As Integer
    ''' <summary>
    ''' Only the module-based scan sets this, when it meets an End Function, End Sub or End Property
    ''' statement.
    ''' </summary>
    Friend Property ProcBodyEndLine As Integer
    ''' <summary>
    ''' The full header joined across "_" continuations, with every run of whitespace collapsed to
    ''' one blank.
    ''' </summary>
    Friend Property Declaration As String = ""
    Friend Property DeclarationLines As Integer
    Friend Property ReturnType As String = ""
    Friend Property ReturnsArray As Boolean = False
    Friend Property Arguments As New List(Of Argument)
    Friend Property Variables As New List(Of Variable)
    Friend Property Constants As New List(Of Constant)
    Friend Property Labels As New List(Of Label)
    Friend Property WithBlocks As New List(Of WithBlock)
    Friend Property ClassName As String = String.Empty
    Friend Property IsReadOnly As Boolean = False
    Friend Property IsWriteOnly As Boolean = False
    Friend Property Source As String = String.Empty
    Friend Property Parent As String = String.Empty
    Friend Property CollectionProperty As String = String.Empty
    Friend Property IsPrivate As Boolean

    ''' <summary>
    ''' Stays Nothing for the text and declaration-line constructors, so the lazy read in Text fails
    ''' there and is swallowed.
    ''' </summary>
    Private _codeModule As CodeModule = Nothing
    ''' <summary>
    ''' Passed to Helper.CorrectProcType; it stays 0 when the procedure is looked up by name.
    ''' </summary>
    Private _currentLine As Integer = 0
    Private _text As String = ""

    ' constuctor
    Friend Sub New()
    End Sub
    ' Parse the properties of the procedure identified by the current line
    ' Inputs:   codeModule -the code of the procedure
    '           currentLine - the current line in the codeModule.
    Friend Sub New(ByVal codeModule As CodeModule, ByVal currentLine As Integer)
        Try
            _codeModule = codeModule
            _currentLine = currentLine

            ' ProcOfLine returns the name of the procedure that contains the line and writes its
            ' kind into ProcKind by reference; an empty name means the line lies outside any
            ' procedure, and then scanning is skipped.
            Name = codeModule.ProcOfLine(currentLine, ProcKind)
            If Not String.IsNullOrEmpty(Name) Then
                ScanProcedure()
            End If
            _text = _codeModule(ProcBodyStartLine, ProcBodyEndLine - ProcBodyStartLine + 1)

        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ' Parses the properties of the procedure with the input name
    ' Inputs:   codeModule -the code of the procedure
    '           procName - the name of the procedure
    Friend Sub New(ByVal codeModule As CodeModule, ByVal procName As String)
        Try
            _codeModule = codeModule
            ' Here _currentLine stays 0, so finding the procedure in ScanProcedure depends on the
            ' name alone.
            Name = procName

            If Not String.IsNullOrEmpty(Name) Then
                ScanProcedure()
            End If
            _text = _codeModule(ProcBodyStartLine, ProcBodyEndLine - ProcBodyStartLine + 1)

        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ' Parses the properties of the procedure with the input name
    ' Inputs:   textOfProc - the code of the procedure
    '           proc - the name and type of the procedure
    Friend Sub New(textOfProc As String, proc As CurrentModule.Proc)
        ' _text is set before the Try, so Text still returns the supplied code when parsing fails.
        _text = textOfProc
        Try
            Name = proc.Name
            ProcKind = proc.Kind
            If Not String.IsNullOrEmpty(textOfProc) Then
                ' The text is split on vbCr only, so with CRLF text each later element starts with
                ' a line feed. Body lines are trimmed, and in header lines the whitespace collapse
                ' absorbs it. Line numbers recorded by this path are 0-based indices into the
                ' split array.
                ScanProcedure(textOfProc.Split(vbCr))
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ''' <summary>
    ''' Parses a lone header without scanning a body, so only Arguments, ReturnType and the kind
    ''' fields get filled. The line must contain "(" for the name to be cut out.
    ''' </summary>
    Friend Sub New(ByVal declarationLine As String)
        Declaration = declarationLine
        Dim trimmedDeclaration = declarationLine.Trim()
        ' get the name
        If trimmedDeclaration.StartsWith("Private ") Then
            ' Substring skips the keyword plus its trailing space; for example, "Private Sub
            ' Foo(x)" becomes "Sub Foo(x)".
            trimmedDeclaration = trimmedDeclaration.Substring("Private".Length + 1)
        ElseIf trimmedDeclaration.StartsWith("Public ") Then
            trimmedDeclaration = trimmedDeclaration.Substring("Public".Length + 1)
        ElseIf trimmedDeclaration.StartsWith("Friend ") Then
            trimmedDeclaration = trimmedDeclaration.Substring("Friend".Length + 1)
        End If
        If trimmedDeclaration.StartsWith("Static ") Then
            trimmedDeclaration = trimmedDeclaration.Substring("Static".Length + 1)
        End If
        If trimmedDeclaration.StartsWith("Function ") Then
            ProcKind = vbext_ProcKind.vbext_pk_Proc
            trimmedDeclaration = trimmedDeclaration.Substring("Function".Length + 1)
        ElseIf trimmedDeclaration.StartsWith("Sub ") Then
            ProcKind = vbext_ProcKind.vbext_pk_Proc
            trimmedDeclaration = trimmedDeclaration.Substring("Sub".Length + 1)
        ElseIf trimmedDeclaration.StartsWith(PropertyGetString) Then
            ProcKind = vbext_ProcKind.vbext_pk_Get
            trimmedDeclaration = trimmedDeclaration.Substring(PropertyGetString.Length + 1)
        ElseIf trimmedDeclaration.StartsWith(PropertyLetString) Then
            ProcKind = vbext_ProcKind.vbext_pk_Let
            trimmedDeclaration = trimmedDeclaration.Substring(PropertyLetString.Length + 1)
        ElseIf trimmedDeclaration.StartsWith(PropertySetString) Then
            ProcKind = vbext_ProcKind.vbext_pk_Set
            trimmedDeclaration = trimmedDeclaration.Substring(PropertySetString.Length + 1)
        End If
        ' Name is the text before the first bracket; for example, "Foo(x As Long)" gives "Foo".
        Name = trimmedDeclaration.Substring(0, trimmedDeclaration.IndexOf("("))
        ' ParseDeclaration uses the ProcKind chosen above to decide between the Function/Sub and
        ' Property branches.
        Me.ParseDeclaration()
    End Sub

    Friend Property Text As String
        Get
            ' Reads the body from the module lazily when no text is held; a failure is swallowed,
            ' so the result is empty when no module is attached.
            If String.IsNullOrEmpty(_text) Then
                Try
                    _text = _codeModule(ProcBodyStartLine, ProcBodyEndLine - ProcBodyStartLine + 1)
                Catch ex As Exception
                End Try
            End If
            Return _text
        End Get
        Set(value As String)
            _text = value
        End Set
    End Property

    ' Scan the _codeModule to determine the startLine, bodyStartLine, bodyEndLine and endLine
    ' and parse the declaration
    Private Sub ScanProcedure()
        ' The most recently opened With sits at index 0, so each End With closes the innermost
        ' open block. Inner blocks are therefore added to WithBlocks before the blocks that
        ' enclose them.
        Dim withBlockStack As New List(Of WithBlock)

        ' get the kind
        ProcKind = Helper.CorrectProcType(_codeModule, Name, _currentLine)
        ' set the starting an ending lines for the procedure
        ProcStartLine = _codeModule.ProcStartLine(Name, ProcKind)
        ProcBodyStartLine = _codeModule.ProcBodyLine(Name, ProcKind)
        ' ProcCountLines counts from ProcStartLine, hence the minus one; for example, a start of
        ' 20 and a count of 8 give an end line of 27.
        ProcEndLine = ProcStartLine + _codeModule.ProcCountLines(Name, ProcKind) - 1

        Dim line As String
        Dim lineNumber As Integer = ProcBodyStartLine
        ' The module's default indexer returns one physical line here, because the count is 1.
        line = _codeModule(lineNumber, 1)
        ' continue to get all of the lines of the declaration
        While line.EndsWith("_")
            ' The trailing "_" is replaced by a blank so that tokens on joined lines stay
            ' separated. Header lines are not trimmed; the regex collapse below absorbs their
            ' indentation.
            line = line.Substring(0, line.Length - 1) & " "
            Me.Declaration = Me.Declaration & line
            lineNumber += 1
            line = _codeModule(lineNumber, 1)
        End While
        Me.Declaration = Me.Declaration & line
        ' Header from 20 to 22: lineNumber ends at 22, giving 22 - 20 + 1 = 3.
        Me.DeclarationLines = lineNumber - ProcBodyStartLine + 1

        ' replace all whitespaces with a single blank
        Me.Declaration = System.Text.RegularExpressions.Regex.Replace(Me.Declaration, "\s+", " ")
        ' Needs the joined, single-spaced Declaration together with Name and ProcKind, all set
        ' above.
        ParseDeclaration()
        ' Lines starting with any of these are skipped whole, so a commented-out Dim is not
        ' collected, and neither are "#" compiler directives.
        Dim commentIndicators() As String = {"'", "#", "REM "}
        ' The loop starts again at the last header line, which matches none of the statement
        ' prefixes. Advancing lineNumber inside the loop skips the continuation lines already
        ' consumed, so each item is recorded at the last physical line of its statement.
        For lineNumber = lineNumber To ProcEndLine
            Dim strippedLine As String = String.Empty
            ' Only the first physical line is trimmed; continuation lines are appended with their
            ' indentation kept.
            line = _codeModule(lineNumber, 1).Trim()
            ' reconstruct splitted line
            While line.EndsWith("_")
                line = line.Substring(0, line.Length - 1) & " "
                strippedLine = strippedLine & line
                lineNumber += 1
                line = _codeModule(lineNumber, 1)
            End While
            strippedLine = strippedLine & line

            ' ignore comment only lines
            If Not String.IsNullOrEmpty(strippedLine) AndAlso Not commentIndicators.Any(Function(x) strippedLine.StartsWith(x)) Then
                'search for labels
                If Regex.IsMatch(strippedLine, "^([a-zA-Z0-9_]+)(:)") Then
                    ' A leading identifier directly followed by a colon is taken as a label; for
                    ' example, "ErrHandler: x = 1" records "ErrHandler" and leaves "x = 1" for
                    ' further parsing.
                    Dim foundLabel As New Label(strippedLine.Substring(0, strippedLine.IndexOf(":")), lineNumber)
                    Me.Labels.Add(foundLabel)
                    strippedLine = strippedLine.Substring(strippedLine.IndexOf(":") + 1).Trim()
                End If

                'search for statementlabels
                If Regex.IsMatch(strippedLine, "^([0-9]+)( )") Then
                    ' A numeric line label such as "100 x = 1" is dropped, leaving "x = 1".
                    strippedLine = strippedLine.Substring(strippedLine.IndexOf(" ") + 1).Trim()
                End If

                ' remove post comments
                strippedLine = Helper.RemoveComment(strippedLine)

                ' a line can have more than one statement if they are delimited by : 
                Dim statements As List(Of String) = Helper.SplitCodeLine(strippedLine)
                ' Statements are handled in order, so a With and its End With on one line open and
                ' close in sequence.
                For Each statement As String In statements
                    ' The first matching Case wins. The matches are case-sensitive and need the
                    ' trailing space, so "dim x" or a keyword followed by a tab is not recognised.
                    Select Case True
                        Case statement.StartsWith("Dim "), statement.StartsWith("Static ")
                            ' dim statement
                            ParseVariables(statement, lineNumber)
                        Case statement.StartsWith("Const ")
                            ' const statement
                            ParseConstants(statement, lineNumber)
                        Case statement.StartsWith("With ")
                            Dim newWithBlock As New WithBlock
                            ' Only the second space-separated token is kept; for example, "With
                            ' Sheet1.Range(x)" stores "Sheet1.Range(x)", but any expression
                            ' containing a space is cut at that space.
                            newWithBlock.VariableName = statement.Split(" "c)(1)
                            newWithBlock.StartLine = lineNumber
                            withBlockStack.Insert(0, newWithBlock)
                        Case statement.StartsWith("End With")
                            ' An End With with no open block is ignored. Blocks still open when
                            ' the scan ends never reach WithBlocks.
                            If withBlockStack.Count > 0 Then
                                withBlockStack(0).EndLine = lineNumber
                                Me.WithBlocks.Add(withBlockStack(0))
                                withBlockStack.RemoveAt(0)
                            End If
                        Case statement.StartsWith("End Function"), statement.StartsWith("End Sub"), statement.StartsWith("End Property")
                            ' Set each time such a statement is seen, so the last one in the range
                            ' determines the value.
                            ProcBodyEndLine = lineNumber
                    End Select
                Next
            End If
        Next
    End Sub

    ' scan the code lines
    Private Sub ScanProcedure(linesOfProc As String())
        Dim withBlockStack As New List(Of WithBlock)

        Dim line As String
        ' In this overload every line number is an index into linesOfProc starting at 0, and the
        ' start and end line properties are left at 0.
        Dim lineNumber As Integer = 0
        line = linesOfProc(lineNumber)
        ' continue to get all of the lines of the declaration
        While line.EndsWith("_")
            line = line.Substring(0, line.Length - 1) & " "
            Me.Declaration = Me.Declaration & line
            lineNumber += 1
            line = linesOfProc(lineNumber)
        End While
        Me.Declaration = Me.Declaration & line
        ' Header on indices 0 and 1: lineNumber ends at 1, giving 2.
        Me.DeclarationLines = lineNumber + 1

        ' replace all whitespaces with a single blank
        Me.Declaration = System.Text.RegularExpressions.Regex.Replace(Me.Declaration, "\s+", " ")
        ParseDeclaration()

        Dim commentIndicators() As String = {"'", "#", "REM "}
        ' Scans through the final element; this overload never sets ProcBodyEndLine.
        For lineNumber = lineNumber To linesOfProc.Length - 1
            Dim strippedLine As String = String.Empty
            line = linesOfProc(lineNumber).Trim()
            ' reconstruct splitted line
            While line.EndsWith("_")
                line = line.Substring(0, line.Length - 1) & " "
                strippedLine = strippedLine & line
                lineNumber += 1
                line = linesOfProc(lineNumber)
            End While
            strippedLine = strippedLine & line

            ' ignore comment only lines
            If Not String.IsNullOrEmpty(strippedLine) AndAlso Not commentIndicators.Any(Function(x) strippedLine.StartsWith(x)) Then
                'search for labels
                If Regex.IsMatch(strippedLine, "^([a-zA-Z0-9_]+)(:)") Then
                    Dim foundLabel As New Label(strippedLine.Substring(0, strippedLine.IndexOf(":")), lineNumber)
                    Me.Labels.Add(foundLabel)
                    strippedLine = strippedLine.Substring(strippedLine.IndexOf(":") + 1).Trim()
                End If

                ' remove post comments
                strippedLine = Helper.RemoveComment(strippedLine)

                ' a line can have more than one statement if they are delimited by : 
                Dim statements As List(Of String) = Helper.SplitCodeLine(strippedLine)
                ' Unlike the module scan, numeric line labels are not stripped here, so "100 Dim
                ' x" does not start with "Dim " and is not collected.
                For Each statement As String In statements
                    Select Case True
                        Case statement.StartsWith("Dim "), statement.StartsWith("Static ")
                            ' dim statement
                            ParseVariables(statement, lineNumber)
                        Case statement.StartsWith("Const ")
                            ' const statement
                            ParseConstants(statement, lineNumber)
                        Case statement.StartsWith("With ")
                            Dim newWithBlock As New WithBlock
                            newWithBlock.VariableName = statement.Split(" "c)(1)
                            newWithBlock.StartLine = lineNumber
                            withBlockStack.Insert(0, newWithBlock)
                        Case statement.StartsWith("End With")
                            If withBlockStack.Count > 0 Then
                                withBlockStack(0).EndLine = lineNumber
                                Me.WithBlocks.Add(withBlockStack(0))
                                withBlockStack.RemoveAt(0)
                            End If
                    End Select
                Next
            End If
        Next
    End Sub

    ' parse declaration for the name and the arguments
    Private Sub ParseDeclaration()
        ' Any runtime error, such as a Substring on bracket indexes that were never found, jumps
        ' to the handler and exits quietly. Whatever was parsed before the error is kept.
        On Error GoTo ParseDeclarationHandler
        ' search for matchign brackets and find argument string
        Dim endIndex As Integer
        Dim startIndex As Integer
        Dim argumentString As String

        Dim unbalancedCount As Integer
        Dim fullName As String
        Dim funcIndex As Integer
        Dim subIndex As Integer
        Dim keywordIndex As Integer

        fullName = ""
        Me.IsPrivate = Declaration.StartsWith("Private")
        If Me.ProcKind = vbext_ProcKind.vbext_pk_Proc Then
            ' The keyword that appears first decides the kind, because a name can contain the
            ' other keyword; for example, "Sub RunFunction()" has Sub at index 0 and Function at
            ' index 7, so it is a Sub.
            funcIndex = Declaration.IndexOf("Function")
            subIndex = Declaration.IndexOf("Sub")
            ' isFunction defaults to False, so a header without "Function" is treated as a Sub.
            Dim isFunction As Boolean
            If funcIndex > -1 Then
                If subIndex > -1 Then
                    isFunction = (funcIndex < subIndex)
                Else
                    isFunction = True
                End If
            End If
            If isFunction Then
                Kind = ptProcedureType.ptFunction
                KindName = "Function"
                keywordIndex = funcIndex
            Else
                Me.Kind = ptProcedureType.ptSub
                Me.KindName = "Sub"
                keywordIndex = subIndex
            End If
            ' For example, "Sub Foo". The bracket search starts right after this text in
            ' Declaration, so a bracket that appears earlier in the header is skipped.
            fullName = KindName & " " & Name
        Else
            Me.Kind = ptProcedureType.ptProperty
            Me.KindName = "Property"
            ' For properties the keyword index points at "Property", and fullName, such as
            ' "Property Get Foo", covers the same span of text.
            keywordIndex = Me.Declaration.IndexOf("Property")
            Select Case ProcKind
                Case vbext_ProcKind.vbext_pk_Get
                    fullName = PropertyGetString + " " + Name
                Case vbext_ProcKind.vbext_pk_Let
                    fullName = PropertyLetString + " " + Name
                Case vbext_ProcKind.vbext_pk_Set
                    fullName = PropertySetString + " " + Name
            End Select
        End If
        unbalancedCount = 0
        ' Only the outermost pair is tracked, from the first "(" at depth 0 to the ")" that closes
        ' it at depth 1. For "Sub Foo(a() As Long, b)", the brackets of a() raise the depth to 2
        ' and return it to 1, and the final ")" ends the list, giving "a() As Long, b".
        For index = keywordIndex + fullName.Length To Declaration.Length - 1
            Dim c As String = Declaration.Substring(index, 1)
            If c = "(" Then
                If unbalancedCount = 0 Then
                    startIndex = index
                End If
                unbalancedCount += 1
            End If
            If c = ")" Then
                If unbalancedCount = 1 Then
                    endIndex = index
                    Exit For
                End If
                unbalancedCount -= 1
            End If
        Next
        ' Takes the text strictly between the brackets; an empty list "()" gives an empty string,
        ' which ParseArguments ignores.
        argumentString = Declaration.Substring(startIndex + 1, endIndex - startIndex - 1)
        ' parse the arguments
        ParseArguments(argumentString)

        ' determine the returntype
        If Kind = ptProcedureType.ptFunction Or ProcKind = vbext_ProcKind.vbext_pk_Get Then
            ' The character right after the name decides the method: if it is not "(", it is read
            ' as a type-declaration character. For example, "Function Foo$(x)" passes "$" to
            ' Helper.TypeFromSign.
            If Declaration.Substring(0, keywordIndex + fullName.Length + 1).EndsWith("(") = False Then
                Me.ReturnType = Helper.TypeFromSign(Declaration.Substring(keywordIndex + fullName.Length, 1))
            Else
                'search for "As"
                Dim asRx As Regex = New System.Text.RegularExpressions.Regex("(?<= As )\S+")
                ' Otherwise the first non-blank run after " As " following the closing bracket is
                ' used; for example, ") As Collection" gives "Collection".
                Dim asMatches As MatchCollection = asRx.Matches(Declaration.Substring(endIndex + 1))
                If asMatches.Count > 0 Then
                    Me.ReturnType = asMatches(0).Value
                End If
            End If
        End If
ParseDeclarationExit:
        Exit Sub

ParseDeclarationHandler:
        Resume ParseDeclarationExit
        Resume
    End Sub

    ' parses the arguments of the procedure
    Private Sub ParseArguments(ByVal strArguments As String)
        If String.IsNullOrEmpty(strArguments) Then
            Exit Sub
        End If

        Dim argumentParts As String()
        ' Helper.SplitCommaSeparatedText splits the list, and each resulting part is passed to
        ' Argument.
        argumentParts = Helper.SplitCommaSeparatedText(strArguments)
        argumentParts.Select(Function(s) s.Trim()).ToArray()

        Dim currentArgument As Argument
        For Each s As String In argumentParts
            currentArgument = New Argument(s)
            ' Parts for which Argument yields an empty name are dropped.
            If Not String.IsNullOrEmpty(currentArgument.Name) Then
                Me.Arguments.Add(currentArgument)
            End If
        Next
    End Sub

    ' parses the variables
    Private Sub ParseVariables(ByVal strVariables As String, lineNumber As Integer)
        If String.IsNullOrEmpty(strVariables) Then
            Exit Sub
        End If
        ' The first word is the declarator; for example, "Static n As Long" gives "Static", which
        ' sets isStatic and leaves "n As Long".
        Dim variableDeclarator As String = Regex.Match(strVariables, "\w+").Value
        ' Exits when nothing follows the keyword and its space; for "Dim x" the length is 5, and 3
        ' + 1 is less than 5, so parsing continues.
        If variableDeclarator.Length + 1 >= strVariables.Length Then
            Exit Sub
        End If
        Dim isStatic As Boolean = variableDeclarator = "Static"
        strVariables = strVariables.Substring(variableDeclarator.Length + 1).Trim()
        If String.IsNullOrEmpty(strVariables) Then
            Exit Sub
        End If

        Dim variableParts As String()
        variableParts = Helper.SplitCommaSeparatedText(strVariables)
        variableParts.Select(Function(s) s.Trim()).ToArray()

        Dim currentVariable As Variable
        For Each s As String In variableParts
            ' Each comma-separated part becomes its own Variable on the same line; for example,
            ' "Dim a, b As Long" adds two entries.
            currentVariable = New Variable(s, lineNumber, isStatic)
            Me.Variables.Add(currentVariable)
        Next
    End Sub

    ' parses the constants
    Private Sub ParseConstants(ByVal strConstants As String, lineNumber As Integer)
        If String.IsNullOrEmpty(strConstants) Then
            Exit Sub
        End If
        ' Const declaration
        strConstants = strConstants.Substring("Const".Length + 1)

        Dim constantParts As String()
        ' Safe to cut the first six characters above only because callers pass statements that
        ' start with "Const "; for example, "Const A = 1, B = 2" yields two Constants.
        constantParts = Helper.SplitCommaSeparatedText(strConstants)
        constantParts.Select(Function(s) s.Trim()).ToArray()

        Dim currentConstant As Constant
        For Each s As String In constantParts
            currentConstant = New Constant(s, lineNumber)
            Me.Constants.Add(currentConstant)
        Next
    End Sub

End Class
