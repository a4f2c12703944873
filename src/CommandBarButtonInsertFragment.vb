''' <summary>
''' Menu button that inserts a code fragment into the current module. The fragment is held inline as
''' CDATA from the element, or read from the file in FileFragment. CreateCodeBlock resolves the
''' fragment's tags first: each &lt;include ...&gt; imports a module from disk, and each &lt;eval:
''' ...&gt; is replaced by the value of its expression. The resulting text goes to
''' FragmentCodeBuilder. Execute passes the built lines to CodeInserter, and GetCode joins them for
''' preview with the &lt;cursor&gt; marker stripped.
''' </summary>
Friend Class CommandBarButtonInsertFragment

    Inherits CommandBarButton

    Friend Const IncludeLabel As String = "<include "
    Private Const EvalLabel As String = "<eval:"

    Friend Property CodeFragment As String
    Friend Property FileFragment As String = Nothing

    Friend Overrides Sub Parse(element As XElement)
        ' Only the first CDATA section under the element is used. Without one, CodeFragment keeps
        ' its previous value.
        Dim cDataCode = element.DescendantNodes.OfType(Of XCData)().FirstOrDefault()
        If cDataCode Is Nothing Then
            Exit Sub
        Else
            Me.CodeFragment = cDataCode.Value
        End If
    End Sub

    Friend Sub Execute()
        Dim builder = Me.CreateCodeBlock()

        If builder Is Nothing _
            OrElse builder.CodeBlock Is Nothing _
               OrElse builder.CodeBlock.Count = 0 Then
            Exit Sub
        End If

        ' A one-line block is inserted anywhere; a longer block only when the current line holds
        ' nothing but spaces. Otherwise nothing happens.
        If builder.CodeBlock.Count = 1 OrElse CodeContext.CurrentLine.HasOnlySpaces Then
            Dim inserter As New CodeInserter
            inserter.VariablesToDeclare = builder.VariablesToDeclare
            inserter.CodeBlock = builder.CodeBlock
            ' Extra arguments are sent only when needed: "NoNewLine", and "ReturnVariable=<name>"
            ' when the builder reports a return variable.
            If builder.NoNewLine Or Len(builder.ReturnVariable) > 0 Then
                Dim extraArgs As New List(Of String)
                If builder.NoNewLine Then
                    extraArgs.Add("NoNewLine")
                End If
                If Len(builder.ReturnVariable) > 0 Then
                    extraArgs.Add("ReturnVariable=" + builder.ReturnVariable)
                End If
                inserter.ExtraArguments = extraArgs
            End If
            inserter.Execute()
        End If

    End Sub

    Friend Overloads Function GetCode() As String
        Dim retval As String = ""
        Dim codeBlock As List(Of String) = Nothing
        Try
            codeBlock = Me.CreateCodeBlock().CodeBlock
        Catch ex As Exception
        End Try
        If codeBlock IsNot Nothing AndAlso codeBlock.Count > 0 Then
            retval = String.Join(vbNewLine, codeBlock.ToArray).Replace("<cursor>", "")
        End If
        Return retval
    End Function

    Private Function CreateCodeBlock() As FragmentCodeBuilder
        Dim variables As List(Of Variable) = CodeBuilderHelper.GetVariablesAndArgsAboveCurrentLine()
        Dim fileFragmentName As String = ""
        ' A fragment file is read again on every call, so edits to it are picked up. Its name
        ' without extension is passed to the builder along with the AddFragmentTitle preference.
        If Not String.IsNullOrEmpty(Me.FileFragment) AndAlso System.IO.File.Exists(Me.FileFragment) Then
            fileFragmentName = System.IO.Path.GetFileNameWithoutExtension(Me.FileFragment)
            Using sr As IO.StreamReader = New IO.StreamReader(Me.FileFragment)
                Me.CodeFragment = sr.ReadToEnd()
            End Using
        End If

        If String.IsNullOrEmpty(Me.CodeFragment) Then
            Return Nothing
        End If
        Dim currentProcedure As String = ""
        Dim currentProcedureKind As String = ""
        Dim procedure = CodeContext.CurrentLine.Procedure
        If procedure IsNot Nothing Then
            currentProcedure = procedure.Name
            currentProcedureKind = procedure.KindName
        End If
        Dim tempvars As New List(Of Variable)
        ' Matches the shortest text from a < to the next > with no < in between, such as "<eval: 1
        ' + 2>" or "<include utils.bas>". Labels are compared after lowercasing, so "<EVAL:" also
        ' counts.
        Const openPattern = "<[^<]+?>"
        ' Eval results go into a copy, so CodeFragment keeps its tags for the next insert. The
        ' matches come from the text before any replacement, so changing the copy inside the loop
        ' does not change the list.
        Dim fragment As String = Me.CodeFragment
        Dim matchCol = System.Text.RegularExpressions.Regex.Matches(Me.CodeFragment, openPattern)
        For Each reMatch As System.Text.RegularExpressions.Match In matchCol
            If reMatch.Value.ToLower().StartsWith(CommandBarButtonInsertFragment.IncludeLabel) Then
                Dim included = Me.ProcessInclude(reMatch.Value)
                If included Then
                    Continue For
                Else
                    ' A failed include abandons the whole fragment; ProcessInclude has already
                    ' reported why.
                    Return Nothing
                End If
            ElseIf reMatch.Value.ToLower().StartsWith(CommandBarButtonInsertFragment.EvalLabel) Then
                fragment = fragment.Replace(reMatch.Value, Me.EvaluateExpression(reMatch.Value))
            End If
        Next

        If String.IsNullOrEmpty(fragment) Then
            Return Nothing
        End If

        Dim builder = New FragmentCodeBuilder
        builder.Execute(fragment, _
                        currentProcedure, currentProcedureKind, variables, _
                         Preferences.preferenceTable("DeclareVariables"), _
                         Preferences.preferenceTable("AddFragmentTitle"), fileFragmentName)
        Return builder
    End Function

    ''' <summary>
    ''' Strips the "&lt;eval:" label in any case, any closing '&gt;' characters and outer spaces, so
    ''' "&lt;EVAL: Now &gt;" becomes "Now". The rest is evaluated with EvalProvider and returned as
    ''' text. A Nothing value or any evaluation error gives the empty string, which then replaces
    ''' the tag.
    ''' </summary>
    Private Function EvaluateExpression(line As String) As String
        Dim retval As String = ""
        Dim expression As String = System.Text.RegularExpressions.Regex.Replace(line, CommandBarButtonInsertFragment.EvalLabel, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).TrimEnd(">"c).Trim()
        Try
            Dim value = EvalProvider.Eval(expression)
            If value IsNot Nothing Then
                ' A number or date becomes its text, e.g. "<eval: 6 * 7>" gives "42".
                retval = CStr(value)
            End If
        Catch ex As Exception
        End Try

        Return retval
    End Function

    Private Function ProcessInclude(line As String) As Boolean
        Dim retval As Boolean = True
        Dim message As String = ""
        Dim fullPath As String = ""
        Dim fragmentName As String = line.ToLower.Replace(CommandBarButtonInsertFragment.IncludeLabel, "").TrimEnd(">"c).Trim
        Dim shortFileName = System.IO.Path.GetFileNameWithoutExtension(fragmentName)

        Try
            'test 1
            If String.IsNullOrEmpty(shortFileName) Then
                'then the fragment name must be correct otherwise
                message = "Incorrect instruction in fragment"
                If Not String.IsNullOrEmpty(Me.FileFragment) Then
                    message &= " '" & Me.FileFragment & "'"
                End If
                message &= "." & vbCrLf & vbCrLf & line
                Throw New Exception(message)
            End If

            'test 2
            'if the fragmentName is a path, then it must reference a file with a content
            If Not String.IsNullOrEmpty(Me.FileFragment) Then
                ' Path.Combine returns a rooted fragmentName unchanged, so an absolute path in the
                ' tag is used as is.
                fullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Me.FileFragment), fragmentName)
            End If

            'test 3
            If Not System.IO.File.Exists(fullPath) Then
                fullPath = System.IO.Path.Combine(AppSettings.FragmentsFolder, fragmentName)
            End If

            'test 4
            If Not System.IO.File.Exists(fullPath) Then
                fullPath = System.IO.Path.Combine(AppSettings.SharedHiddenFolder, fragmentName)
            End If

            'test 5
            If Not System.IO.File.Exists(fullPath) Then
                message = fragmentName
                Throw New System.IO.FileNotFoundException(message)
            End If
            Helper.ImportModule(fullPath)

        Catch ex1 As System.IO.FileNotFoundException
            retval = False
            Dim message1() = {"The file '", ex1.Message, "' included with the fragment '", _
                              System.IO.Path.GetFileNameWithoutExtension(Me.FileFragment), _
                              "' could not be found. To fix this edit the fragment so that the filepath is correct"}
            MessageBox.Show(String.Concat(message1), AppSettings.AppProduct, _
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Catch ex2 As Exception
            retval = False
            Helper.ReportError(ex2, "There was an error when processing instruction <include>.", "", "The action you requested was not performed in full")
        End Try

        Return retval
    End Function

End Class
