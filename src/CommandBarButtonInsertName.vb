' Inserts a name into the active VBA code module, or returns it as text, based on the attributes
' of a menu XML element. Parse maps the Name attribute through Kinds to a KindName and reads Type,
' TableName and ListName, and the NameText and NameType setters can set the same fields. Execute
' and GetCode each pick a strategy from _type and _nameIndex and call CreateCodeBlock, which
' yields one line or Nothing. Execute hands that line to a CodeInserter at the cursor, while
' GetCode returns it as a string and never opens the file or folder dialogs.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq

Friend Class CommandBarButtonInsertName
    Inherits CommandBarButton

    ''' <summary>
    ''' ListName values whose names are formatted with brackets; List.Contains compares
    ''' case-sensitively, so "tables" does not match.
    ''' </summary>
    Private NamesRequiresBrackets As List(Of String) = New List(Of String) From { _
                                    "Tables", "Queries", "Forms", "Reports", "Worksheets", "Fields", "Controls"}

    ''' <summary>
    ''' Members from CurrentFile on count up from 0 in the same order as Kinds; ByDefault is -1
    ''' because IndexOf returns -1 for a name not in Kinds, so an unknown name becomes ByDefault and
    ''' is inserted as written.
    ''' </summary>
    Private Enum KindName
        ByDefault = -1
        CurrentFile
        SelectFile
        CurrentFolder
        SelectFolder
        FildsCommaSeparated
        FildsSeparateLines
        CurrentProcedure
        CurrentModule
    End Enum

    ''' <summary>
    ''' Each entry's position is its KindName value, so the order must match the enum:
    ''' "CurrentProcedure" sits at index 6 and casts to KindName.CurrentProcedure, and inserting an
    ''' entry would shift every later kind.
    ''' </summary>
    Private Kinds As List(Of String) = New List(Of String) From { _
                                    "CurrentFile",
                                    "SelectFile",
                                    "CurrentFolder",
                                    "SelectFolder", _
                                    "FildsCommaSeparated",
                                    "FildsSeparateLines",
                                    "CurrentProcedure",
                                    "CurrentModule"}

    Private _nameIndex As KindName = KindName.ByDefault
    Private _nameText As String = ""
    Private _tableName As String = ""
    Private _type As String = ""

    Friend Const PhraseDoNothing As String = "DoNothing"
    Friend Const PhraseGoTo As String = "GoTo"

    ''' <summary>
    ''' Set only by Parse, and only when _type is neither DoNothing nor GoTo and a ListName
    ''' attribute is present; otherwise it keeps its previous value.
    ''' </summary>
    Private _useBrackets As Boolean = False


    Public Enum ensNameStrategy
        ensDoNothing
        ensUseDialog
        ensFormatName
        ensGoTo
    End Enum


    ''' <summary>
    ''' Setting the text does not touch _nameIndex, so a kind chosen earlier by Parse still decides
    ''' what CreateCodeBlock produces.
    ''' </summary>
    Friend WriteOnly Property NameText() As String
        Set(value As String)
            _nameText = value
        End Set
    End Property

    Friend WriteOnly Property NameType() As String
        Set(value As String)
            _type = value
        End Set
    End Property

    Friend Overrides Sub Parse(ByVal element As XElement)
        If element.Attribute("Name") IsNot Nothing Then
            _nameText = element.Attribute("Name").Value.Trim
            _nameIndex = CType(Kinds.IndexOf(_nameText), KindName)

            If _nameIndex = KindName.FildsCommaSeparated OrElse _nameIndex = KindName.FildsSeparateLines Then
                If element.Attribute("TableName") IsNot Nothing Then
                    _tableName = element.Attribute("TableName").Value
                End If
            End If

        End If

        If element.Attribute("Type") IsNot Nothing Then
            _type = element.Attribute("Type").Value
        End If

        If _type <> PhraseDoNothing AndAlso _type <> PhraseGoTo Then
            If element.Attribute("ListName") IsNot Nothing Then
                _useBrackets = NamesRequiresBrackets.Contains(element.Attribute("ListName").Value)
            End If
        End If
    End Sub

    Friend Sub Execute()
        Dim Inserter As New CodeInserter
        Dim nameStrategy As ensNameStrategy

        ' A Type phrase outranks the kind, so a GoTo element whose name is SelectFile inserts
        ' "GoTo SelectFile" and opens no dialog.
        If _type = PhraseGoTo Then
            nameStrategy = ensNameStrategy.ensGoTo
        ElseIf _type = PhraseDoNothing Then
            nameStrategy = ensNameStrategy.ensDoNothing
        ElseIf _nameIndex = KindName.SelectFile OrElse _nameIndex = KindName.SelectFolder Then
            nameStrategy = ensNameStrategy.ensUseDialog
        Else
            nameStrategy = ensNameStrategy.ensFormatName
        End If

        Dim pBlock = CreateCodeBlock(nameStrategy)

        ' Nothing means there is nothing to insert, such as after a cancelled dialog or outside a
        ' procedure, and the method ends without inserting.
        If pBlock IsNot Nothing Then
            If pBlock.Count = 0 Then Return

            Inserter.CodeBlock = pBlock

            ' The inserter gets the "NoNewLine" argument only when the cursor line already holds
            ' text; on a blank line it runs with no extra arguments.
            If Not (CodeContext.CurrentLine.HasOnlySpaces) Then
                Inserter.ExtraArguments = New List(Of String) From { _
                                "NoNewLine"}
            End If

            Inserter.Execute()
        End If
    End Sub

    ''' <summary>
    ''' There is no dialog branch here, so SelectFile and SelectFolder kinds fall to ensFormatName,
    ''' produce no text and return "".
    ''' </summary>
    Friend Function GetCode() As String
        Dim ret As String = ""

        Dim nameStrategy As ensNameStrategy
        If Not String.IsNullOrEmpty(_type) AndAlso _type = PhraseGoTo Then
            nameStrategy = ensNameStrategy.ensGoTo
        ElseIf Not String.IsNullOrEmpty(_type) AndAlso _type = PhraseDoNothing Then
            nameStrategy = ensNameStrategy.ensDoNothing
        Else
            nameStrategy = ensNameStrategy.ensFormatName
        End If

        Dim pBlock = CreateCodeBlock(nameStrategy)

        If pBlock IsNot Nothing AndAlso pBlock.Count > 0 Then
            ret = String.Join(vbNewLine, pBlock.ToArray()).Replace("<cursor>", "")
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Returns a one-line list holding the finished text, or Nothing whenever that text is empty.
    ''' DoNothing and GoTo use _nameText unformatted, e.g. "ErrHandler" becomes "GoTo ErrHandler";
    ''' the other strategies pass their text through NameFormatter.FormatName with _useBrackets.
    ''' </summary>
    Private Function CreateCodeBlock(Optional ByVal nameStrategy As ensNameStrategy = ensNameStrategy.ensFormatName) As List(Of String)
        Dim strReplace As String = ""

        Select Case nameStrategy
            Case ensNameStrategy.ensDoNothing
                strReplace = _nameText
            Case ensNameStrategy.ensGoTo
                strReplace = "GoTo " & _nameText
            Case ensNameStrategy.ensUseDialog
                Select Case _nameIndex
                    Case KindName.SelectFile
                        strReplace = SelectFile("")
                    Case KindName.SelectFolder
                        strReplace = SelectFolder("")
                End Select

                If Not String.IsNullOrEmpty(strReplace) Then
                    strReplace = NameFormatter.FormatName(strReplace, _useBrackets)
                End If
            Case ensNameStrategy.ensFormatName
                Select Case _nameIndex
                    Case KindName.CurrentFile, KindName.CurrentFolder
                        Dim sourceFile As String = ""
                        ' Any exception while reading the project's file name is swallowed,
                        ' leaving sourceFile empty so the result is empty as well.
                        Try
                            sourceFile = Connect.CurrentVBE.ActiveVBProject.FileName
                        Catch ex As Exception
                        End Try
                        If Not String.IsNullOrEmpty(sourceFile) Then
                            If _nameIndex = KindName.CurrentFile Then
                                strReplace = sourceFile
                            Else
                                ' For a project file "C:\Data\Book1.xlsm" this gives "C:\Data".
                                strReplace = Path.GetDirectoryName(sourceFile)
                            End If
                        Else
                            strReplace = ""
                        End If

                    Case KindName.CurrentProcedure
                        If CodeContext.CodeContext.HasCurrentModule Then
                            If CurrentModule.HasCurrentLine Then
                                If CodeContext.CurrentLine.Procedure IsNot Nothing Then
                                    strReplace = CodeContext.CurrentLine.Procedure.Name
                                End If
                            End If
                        End If
                    Case KindName.CurrentModule
                        If CodeContext.CodeContext.HasCurrentModule Then
                            If CodeContext.CodeContext.CurrentCodeModule IsNot Nothing Then
                                ' The Parent of a VBIDE CodeModule is its VBComponent, so this is
                                ' the module's name.
                                strReplace = CodeContext.CodeContext.CurrentCodeModule.Parent.Name
                            End If
                        End If
                    ' These kinds are served only by ensUseDialog; reaching here, as GetCode does,
                    ' gives an empty result.
                    Case KindName.SelectFile, KindName.SelectFolder
                    Case Else
                        strReplace = _nameText
                End Select

                If Not String.IsNullOrEmpty(strReplace) Then
                    strReplace = NameFormatter.FormatName(strReplace, _useBrackets)
                End If
        End Select

        If Not String.IsNullOrEmpty(strReplace) Then
            Dim pBlock = New List(Of String)
            pBlock.Add(strReplace)
            Return pBlock
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lets the user pick one or more files and joins their full paths with ", ". A non-empty
    ''' filename sets the starting folder when that file exists and stays at the front of the
    ''' result; on cancel the argument comes back unchanged.
    ''' </summary>
    Private Function SelectFile(Optional ByVal filename As String = "") As String
        Using dlg As New OpenFileDialog
            dlg.Multiselect = True

            If filename.Length > 0 AndAlso File.Exists(filename) Then
                dlg.InitialDirectory = Path.GetDirectoryName(filename)
            End If

            If dlg.ShowDialog() = DialogResult.OK Then
                For Each f As String In dlg.FileNames
                    If filename.Length > 0 Then
                        filename = filename & ", "
                    End If
                    filename = filename & f
                Next

            End If
        End Using

        Return filename
    End Function

    ''' <summary>
    ''' Starts in the folder containing filename when that folder exists and returns the chosen
    ''' path; on cancel it returns that containing folder, or "" when filename is empty.
    ''' </summary>
    Private Function SelectFolder(Optional ByVal filename As String = "") As String
        Dim initFolder As String = ""

        If filename.Length > 0 Then
            initFolder = Path.GetDirectoryName(filename)
        End If

        Using dlg As New FolderBrowserDialog
            If Directory.Exists(initFolder) Then
                dlg.SelectedPath = initFolder
            End If

            If dlg.ShowDialog() = DialogResult.OK Then
                initFolder = dlg.SelectedPath
            End If
        End Using

        Return initFolder
    End Function

    Private Function BracketsCanBeUsed(ByVal textBeforeCursorPosition As String) As Boolean
        Dim ret As Boolean = False

        If Not String.IsNullOrEmpty(textBeforeCursorPosition) Then
            ret = (textBeforeCursorPosition.EndsWith(".") OrElse textBeforeCursorPosition.EndsWith("!"))

        End If

        Return ret
    End Function

    Private Function PrecededBySpace(ByVal textBeforeCursorPosition As String) As Boolean
        Dim ret As Boolean = False

        If Not String.IsNullOrEmpty(textBeforeCursorPosition) Then
            ret = textBeforeCursorPosition.EndsWith(" ")
        End If

        Return ret
    End Function

    ''' <summary>
    ''' True when the text ends with "=", "&gt;" or "&lt;", so endings such as "&lt;&gt;" or "&gt;="
    ''' also count; empty or Nothing gives False.
    ''' </summary>
    Private Function PrecededByEqualSign(ByVal textBeforeCursorPosition As String) As Boolean
        Dim ret As Boolean = False

        If Not String.IsNullOrEmpty(textBeforeCursorPosition) Then
            ret = (textBeforeCursorPosition.EndsWith("=") OrElse textBeforeCursorPosition.EndsWith(">") OrElse textBeforeCursorPosition.EndsWith("<"))
        End If

        Return ret
    End Function

End Class
