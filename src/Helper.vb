' Shared helper routines for an add-in to the Visual Basic editor: they split and clean lines of
' VB code, ask the editor's active code pane where the caret is and which procedure it lies in,
' build variable-name prefixes for types, import and export modules, log diagnostics, and run
' background jobs that index tooltip files and fetch updates. Prefixes and DefaultInstances are
' filled only by GetPrefixes and GetDefaultInstances, so those loaders must run before GetPrefix
' is used. WriteDiagText and FlushDiag share one writer and one closed flag. CheckVersions stores
' the caller's synchronization context, which UpdateVbaCode later uses to show its message on that
' thread.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports Ionic.Zip
Public Class Helper

    Friend Const AutonumberAddition As Integer = 10000
    Friend Shared ClassesForSpecialHandling As List(Of String)
    Friend Shared ClassesUseViaApplication As List(Of String)
    ''' <summary>
    ''' Stays Nothing until GetPrefixes loads it. GetPrefix looks types up here before falling back
    ''' to GenPrefix.
    ''' </summary>
    Friend Shared Prefixes As Dictionary(Of String, String)
    ''' <summary>
    ''' Stays Nothing until GetDefaultInstances loads it. Each successful call replaces the whole
    ''' dictionary.
    ''' </summary>
    Friend Shared DefaultInstances As Dictionary(Of String, String)
    Friend Shared ArgumentTypeWithoutDeclaringVariable As List(Of String)
    Friend Shared ArgumentTypeWithLastDeclaringVariable As List(Of String)
    Friend Const CursorLabel As String = "<cursor>"

    Private Enum DataTypeEnum
        adBigInt = 20
        adBinary = 128
        adBoolean = 11
        adBSTR = 8
        adChapter = 136
        adChar = 129
        adCurrency = 6
        adDate = 7
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adDecimal = 14
        adDouble = 5
        adEmpty = 0
        adError = 10
        adFileTime = 64
        adGUID = 72
        adIDispatch = 9
        adInteger = 3
        adIUnknown = 13
        adLongVarBinary = 205
        adLongVarChar = 201
        adLongVarWChar = 203
        adNumeric = 131
        adPropVariant = 138
        adSingle = 4
        adSmallInt = 2
        adTinyInt = 16
        adUnsignedBigInt = 21
        adUnsignedInt = 19
        adUnsignedSmallInt = 18
        adUnsignedTinyInt = 17
        adUserDefined = 132
        adVarBinary = 204
        adVarChar = 200
        adVariant = 12
        adVarNumeric = 139
        adVarWChar = 202
        adWChar = 130

    End Enum


    ''' <summary>
    ''' Runs once, before the class is first used, and fills the four name lists. Prefixes and
    ''' DefaultInstances are not filled here but by their own file loaders. "Object" is in both
    ''' argument-type lists, so a lookup in either list matches it.
    ''' </summary>
    Shared Sub New()
        ClassesForSpecialHandling = New List(Of String) From {
            "Application",
            "Screen",
            "DoCmd",
            "WorksheetFunction",
            "CurrentProject",
            "CodeProject"
        }

        ClassesUseViaApplication = New List(Of String) From {
            "AutoCorrect",
            "AutoRecover",
            "DefaultWebOptions",
            "ErrorCheckingOptions",
            "MultiThreadedCalculation",
            "QuickAnalysis",
            "RTD",
            "Speech",
            "SpellingOptions",
            "CodeData",
            "CodeProject",
            "CurrentData",
            "CurrentProject"
        }

        ArgumentTypeWithoutDeclaringVariable = New List(Of String) From {
            "Variant",
            "Object",
            "Expression",
            "Number",
            "VarName",
            "Eventname",
            "ArgName",
            "VbaType",
            "Keyword",
            "VarList",
            "Subscripts",
            "Argumentlist",
            "Recordrange",
            "Outputlist"
        }

        ArgumentTypeWithLastDeclaringVariable = New List(Of String) From {
            "Array",
            "Collection",
            "Object"
        }

    End Sub

    ''' <summary>
    ''' The file holds one "key=value" pair per line. A line is kept only when it splits into
    ''' exactly two parts, so a line with no "=" or with a second "=" is dropped. A key starting
    ''' with ";" marks a comment. Keys and values are trimmed, so "Range = rng" gives key "Range"
    ''' and value "rng". Add throws on a repeated key and the empty Catch skips it, so the first
    ''' entry for a key wins.
    ''' </summary>
    Friend Shared Sub GetDefaultInstances()
        Using reader As New StreamReader(AppSettings.AppDefaultInstancesFile())
            DefaultInstances = New Dictionary(Of String, String)
            Dim line As String
            Dim values() As String
            While reader.Peek <> -1
                line = reader.ReadLine()
                values = line.Split(New Char(0) {"="})
                If values.Length = 2 AndAlso Not values(0).Trim.StartsWith(";") Then
                    Try
                        DefaultInstances.Add(values(0).Trim, values(1).Trim)
                    Catch ex As Exception
                    End Try
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same line rules as GetDefaultInstances. The reader is opened before the new
    ''' dictionary is assigned, so a missing file throws and leaves Prefixes as it was (Nothing on
    ''' the first call).
    ''' </summary>
    Friend Shared Sub GetPrefixes()
        Using reader As New StreamReader(AppSettings.AppPrefixFile())
            Prefixes = New Dictionary(Of String, String)
            Dim line As String
            Dim values() As String
            While reader.Peek <> -1
                line = reader.ReadLine()
                values = line.Split(New Char(0) {"="})
                If values.Length = 2 AndAlso Not values(0).Trim.StartsWith(";") Then
                    Try
                        Prefixes.Add(values(0).Trim, values(1).Trim)
                    Catch ex As Exception
                    End Try
                End If
            End While
        End Using
    End Sub
    ''' <summary>
    ''' Sets the shared exception manager's product, file logging, dialog display and version-source
    ''' assembly on every call, then hands it the exception. The messages are passed on in the order
    ''' what happened, how the user is affected, what the user can do, which is not the order of the
    ''' parameters here.
    ''' </summary>
    Friend Shared Sub ReportError(ex As Exception, Optional strWhatHappened As String = "There was an error in CodeVBA. This may be due to a programming bug.", Optional strWhatUserCanDo As String = "", Optional strHowUserAffected As String = "The action you requested was not performed.")
        ExceptionManager.UnhandledExceptionManager.ParentProduct = AppSettings.AppProduct
        ExceptionManager.UnhandledExceptionManager.LogToFile = True
        ExceptionManager.UnhandledExceptionManager.DisplayDialog = True
        'Set the ParentAssembly in which the
        'UnhandledExceptionManager can find version numbers.
        ExceptionManager.UnhandledExceptionManager.ParentAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        ExceptionManager.UnhandledExceptionManager.ExceptionHandler(ex, strWhatHappened, strHowUserAffected, strWhatUserCanDo)
    End Sub

    'Splits the line of code according to ':' signs which are not in quotes
    Friend Shared Function SplitCodeLine(codeLine As String) As List(Of String)
        ' Example: in a = "x:y": b = 1 the first colon has one quote before it, so it is skipped.
        ' The second colon has two quotes before it, so the result is a = "x:y" and b = 1.
        Dim result As New List(Of String)
        Dim index = codeLine.IndexOf(":")
        Dim prevIndex As Integer
        Dim startingNewLine As Boolean = False

        prevIndex = -1 'the first time the prevIndex is set to the value -1 so the loop can start
        While index > prevIndex
            Dim left = codeLine.Substring(0, index)
            Dim quoteComponents = left.Split(New Char(0) {""""c})
            'separate statements
            If quoteComponents.Length = 1 Or quoteComponents.Length Mod 2 = 1 Then
                startingNewLine = True
                result.Add(codeLine.Substring(0, index).Trim)
                ' The rest of the line becomes the new input. prevIndex goes back to -1 so the
                ' next search starts at the remainder's first character.
                codeLine = codeLine.Substring(index + 1).Trim
                prevIndex = -1
            Else
                prevIndex = index
            End If
            ' The search goes on after a colon inside quotes, or from the start of the remainder.
            index = codeLine.IndexOf(":", prevIndex + 1)
        End While

        ' Whatever follows the last separating colon is added last. A line with no such colon
        ' comes back as one untrimmed item, and a line ending in a separating colon adds an empty
        ' last item.
        result.Add(codeLine)
        Return result
    End Function

    'Copies missing or outdated file to the 'AppData' folder
    Friend Shared Sub TestFiles()
        'Test for missing files
        Dim di As New DirectoryInfo(AppSettings.AppPath())
        ' Only top-level files whose names end in ".txt", in any letter case, are considered.
        Dim files As List(Of FileInfo) = (From f In di.GetFiles("*.*", SearchOption.TopDirectoryOnly) Where f.Name.EndsWith(".txt", StringComparison.OrdinalIgnoreCase)).ToList()


        For Each fi As FileInfo In files

            Dim filepath = Path.Combine(AppSettings.AppDataFolder(), fi.Name)

            If Not System.IO.File.Exists(filepath) Then
                System.IO.File.Copy(fi.FullName, filepath)
            Else
                'test if the file is outdated
                Dim appDataFileInfo As New FileInfo(filepath)

                ' An existing copy is replaced only when it is older than the application copy. A
                ' copy in the data folder that is as new or newer is left untouched.
                If appDataFileInfo.LastWriteTime < fi.LastWriteTime Then
                    System.IO.File.Copy(fi.FullName, filepath, True)
                End If
            End If
        Next
    End Sub

    'Removes a comment from a line of code
    Friend Shared Function RemoveComment(codeLine As String) As String
        ' Only an apostrophe preceded by a space counts as a comment start. A line that begins
        ' with an apostrophe comes back unchanged and untrimmed. Example: in x = "it 's" ' note
        ' the first " '" has one quote before it and is skipped, so the cut comes at the second
        ' and gives x = "it 's".
        Dim searchStart As Integer = 0
        Dim candidateIndex = codeLine.IndexOf(" '", searchStart)

        Dim commentStart = -1

        'Let us find the comment position. There must be no double quote before it
        While candidateIndex > -1
            'find the counter of double quotes
            Dim left = codeLine.Substring(0, candidateIndex)
            Dim quoteComponents = left.Split(New Char(0) {""""c})
            If quoteComponents.Length = 1 Or quoteComponents.Length Mod 2 = 1 Then
                commentStart = candidateIndex
                Exit While
            End If
            searchStart = candidateIndex + 1
            candidateIndex = codeLine.IndexOf(" '", searchStart)
        End While

        If commentStart > -1 Then
            ' candidateIndex still equals commentStart here, because the loop exits right after
            ' setting it. The result is trimmed only when a comment was cut.
            codeLine = codeLine.Substring(0, candidateIndex).Trim
        End If
        Return codeLine
    End Function

    'Determines whether the caret is placed in the declaration section or not
    Friend Shared Function IsCaretInModuleDeclaration() As Boolean

        Dim startLine As Integer
        Dim startCol As Integer
        Dim endLine As Integer
        Dim endCol As Integer
        Dim activeModule As VBIDE.CodeModule = Nothing
        ' Filled from CountOfDeclarationLines, the number of lines in the declarations section at
        ' the top of the module. It is then counted up by the loop below.
        Dim decLines As Integer

        Dim VBEnv = Connect.CurrentVBE

        'exit if there are no code windows open
        If VBEnv.CodePanes.Count = 0 Then Return False
        'exit if no active code pane
        If VBEnv.ActiveCodePane Is Nothing Then Return False

        'get starting and ending lines of selection
        VBEnv.ActiveCodePane.GetSelection(startLine, startCol, endLine, endCol)
        'get module for active code pane
        activeModule = VBEnv.ActiveCodePane.CodeModule
        'I never seem to need VBEnv after this so I can set it to nothing
        VBEnv = Nothing

        'Determine the number of lines in module declaration section
        If Not activeModule Is Nothing Then
            decLines = activeModule.CountOfDeclarationLines
        End If
        'see if start line of selection is less than or equal to lines in declaration
        If startLine <= decLines Then
            Return True
        End If
        ' IsCaretInProc reads the caret and not decLines, so its result is the same on every pass.
        ' If the caret is inside a procedure body, the loop never runs and the result is False.
        ' Otherwise decLines counts up until it reaches the caret line and gives True, unless the
        ' caret line lies past CountOfLines. Lines above a procedure's declaration line, such as
        ' comments and blank lines between procedures, therefore count as declaration area.
        While Not IsCaretInProc()
            decLines += 1
            If decLines > activeModule.CountOfLines Then Exit While
            If startLine <= decLines Then Return True
        End While
        Return False
    End Function

    'Determines whether the caret is placed in procedure or function body or not
    Friend Shared Function IsCaretInProc(Optional ifCaretInBodyOfProc As Boolean = True, Optional ByRef procName As String = "", Optional ByRef procType As VBIDE.vbext_ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc, Optional ByRef isFunction As Boolean = False, Optional ByRef startLineNumber As Integer = -1, Optional ByRef isCaretInInterface As Boolean = False) As Boolean
        ' Any failure jumps to OnError. The numeric labels in this method let Erl tell which step
        ' failed.
        On Error GoTo OnError
        Dim activePane As VBIDE.CodePane
        Dim startLine As Integer
        Dim startCol As Integer
        Dim endLine As Integer
        Dim endCol As Integer
        Dim vbeModule As VBIDE.CodeModule

        Dim VBEnv = Connect.CurrentVBE
        'exit if there are no code windows open
        If VBEnv.CodePanes.Count = 0 Then Return False

        'get active code pane
        activePane = VBEnv.ActiveCodePane

        'exit if no active code pane
        If activePane Is Nothing Then Return False


        'get starting and ending lines of selection
30:     Call activePane.GetSelection(startLine, startCol, endLine, endCol)

        'get an approximate name of procedure. This will be correct
        'if the caret is in the body of procedure, Public or Private, 
        'except when the code is incorrect (for example if there are 
        'two procedures without End declaration)
40:     procName = activePane.CodeModule.ProcOfLine(startLine, procType)

        ' ProcOfLine also writes a kind into procType, but that value is replaced here.
        ' CorrectProcType picks the first kind whose start line and line count cover the caret
        ' line, and falls back to scanning the text upward. ProcBodyLine and ProcStartLine below
        ' need the right kind for property procedures that share a name.
        procType = CorrectProcType(activePane.CodeModule, procName, startLine)

50:     IsCaretInProc = procName.Length > 0

60:     If (procName.Length > 0 And ifCaretInBodyOfProc) Then
            ' In body mode the answer is narrowed: the caret counts only from the declaration line
            ' to the last non-blank line. Comments above the declaration and trailing blank lines
            ' are excluded.
            vbeModule = activePane.CodeModule
            With vbeModule
70:             startLineNumber = .ProcBodyLine(procName, procType)
                Dim j As Integer = startLineNumber
                ' The declaration may continue over lines ending in "_". j stops at the first line
                ' without one, and the caret is in the interface anywhere from the declaration
                ' line through that line.
                While .Item(j, 1).Trim.EndsWith("_")
                    j = j + 1
                End While
                isCaretInInterface = startLine >= startLineNumber And startLine <= j

                'find the last populated line (ignore blank lines if any)
80:             j = .ProcStartLine(procName, procType) + .ProcCountLines(procName, procType) - 1
                ' Starting at the last line of the procedure's range, blank lines are skipped
                ' backwards. The walk stops at the declaration line at the latest, so a range of
                ' blank lines cannot run above it.
                While Not (.Item(j, 1).Trim.Length > 0 Or j = startLineNumber)
                    j = j - 1
                End While
                Dim endprocBodyLine As Integer = j
                IsCaretInProc = startLine >= startLineNumber And startLine <= endprocBodyLine
                ' Outside the body the out name is cleared too, so callers get an empty name
                ' together with False.
                If IsCaretInProc = False Then procName = ""

                'Function type should be determined if declaration was in another module
                If procType = VBIDE.vbext_ProcKind.vbext_pk_Proc Then
                    Dim procDeclaration As String = GetProcedureDeclaration(vbeModule, procName, procType)

                    Dim functionIndex As Integer = procDeclaration.IndexOf("Function")
                    Dim subIndex As Integer = procDeclaration.IndexOf("Sub")
                    If functionIndex > -1 Then
                        If subIndex > -1 Then
                            ' Whichever keyword comes first wins, because a name may contain the
                            ' other word. "Public Function SubTotal()" has "Function" at 7 and
                            ' "Sub" at 16, giving True, while "Sub GetFunction()" gives False.
                            ' When "Function" does not occur at all, isFunction is left as passed
                            ' in.
                            isFunction = functionIndex < subIndex
                        Else
                            isFunction = True

                        End If
                    End If

                End If

            End With

        End If
        VBEnv = Nothing
Exit_:
        Exit Function

OnError:
        ' Erl gives the most recent numeric label reached. Resume Exit_ leaves through the normal
        ' exit, so the function returns whatever result was set before the failure, or False if
        ' none was.
        MessageBox.Show(Err.Description + ControlChars.NewLine + "Line: " + Erl().ToString, "Helper.IsCaretInProc")
        Resume Exit_
    End Function

    'Checks whether the 'procName' type is the same
    'as the function determined by the ProcOfLine() 
    'Otherwise returns Proc function type
    Friend Shared Function CorrectProcType(code As VBIDE.CodeModule, procName As String, line As Integer) As VBIDE.vbext_ProcKind
        Dim result As VBIDE.vbext_ProcKind

        Dim found As Boolean = False
        ' For Each assigns each kind to result in turn, so after an early exit result holds the
        ' matching kind. With no match it holds the last kind tried, and the text scan below
        ' overwrites it.
        For Each result In [Enum].GetValues(GetType(VBIDE.vbext_ProcKind))
            If ProcTypeIsCorrect(code, procName, line, result) Then
                found = True
                Exit For
            End If
        Next
        If Not found Then
            result = DepthCorrectProcType(code, procName, line)
        End If
        Return result
    End Function

    'Returns the type of a procedure counting up the lines of code
    Friend Shared Function DepthCorrectProcType(code As VBIDE.CodeModule, procName As String, lineNumber As Integer) As VBIDE.vbext_ProcKind
        Dim result As VBIDE.vbext_ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc
        For startLine = lineNumber To 1 Step -1

            ' The scope words are removed anywhere in the line, not only at its start. "Public
            ' Static Function X" becomes "Function X" after TrimStart.
            Dim UncommentedCodeLine As String = code.Item(startLine, 1).Replace("Public", "").Replace("Private", "").Replace("Friend", "").Replace("Static", "").TrimStart()
            ' The Sub and Property tests need "(" right after the name. The Function test compares
            ' only the start of the line.
            If UncommentedCodeLine.StartsWith("Function " + procName) Or UncommentedCodeLine.StartsWith("Sub " + procName + "(") Then
                result = VBIDE.vbext_ProcKind.vbext_pk_Proc
                Exit For
            ElseIf UncommentedCodeLine.StartsWith("Property Get " + procName + "(") Then
                result = VBIDE.vbext_ProcKind.vbext_pk_Get
                Exit For
            ElseIf UncommentedCodeLine.StartsWith("Property Set " + procName + "(") Then
                result = VBIDE.vbext_ProcKind.vbext_pk_Set
                Exit For
            ElseIf UncommentedCodeLine.StartsWith("Property Let " + procName + "(") Then
                result = VBIDE.vbext_ProcKind.vbext_pk_Let
                Exit For
            End If
        Next
        Return result
    End Function

    'Cheches whether the procedure name and type matches the location in code 
    Friend Shared Function ProcTypeIsCorrect(code As VBIDE.CodeModule, procName As String, line As Integer, proctype As VBIDE.vbext_ProcKind) As Boolean
        ' ProcStartLine throws when no procedure has that name and kind. The Catch leaves False,
        ' which is how CorrectProcType rejects a wrong kind.
        Dim result As Boolean = False
        Try
            Dim start As Integer = code.ProcStartLine(procName, proctype)
            ' A line of 0 accepts the kind as soon as the procedure exists, with no range check.
            If line = 0 Then
                result = True
                GoTo Exit_
            End If
            Dim llines As Integer = code.ProcCountLines(procName, proctype)
            ' Accepts lines from start through start + llines - 1, the procedure's last line.
            If line >= start AndAlso line < start + llines Then
                result = True
            End If

        Catch ex As Exception
            'do nothing
        End Try
Exit_:
        Return result
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object, always holding a String: the whole declaration on
    ''' one line without its trailing comment.
    ''' </summary>
    Friend Shared Function GetProcedureDeclaration(codeMod As VBIDE.CodeModule, procName As String, procKind As VBIDE.vbext_ProcKind)

        Dim result As String = String.Empty
        Dim ls As String
        Dim firstProcBodyLine As Long
        ' ProcBodyLine raises an error when the procedure is not found, and an empty string is
        ' returned then. With Resume Next, later errors are passed over.
        On Error Resume Next
        firstProcBodyLine = codeMod.ProcBodyLine(procName, procKind)
        If (Err.Number <> 0) Then
            Return String.Empty
        End If

        ls = codeMod.Lines(firstProcBodyLine, 1)
        ' Each trailing "_" is replaced by a space and the next line is appended, until a line
        ' without one ends the declaration.
        While Right(ls, 1) = "_"
            ls = Left(ls, Len(ls) - 1) + " "
            result = result + ls
            firstProcBodyLine += 1
            ls = codeMod.Lines(firstProcBodyLine, 1)
        End While
        ' Example: "Public Function F(a, _" followed by "    b) As Long ' sum" is collapsed to
        ' "Public Function F(a, b) As Long ' sum". The cut at the unquoted " '" keeps one space,
        ' which Trim removes, giving "Public Function F(a, b) As Long".
        result = SingleSpace(result + ls)
        Dim pos As Integer = FindFirstUnquotedSubstringPosition(result, " '")
        If pos > -1 Then
            result = result.Substring(0, pos + 1)
        End If

        Return result.Trim

    End Function

    'Replaces multiple spaces in text with a single space
    Friend Shared Function SingleSpace(text As String) As String
        ' \s also matches tabs and line breaks, so any run of whitespace becomes one space.
        Return Regex.Replace(text, "\s+", " ")
    End Function

    'Returns a prefix for a givne datatype
    Friend Shared Function GetPrefix(typeName As String) As String

        'First we will check if the type is a project type
        'If it is we will get the class name
        'If it is not we'll continue
        Dim result As String = String.Empty
        If typeName IsNot Nothing Then
            Dim idx As Integer

            'Take care of types declared with the full class name
            idx = InStrRev(typeName, ".")

            ' Only the part after the last dot is looked up, so "Excel.Range" is looked up as
            ' "Range".
            If idx > 0 Then typeName = Microsoft.VisualBasic.Right(typeName, Len(typeName) - idx)


            ' TryGetValue sets result to Nothing for a missing key, and in VB Nothing =
            ' String.Empty is True. So both a missing key and a key mapped to an empty value fall
            ' through to GenPrefix.
            Prefixes.TryGetValue(typeName, result)
            If result = String.Empty Then
                result = GenPrefix(typeName)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds a prefix from the lowercased first letter plus a short code taken from the rest of
    ''' the name. A one-letter name such as "X" gives just "x".
    ''' </summary>
    Public Shared Function GenPrefix(ByVal strType) As String
        If String.IsNullOrEmpty(strType) Then Return ""
        'Get Leading upper characters, if any
        Dim strRaw As String
        Dim strRawA As String
        Dim strAcro As String
        Dim strRet As String = ""
        Dim strFirst As String
        Dim strChar As Char
        'Get Leading Character and all Caps
        strFirst = strType.Substring(0, 1)
        strRaw = strType.Substring(1)
        For Each strChar In strRaw
            Select Case AscW(strChar)
                ' Only ASCII A to Z after the first character count as capitals.
                Case 65 To 90
                    strRet = strRet & strChar
                Case Else
                    'ignore
            End Select
        Next
        'Overwhelmingly acronyms tend to be two letters
        If strRet.Length >= 2 Then
            ' With two or more capitals, the first two are used. With exactly one, it is paired
            ' with the last character: "TextBox" has only "B", giving "B" plus "x" and the prefix
            ' "tbx".
            strAcro = strRet.Substring(0, 2)
        ElseIf strRet.Length = 1 Then
            strAcro = strRet.Substring(0, 1) & strRaw.Substring(strRaw.Length - 1)
        Else
            'Get no vowels
            strRawA = Regex.Replace(strRaw, "[aeiou]", String.Empty)
            If strRawA.Length >= 2 Then
                strAcro = strRawA.Substring(0, 2)
            ElseIf strRaw.Length >= 2 Then
                strAcro = strRaw.Substring(0, 2)
            Else
                strAcro = strRaw
            End If
        End If
        ' A plural name gets an "s": "Items" leaves "tems", then "tms", then "tm", and the "s"
        ' makes it "tms", giving "itms".
        If strRaw.EndsWith("s") And Not strAcro.EndsWith("s") Then
            strAcro = strAcro & "s"
        End If

        Return strFirst.ToLower & strAcro.ToLower
    End Function


    'Returns the data type from variable name (Istr$) » String
    Friend Shared Function TypeFromSign(sign As String) As String
        Dim result As String = ""

        ' Maps a VB type-declaration character to its type name. Any other string, including a
        ' longer one, gives "".
        Select Case sign
            Case "!"
                result = "Single"
            Case "#"
                result = "Double"
            Case "$"
                result = "String"
            Case "%"
                result = "Integer"
            Case "&"
                result = "Long"
            Case "@"
                result = "Currency"

        End Select
        Return result
    End Function

    'Constructs a child class
    Public Shared Function Construct(Of F, T As {New, F})(ByVal Base As F) As T
        ' For each non-public, non-indexed instance property of F that T also has under the same
        ' name, the value read from Base is written into the new T. Public properties are outside
        ' the binding flags and are not copied.
        Dim Result As New T
        Dim propsGet() As PropertyInfo = GetType(F).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each propG As PropertyInfo In propsGet
            Dim propS As PropertyInfo = GetType(T).GetProperty(propG.Name, BindingFlags.Instance Or BindingFlags.NonPublic)
            If propS IsNot Nothing AndAlso propG.GetIndexParameters().Length = 0 AndAlso propS.GetIndexParameters().Length = 0 Then propS.SetValue(Result, propS.GetValue(Base, Nothing), Nothing)
        Next
        Return Result
    End Function

    'Determines position where the subst first comes in the codeLine being not quoted
    'If no such unquoted substring, the returning value is -1
    Friend Shared Function FindFirstUnquotedSubstringPosition(codeLine As String, substr As String) As Integer
        ' Example: in s = "a 'b" ' c the match at 6 has one quote before it and is skipped. The
        ' next search from 7 finds " '" at 10, after two quotes, so the result is 10.
        Dim position As Integer = codeLine.IndexOf(substr)
        Dim prevIndex As Integer = -1
        While (position > prevIndex)
            Dim left As String = codeLine.Substring(0, position)

            Dim quoteComponents = left.Split(New Char(0) {""""c})

            ' Uses the same parity rule as SplitCodeLine: an odd piece count means an even number
            ' of quotes before the match.
            If quoteComponents.Length = 1 Or quoteComponents.Length Mod 2 = 1 Then
                Return position
            Else
                prevIndex = position
                ' When the match is the last character, position is not moved. It then equals
                ' prevIndex and the loop ends with -1.
                If position < codeLine.Length - 1 Then
                    ' When no further match exists, IndexOf returns -1, so position becomes position + 1 - 1 = position.
                    ' That equals prevIndex, which ends the loop and returns -1.
                    position = position + 1 + codeLine.Substring(position + 1).IndexOf(substr)
                End If
            End If
        End While
        Return -1
    End Function

    'Returns a path for a given CommandBarControl
    Friend Shared Function CommandBarControlPath(cbControl As CommandBarControl) As String

        'We will concatenate the path from the right
        Dim result As String = AppSettings.FragmentsFolder()

        Dim popup As CommandBarPopup = Nothing

        ' The popup is the control itself when it is a popup, otherwise its parent popup. A button
        ' whose parent is not a popup gives the fragments folder itself.
        If TypeOf (cbControl) Is CommandBarPopup Or TypeOf (cbControl.Inherited) Is CommandBarPopup Then
            popup = DirectCast(cbControl, CommandBarPopup)
        Else
            If TypeOf (cbControl.Parent) Is CommandBarPopup Then popup = cbControl.Parent
        End If

        If popup IsNot Nothing Then
            ' An explicit FragmentFolder on the popup takes the place of the path built from
            ' captions.
            If Not String.IsNullOrEmpty(popup.FragmentFolder) Then
                'use fragmentFolder attribute directly
                result = Path.Combine(result, popup.FragmentFolder)
            Else
                'get the path from captions
                'we will store the items in a List of string and flip it in the end 
                Dim pathItems = New List(Of String)
                ' Captions are collected upward and each is inserted at the front, so the list
                ' reads from outer to inner. Reaching a button menu keeps every caption. Example:
                ' "Lang" > "&Loops" > "For" ends at the main menu, drops "Lang", and gives
                ' fragments folder\Loops\For.
                While True
                    'remove the menu underscoring symbol '&'
                    Dim caption = popup.Caption.Replace("&", "")
                    pathItems.Insert(0, caption)
                    If Not (TypeOf (popup.Parent) Is CommandBarPopup) AndAlso Not (TypeOf (popup.Parent) Is CommandBarButtonMenu) Then

                        'We have reached the main menu. 
                        'Remove the first item because it bears the language. 
                        pathItems.RemoveAt(0)
                        Exit While
                    ElseIf TypeOf (popup.Parent) Is CommandBarButtonMenu Then
                        Exit While
                    Else
                        popup = DirectCast(popup.Parent, CommandBarPopup)
                    End If
                End While

                'now add to result
                For Each item As String In pathItems
                    result = Path.Combine(result, item)
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds a "MM/dd HH:mm:ss" stamp after the text unless told not to. The writer opens the
    ''' diagnostics file in append mode on first use and stays open. Exceptions are swallowed, so
    ''' logging never interrupts the caller.
    ''' </summary>
    Friend Shared Sub WriteDiagText(text As String, Optional addTime As Boolean = True)
        If _diagClosed Then Return
        If addTime Then text = text + " " + Now.ToString("MM/dd HH:mm:ss")

        Try
            If _sw Is Nothing Then _sw = New StreamWriter(AppSettings.DiagFile(), True)
            SyncLock _sw
                ' Checked again under the lock, because FlushDiag may close the writer between the
                ' first check and taking the lock.
                If _diagClosed Then Return
                _sw.WriteLine(text)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After this, WriteDiagText ignores every call, because the flag is never reset and the writer
    ''' is not reopened. If nothing was ever written, only the flag is set.
    ''' </summary>
    Friend Shared Sub FlushDiag()
        If _sw IsNot Nothing Then
            SyncLock _sw
                _sw.Flush()
                _sw.Close()
                _sw.Dispose()

            End SyncLock

        End If
        _diagClosed = True
    End Sub

    ''' <summary>
    ''' Opened by the first WriteDiagText call. It also serves as the lock object for writing and
    ''' closing.
    ''' </summary>
    Private Shared _sw As StreamWriter = Nothing
    Private Shared _diagClosed As Boolean = False

    'Splits the comma-separated string (e.g. 'My, data, bla-bla, end') but ignores 
    'commas inside round brackets and double quotes
    Friend Shared Function SplitCommaSeparatedText(text As String) As String()
        Dim result = New List(Of String)

        Dim IndxStart = 0
        Dim prevIndexStartNewText As Integer = 0
        ' Example: a, f(b, c), "x,y" splits only at the first comma and the comma after ")",
        ' giving a, f(b, c) and "x,y".
        Dim index As Integer = text.IndexOf(",", IndxStart)

        If index = -1 Then
            'no comma. Return whole text
            result.Add(text)
        Else


            While index <> -1
                Dim qCounter As Integer = Helper.CountCharacter(text.Substring(0, index + 1), """")
                Dim lCounter As Integer = Helper.CountCharacter(text.Substring(0, index + 1), "(")
                Dim rCounter As Integer = Helper.CountCharacter(text.Substring(0, index + 1), ")")

                ' Counts cover the text up to and including the comma. The comma separates items
                ' only when the number of quotes is even and the counts of "(" and ")" are equal.
                Dim inOpenBracket As Boolean = If(((qCounter And 1) = 0) AndAlso (lCounter = rCounter), False, True)

                If Not inOpenBracket Then
                    result.Add(text.Substring(prevIndexStartNewText, index - prevIndexStartNewText).Trim)
                    prevIndexStartNewText = index + 1
                End If


                IndxStart = index + 1

                ' Stops when the comma is the last character.
                If IndxStart >= text.Length Then Exit While

                index = text.IndexOf(",", IndxStart)

            End While

            ' The text after the last separating comma becomes the last item. A trailing comma
            ' adds nothing, so "a," gives only "a". When no comma separated anything, the whole
            ' text is returned untrimmed.
            If prevIndexStartNewText > 0 AndAlso prevIndexStartNewText < text.Length Then
                result.Add(text.Substring(prevIndexStartNewText).Trim)
            ElseIf prevIndexStartNewText = 0 AndAlso result.Count = 0 Then
                result.Add(text)
            End If


        End If
        Return result.ToArray

    End Function

    'Counts character occurence in a string
    Friend Shared Function CountCharacter(value As String,
                                          ch As String) As Integer
        ' Each character of value is compared with ch, so a one-character ch counts its
        ' occurrences.
        Return value.Count(Function(c As Char) c = ch)
    End Function

    'Returns the list of class names on a VBe active project
    Friend Shared Function GetClasses() As List(Of String)
        Dim result = New List(Of String)
        ' Only class modules of the active project are listed. Standard modules, forms and other
        ' component types are skipped.
        For Each comp As VBIDE.VBComponent In Connect.CurrentVBE.ActiveVBProject.VBComponents
            If comp.Type = VBIDE.vbext_ComponentType.vbext_ct_ClassModule Then
                result.Add(comp.Name)
            End If
        Next
        Return result

    End Function

    Friend Shared Sub CreateTooltipsIndexes()
        Dim TooltipsIndexesThread As New System.Threading.Thread(AddressOf CreateTooltipsIndexesBackgroundThread)
        ' The thread is started and not waited on, so the caller goes on while
        ' AppToolbar.ToolTipsIndexes is filled.
        TooltipsIndexesThread.Start()
    End Sub

    Friend Shared Sub CreateTooltipsIndexesBackgroundThread()
        AppToolbar.ToolTipsIndexes = New Dictionary(Of String, Dictionary(Of String, Integer))
        Dim prefix = "tooltipsandhelp"
        Dim folderPath = AppSettings.AppDataFolder()
        Dim files = Directory.GetFiles(folderPath, prefix + "*.txt", SearchOption.TopDirectoryOnly)

        Dim menuName As String
        Dim map As Dictionary(Of String, Integer)
        Dim line As String
        Dim lineCounter As Integer

        For Each file As String In files
            ' The menu key is the file name after the prefix: "tooltipsandhelpLoops.txt" gives
            ' "Loops".
            menuName = Path.GetFileNameWithoutExtension(file).Substring(prefix.Length)
            map = New Dictionary(Of String, Integer)
            Try
                Using Reader As New StreamReader(file)
                    lineCounter = 0
                    While Reader.Peek >= 0
                        lineCounter += 1
                        line = Reader.ReadLine()
                        If Not String.IsNullOrEmpty(line) Then
                            ' The fragment name is the text before the first "|". It maps to its
                            ' 1-based line number, and blank lines still count. A repeated name
                            ' keeps its first line.
                            Dim fragmentName = line.Split(New [Char]() {"|"c})(0)
                            If Not String.IsNullOrEmpty(fragmentName) AndAlso Not map.ContainsKey(fragmentName) Then
                                map.Add(fragmentName, lineCounter)
                            End If

                        End If
                    End While

                End Using
                AppToolbar.ToolTipsIndexes.Add(menuName, map)
            Catch ex As Exception
                ' A file that fails to read is reported and left out of the index. The remaining
                ' files are still processed.
                ReportError(ex)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' The message loop of the thread that started the update check, where the update's news is
    ''' shown; a message box on another thread freezes the IDE's windows.
    ''' </summary>
    Private Shared _checkVersionsContext As System.Threading.SynchronizationContext

    Friend Shared Sub CheckVersions()
        ' Runs on its own thread so the caller does not wait for the network; the update runs on
        ' that thread too.
        _checkVersionsContext = System.Threading.SynchronizationContext.Current
        Dim VersionCheckThread As New System.Threading.Thread(AddressOf CheckVersionsBackgroundThread)
        VersionCheckThread.Start()
    End Sub

    Friend Shared Sub CheckVersionsBackgroundThread()
        Dim webVersion As String = ""
        Dim localVersion As String = ""
        Dim DictRemote As Dictionary(Of String, String)
        Dim DictLocal As Dictionary(Of String, String)
        Dim fragmentsUpdated As Boolean = True

        Dim client As New Net.WebClient

        Try
            ' Any failure to fetch the remote version text ends the check without a message.
            Using stream As System.IO.Stream = client.OpenRead(AppSettings.WebVersionFile)
                Using reader As New StreamReader(stream)
                    webVersion = reader.ReadToEnd
                End Using
            End Using
        Catch ex As Exception
            Return
        End Try

        If Not String.IsNullOrEmpty(webVersion) Then
            ' The local file holds the remote text saved by an earlier check. Both texts are read
            ' as "key=value" lines.
            If File.Exists(AppSettings.LocalVersionFile) Then
                Using reader As New StreamReader(AppSettings.LocalVersionFile)
                    localVersion = reader.ReadToEnd
                End Using

                'compare
                Dim update As Boolean = False

                Dim verMajor, verMinor As Integer
                Dim verLocalMajor, verLocalMinor As Integer
                Dim dateVersion As Decimal
                Dim dateLocalVersion As Decimal

                Try
                    ' Lines without '=' (an empty trailing line, for one) are skipped. A repeated
                    ' key throws. The empty Catch then skips both the fragment update and the
                    ' install prompt.
                    DictRemote = webVersion.Replace(vbCr, "").Split(New Char() {vbLf}).Where(Function(item) item.Contains("=")).Select(Function(item) item.Split(New Char() {"="c})).ToDictionary(Function(item) item(0).Trim, Function(item) item(1).Trim)
                    DictLocal = localVersion.Replace(vbCr, "").Split(New Char() {vbLf}).Where(Function(item) item.Contains("=")).Select(Function(item) item.Split(New Char() {"="c})).ToDictionary(Function(item) item(0).Trim, Function(item) item(1).Trim)
                    ' The "vb6code.zip" entry holds an integer. A larger remote value triggers
                    ' UpdateVbaCode. A missing key throws KeyNotFoundException, which the empty
                    ' Catch absorbs.
                    Int32.TryParse(DictRemote("vb6code.zip"), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), dateVersion)
                    Int32.TryParse(DictLocal("vb6code.zip"), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), dateLocalVersion)
                    ' The version entry may be "major.minor". A part that does not parse stays 0.
                    ' Example: remote "2.5" against local "2.3" prompts because 5 > 3, and "3"
                    ' against "2.9" prompts on the major number alone.
                    If DictRemote("fenrodex").Contains(".") Then
                        Int32.TryParse(DictRemote("fenrodex").Split(New Char() {"."c})(0), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verMajor)
                        Int32.TryParse(DictRemote("fenrodex").Split(New Char() {"."c})(1), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verMinor)
                    Else
                        Int32.TryParse(DictRemote("fenrodex"), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verMajor)
                    End If

                    If DictLocal("fenrodex").Contains(".") Then
                        Int32.TryParse(DictLocal("fenrodex").Split(New Char() {"."c})(0), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verLocalMajor)
                        Int32.TryParse(DictLocal("fenrodex").Split(New Char() {"."c})(1), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verLocalMinor)
                    Else
                        Int32.TryParse(DictLocal("fenrodex"), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), verLocalMajor)
                    End If


                    ' The major number is compared first; under the same major number a higher
                    ' remote minor number also triggers the prompt.
                    If verMajor > verLocalMajor Then
                        update = True
                    ElseIf verMajor = verLocalMajor AndAlso verMinor > verLocalMinor Then
                        update = True
                    End If

                    If dateVersion > dateLocalVersion Then
                        ' fragmentsUpdated keeps True when no archive update was needed.
                        fragmentsUpdated = UpdateVbaCode()
                    End If

                    If update Then
                        If MessageBox.Show("A new version of Code VB is available, do you want to install it?",
                                           "Code VB updating", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                            Process.Start(AppSettings.DownloadPage)
                        End If
                    End If

                Catch ex As Exception

                End Try

            End If
            ' This also runs when no local file existed, so the first run only records the remote
            ' text and triggers nothing. The file is rewritten whenever the texts differ, unless
            ' the fragment update failed, so that the next check tries it again.
            If fragmentsUpdated AndAlso webVersion <> localVersion Then
                Using sw As New StreamWriter(AppSettings.LocalVersionFile)
                    sw.Write(webVersion)
                    sw.Flush()
                End Using

            End If

        End If

    End Sub

    ''' <returns>False when the archive could not be downloaded or extracted.</returns>
    Friend Shared Function UpdateVbaCode() As Boolean
        ' Counts the .vb6 files under Documents\VB6 Code before and after extracting, and reports
        ' the difference.
        Dim client As New Net.WebClient
        Dim zipFilePath = Path.Combine(AppSettings.AppDataFolder(), "vb6code.zip")
        Dim vb6Count As Integer = 0
        Dim vb6diff As Integer = 0

        Try
            ' If that folder does not exist yet, the count stays 0, so every extracted fragment
            ' counts as new.
            vb6Count = Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "VB6 Code"), "*.vb6", SearchOption.AllDirectories).Length
        Catch ex As Exception

        End Try

        Try
            If File.Exists(zipFilePath) Then
                ' Any earlier archive is deleted so the download starts from an empty file.
                File.Delete(zipFilePath)
            End If

            client.DownloadFile(AppSettings.WebVbaCodeZipFile, zipFilePath)
            Dim extractFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Using archive As ZipFile = ZipFile.Read(zipFilePath)
                For Each entry As ZipEntry In archive
                    ' Entries whose path would land outside Documents are skipped. All others
                    ' overwrite existing files without asking.
                    If IsPathInsideFolder(extractFolder, entry.FileName) Then
                        entry.Extract(extractFolder, ExtractExistingFileAction.OverwriteSilently)
                    End If
                Next
            End Using

            vb6diff = Directory.GetFiles(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "VB6 Code"), "*.vb6", SearchOption.AllDirectories).Length - vb6Count

            ' Only a rise in file count is reported, so files replaced in place are not counted.
            ' 120 files before and 125 after gives "5 new fragments have been added".
            If vb6diff > 0 Then
                Dim news As String = vb6diff.ToString + " new fragments have been added"
                If _checkVersionsContext Is Nothing Then
                    MessageBox.Show(news, "Code VB updating", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ' Post queues the box on the captured context's thread and returns at once.
                    _checkVersionsContext.Post(Sub(state) MessageBox.Show(news, "Code VB updating", MessageBoxButtons.OK, MessageBoxIcon.Information), Nothing)
                End If
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try



    End Function


    'Determines whether a relative path resolves to a location within the given folder
    Private Shared Function IsPathInsideFolder(baseFolder As String, relativePath As String) As Boolean
        Try
            ' The base gets exactly one trailing separator, so "C:\Docs" does not accept
            ' "C:\DocsOld\x". GetFullPath resolves "..", so the entry "..\x.vb6" becomes
            ' "C:\x.vb6" and fails the prefix test. A rooted entry replaces the base in
            ' Path.Combine and is judged by its own path. A malformed path throws and gives False.
            Dim basePath = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
            Dim fullPath = Path.GetFullPath(Path.Combine(basePath, relativePath))
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Shared Function ObjectNameRequireSquareBrackets(objectName As String) As Boolean
        Dim RequiresBrackets As Boolean = True
        Dim VBidentifierPattern As String = "^\p{L}[\w]+$"

        Try

            ' Returns False for a name already in square brackets, or for a letter followed by one
            ' or more letters, digits or underscores. "Sheet1" gives False and "My Sheet" gives
            ' True. If the check throws, for example on Nothing, the initial True is returned.
            RequiresBrackets = If((objectName.StartsWith("[") AndAlso
                                               objectName.EndsWith("]")) OrElse
                                               System.Text.RegularExpressions.Regex.IsMatch(objectName, VBidentifierPattern), False, True)

        Catch ex As Exception

        End Try
        Return RequiresBrackets

    End Function

    Friend Shared Function IsDirectoryWritable(dirPath As String) As Boolean
        Try
            ' Creates a randomly named one-byte-buffer file with DeleteOnClose, so the probe
            ' removes itself on dispose. Any failure to create it means the folder is reported as
            ' not writable.
            Using probe As FileStream = File.Create(
                System.IO.Path.Combine(dirPath, System.IO.Path.GetRandomFileName()),
                1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    Friend Shared Sub ExportModule(vbModule As VBIDE.VBComponent)
        Try
            If vbModule IsNot Nothing Then
                'find the extension
                Dim extension = ".bas"
                Dim filter = "Basic Files|*.bas|All Files|*.*"
                ' Standard modules and any component type not listed keep ".bas" and the Basic
                ' filter.
                Select Case vbModule.Type
                    Case VBIDE.vbext_ComponentType.vbext_ct_StdModule
                    Case VBIDE.vbext_ComponentType.vbext_ct_ClassModule
                        extension = ".cls"
                        filter = "Class Files|*.cls|All Files|*.*"
                    Case VBIDE.vbext_ComponentType.vbext_ct_UserControl
                        extension = ".ctl"
                        filter = "User Defined Control Files|*.ctl|All Files|*.*"
                    Case VBIDE.vbext_ComponentType.vbext_ct_MSForm, VBIDE.vbext_ComponentType.vbext_ct_VBForm, VBIDE.vbext_ComponentType.vbext_ct_VBMDIForm
                        filter = "Form Files|*.frm|All Files|*.*"
                        extension = ".frm"
                    Case VBIDE.vbext_ComponentType.vbext_ct_PropPage
                        filter = "Property Page Files|*.pag|All Files|*.*"
                        extension = ".pag"
                    Case VBIDE.vbext_ComponentType.vbext_ct_ResFile
                        filter = "Resource Files|*.res|All Files|*.*"
                        extension = ".res"
                    Case VBIDE.vbext_ComponentType.vbext_ct_ActiveXDesigner
                        filter = "Designer Files|*.dsr|All Files|*.*"
                        extension = ".dsr"
                    Case VBIDE.vbext_ComponentType.vbext_ct_DocObject
                        filter = "User Document Files|*.dob|All Files|*.*"
                        extension = ".dob"
                End Select

                Using saveFileDlg As New SaveFileDialog()
                    saveFileDlg.InitialDirectory = AppSettings.FragmentsFolder()
                    saveFileDlg.Filter = filter
                    saveFileDlg.Title = "Export File"
                    saveFileDlg.AddExtension = True
                    saveFileDlg.CheckPathExists = True
                    saveFileDlg.FileName = vbModule.Name + extension
                    ' Cancelling does nothing. Otherwise the component writes itself to the chosen
                    ' path, and errors go to ReportError.
                    If saveFileDlg.ShowDialog = Windows.Forms.DialogResult.OK AndAlso Not String.IsNullOrEmpty(saveFileDlg.FileName) Then
                        vbModule.SaveAs(saveFileDlg.FileName)
                    End If

                End Using
            End If
        Catch ex As Exception
            ReportError(ex)
        End Try
    End Sub

    Friend Shared Sub ImportModule()
        Try
            Dim filter = "VB Files|*.frm;*.bas;*.cls|Form Files|*.frm|Basic Files|*.bas|Class Files|*.cls|Resource Files|*.res|User Defined Control Files|*.ctl|Property Page Files|*.pag|Designer Files|*.dsr|All Files|*.*"

            Using openFileDlg As New OpenFileDialog()
                openFileDlg.InitialDirectory = AppSettings.FragmentsFolder()
                openFileDlg.Filter = filter
                openFileDlg.Title = "Import File"
                openFileDlg.AddExtension = True
                openFileDlg.CheckPathExists = True
                openFileDlg.Multiselect = False
                If openFileDlg.ShowDialog = Windows.Forms.DialogResult.OK AndAlso Not String.IsNullOrEmpty(openFileDlg.FileName) Then
                    ' The chosen file goes through the same include handling as any other import.
                    ImportModule(openFileDlg.FileName)
                End If

            End Using
        Catch ex As Exception
            ReportError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' First imports every module named in &lt;include name&gt; instructions in the file's header.
    ''' It then adds the file itself to the active project, unless a component with the file's name
    ''' (without extension) already exists.
    ''' </summary>
    Friend Shared Sub ImportModule(filename As String)
        Dim moduleName = Path.GetFileNameWithoutExtension(filename)
        'first check if the file has instructions <include >
        Using sr As New StreamReader(filename)
            Dim currentLine As String = sr.ReadLine()
            While currentLine IsNot Nothing
                ' Only the header is scanned. Lines starting with "Attribute " are passed over,
                ' and the first other line ends the scan. That line is searched for includes only
                ' if it contains "<include ".
                If currentLine.ToLower().Contains("<include ") Then
                    'The line can have more than one include. Find all of them using Regex
                    Dim matchCollection As MatchCollection
                    Dim pattern As String = "<include [^<]+?>"
                    matchCollection = Regex.Matches(currentLine, pattern)

                    For Each Match As Match In matchCollection
                        Try
                            ' The name between "<include " and ">" is lowercased and trimmed:
                            ' "<include Utils.bas>" gives "utils.bas".
                            Dim includeFilename = Match.Value.ToLower().Replace("<include ", "").TrimEnd(New [Char]() {">"c}).Trim()
                            If String.IsNullOrEmpty(includeFilename) Then
                                Throw New Exception("Incorrect instruction <include> in module '" + filename + "'." + vbCrLf + vbCrLf + Match.Value)
                            End If

                            'Now check if the file is in parent's direcory
                            Dim includeFileFullPath = Path.Combine(Path.GetDirectoryName(filename), includeFilename)
                            ' The include is looked up next to the importing file first, then in
                            ' the shared hidden folder.
                            If Not File.Exists(includeFileFullPath) Then
                                includeFileFullPath = Path.Combine(AppSettings.SharedHiddenFolder(), includeFilename)
                            End If
                            If File.Exists(includeFileFullPath) Then
                                ' Included files are imported first through this same method.
                                ' Their own includes are therefore handled, and they are added
                                ' before the module that names them.
                                ImportModule(includeFileFullPath)
                            Else
                                Throw New FileNotFoundException(includeFilename)
                            End If

                        Catch ex1 As FileNotFoundException
                            ' A missing include is reported to the user and the loop goes on to
                            ' the next include. The module itself is still imported.
                            MessageBox.Show("The file '" + ex1.Message + "' included with the module '" + filename + "' could not be found. To fix this edit the module so that the filepath is correct", AppSettings.AppProduct(), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Catch ex As Exception

                            ReportError(ex, "There was an error when processing instruction <include>.", "", "The action you requested was not performed in full")
                        End Try
                    Next

                    Exit While
                ElseIf currentLine.StartsWith("Attribute ") Then
                    'Attributes are placed at the module beginning. 
                    'We will not break the loop in hope of finding <include> instruction below
                    currentLine = sr.ReadLine()
                Else
                    Exit While
                End If
            End While

        End Using

        Dim vbmodule As VBIDE.VBComponent = Nothing
        Try

            ' Item throws when no component has that name, and the Catch turns that into Nothing.
            vbmodule = Connect.CurrentVBE.ActiveVBProject.VBComponents.Item(moduleName)
        Catch ex As Exception
            vbmodule = Nothing
        End Try
        ' An existing component with this name is left as it is. So an include shared by several
        ' modules is added only once.
        If vbmodule Is Nothing Then
            Connect.CurrentVBE.ActiveVBProject.VBComponents.AddFile(filename, False)
        End If
    End Sub

    Friend Shared Function CreateArgumentElement(arg As Argument) As XElement
        Dim element As XElement
        ' The argument name becomes the element name, so it has to be a valid XML name. Flags are
        ' written as "True" or "False", and DefaultValue is added only when set.
        element = New XElement(arg.Name,
             New XAttribute("IsArray", arg.IsArray.ToString),
             New XAttribute("ByVal", arg.IsByVal.ToString),
             New XAttribute("Optional", arg.IsOptional.ToString),
             New XAttribute("Type", arg.Type),
             New XAttribute("ParamArray", arg.IsParamArray.ToString))
        If arg.DefaultValue IsNot Nothing Then
            element.Add(New XAttribute("DefaultValue", arg.DefaultValue))

        End If
        Return element
    End Function

    Friend Shared Function GetScope(button As CommandBarControl) As String
        Dim ScopeString As String = ""
        If button IsNot Nothing Then
            ' Walks up from the button's parent popup, putting each scope caption in front, so
            ' outer menus come first. The walk ends at the first parent that is not a popup. A
            ' button under "Static" under "Private" gives "Private Static " with a trailing space,
            ' and no scope menus give "".
            Dim aCommandBarPopup As CommandBarPopup = CType(button.Parent, CommandBarPopup)
            While True
                Dim Caption = aCommandBarPopup.Caption.Replace("&", "")
                Select Case Caption
                    Case "Public", "Private", "Static", "Optional"
                        ScopeString = Caption + " " + ScopeString
                End Select
                If TypeOf (aCommandBarPopup.Parent) Is CommandBarPopup Then
                    aCommandBarPopup = aCommandBarPopup.Parent
                Else
                    Exit While
                End If
            End While
        End If
        Return ScopeString
    End Function

    'Returns the name of the new temporary folder
    Friend Shared Function CreateTempFolder() As String
        ' A random name under the temp folder makes a clash unlikely. The folder is created and
        ' its full path returned.
        Dim folder As String = Path.Combine(Path.GetTempPath(), (Path.GetRandomFileName))
        While Directory.Exists(folder) OrElse File.Exists(folder)
            folder = Path.GetTempFileName
        End While
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Class
