''' <summary>
''' Inserts a call to a procedure described in XML: Parse builds the Procedure through
''' ProcedureCallCodeBuilder, and CreateCodeBlock turns it into call text using the variables above
''' the current line and the DeclareVariables and ExplicitArguments preferences. Execute first
''' imports the procedure's module when its Source starts with "file:". It then either types the
''' call into the Immediate window with SendKeys or hands it to a CodeInserter together with any
''' variables to declare. GetCode builds the same text for the tooltip preview, without the cursor
''' marker and with builder errors ignored.
''' </summary>
Class CommandBarButtonCallProcedure
    Inherits CommandBarButton
    Friend Const ArgumentsWord As String = "Arguments"
    Friend Const FilePointer = "file:"
    Private Const cArray As String = "Array"

    Friend Property Procedure As New Procedure

    Friend Overrides Sub Parse(ByVal CallProcedure As System.Xml.Linq.XElement)
        Dim parser As New ProcedureCallCodeBuilder
        Me.Procedure = parser.Parse(CallProcedure, Me)
    End Sub

    Friend Sub Execute()
        Dim callBuilder As ProcedureCallCodeBuilder = CreateCodeBlock()

        If callBuilder IsNot Nothing Then
            ' For Source "file:Lib.bas", "Lib.bas" is passed to ImportModule; if the import
            ' throws, the error is reported and no call is inserted.
            If Not String.IsNullOrEmpty(Me.Procedure.Source) AndAlso Me.Procedure.Source.StartsWith(FilePointer) Then
                Try
                    Helper.ImportModule(Me.Procedure.Source.Substring(FilePointer.Length))
                Catch ex As Exception
                    Helper.ReportError(ex, "There was an error when import module from file.", , "The action you requested was not performed in full")
                    Exit Sub
                End Try
            End If
            If CodeContext.ActiveWindow.Type = VBIDE.vbext_WindowType.vbext_wt_Immediate Then
                Dim lineOfCode As String = callBuilder.ProcedureCallNotEmptyLine
                Dim offset As Integer
                ' A function with no return type is treated as returning Variant.
                If Me.Procedure.Kind = CodeContext.ptProcedureType.ptFunction AndAlso String.IsNullOrEmpty(Me.Procedure.ReturnType) Then
                    Me.Procedure.ReturnType = "Variant"
                End If
                ' Prefers the non-empty-line form and falls back to the empty-line form when that
                ' is empty.
                If Not String.IsNullOrEmpty(callBuilder.ProcedureCallNotEmptyLine) Then
                    lineOfCode = callBuilder.ProcedureCallNotEmptyLine
                Else
                    lineOfCode = callBuilder.ProcedureCallEmptyLine
                End If
                ' A leading "?" makes the Immediate window print the function's result.
                If Me.Procedure.Kind = CodeContext.ptProcedureType.ptFunction Then
                    lineOfCode = "?" + lineOfCode
                End If
                ' offset ends up as the character count from the marker to the line end:
                ' "?F(<cursor>)" has the marker at 3, the cleaned "?F()" has length 4, so offset
                ' is 1 and one Left key puts the caret between the parentheses.
                offset = lineOfCode.IndexOf("<cursor>")
                lineOfCode = lineOfCode.Replace("<cursor>", "")
                If offset >= 0 Then
                    offset = lineOfCode.Length - offset
                Else
                    offset = 0
                End If
                For Each item As VBIDE.Window In Connect.CurrentVBE.Windows
                    If item.Type = VBIDE.vbext_WindowType.vbext_wt_Immediate Then
                        If Not item.Visible Then
                            item.Visible = True
                        End If
                        item.SetFocus()
                        ' SendKeys reads + ^ % ~ ( ) { } [ ] as commands, so each is wrapped in
                        ' braces to be typed literally. Each braced pair still types one character,
                        ' so the offset stays valid.
                        lineOfCode = System.Text.RegularExpressions.Regex.Replace(lineOfCode, "[+^%~(){}\[\]]", "{$0}")
                        ' Ctrl+End moves the caret to the end of the window's text, so the call is
                        ' typed after any existing content.
                        SendKeys.Send("^{END}" + lineOfCode)
                        For i As Integer = 1 To offset
                            SendKeys.Send("{LEFT}")
                        Next
                        item.Visible = False
                        item.Visible = True
                    End If
                Next
            Else
                Dim codeInserter As New CodeInserter()
                Dim codeToInsert As New List(Of String)

                ' A return variable name reaches the CodeInserter as the extra argument
                ' "ReturnVariable=" followed by the name.
                If Not String.IsNullOrEmpty(callBuilder.ReturnVariableName) Then
                    codeInserter.ExtraArguments = New List(Of String) From {"ReturnVariable=" + callBuilder.ReturnVariableName}

                End If

                ' On a blank line the empty-line form is inserted; otherwise the form meant for a
                ' line that already holds text.
                If CodeContext.CurrentLine.IsNewLine Then
                    codeToInsert.Add(callBuilder.ProcedureCallEmptyLine)
                Else
                    codeToInsert.Add(callBuilder.ProcedureCallNotEmptyLine)
                End If

                codeInserter.VariablesToDeclare = callBuilder.VariablesToDeclare
                codeInserter.CodeBlock = codeToInsert
                codeInserter.Execute()
            End If
        End If
    End Sub

    Friend Function GetCode() As String
        Dim result As String = ""
        Dim codeBuilder As ProcedureCallCodeBuilder = Nothing
        ' Exceptions from building are swallowed so that a hover preview cannot fail; the result
        ' then stays empty.
        Try
            codeBuilder = CreateCodeBlock()
        Catch ex As Exception
        End Try
        If codeBuilder IsNot Nothing Then
            Dim codeToInsert As New List(Of String)
            If CodeContext.CurrentLine.IsNewLine Then
                codeToInsert.Add(codeBuilder.ProcedureCallEmptyLine)
            Else
                codeToInsert.Add(codeBuilder.ProcedureCallNotEmptyLine)
            End If

            If codeToInsert IsNot Nothing AndAlso codeToInsert.Count > 0 Then
                ' The lines are joined with line breaks, and the cursor marker is removed because
                ' this text is only displayed.
                result = String.Join(vbCrLf, codeToInsert.ToArray()).Replace("<cursor>", "")
            End If

        End If

        Return result
    End Function

    Private Function CreateCodeBlock() As ProcedureCallCodeBuilder
        Dim callBuilder As ProcedureCallCodeBuilder
        Dim variables As New List(Of Variable)
        Dim declareMissingVariables As Boolean

        ' In the Immediate window declaration is switched off and no variables are gathered, so
        ' the builder receives an empty list.
        declareMissingVariables = CBool(Preferences.preferenceTable("DeclareVariables"))
        If CodeContext.ActiveWindow.Type = VBIDE.vbext_WindowType.vbext_wt_Immediate Then
            declareMissingVariables = False
        Else
            variables = CodeBuilderHelper.GetVariablesAndArgsAboveCurrentLine()
        End If
        callBuilder = New ProcedureCallCodeBuilder
        callBuilder.Execute(Me.Procedure, variables, declareMissingVariables, CBool(Preferences.preferenceTable("ExplicitArguments")))
        Return callBuilder
    End Function

    Private _variablesSeparator As String = ""
    Private _variables As String = ""
    Private _currentIndent As String = ""

    ''' <summary>
    ''' Appends "name As Type" to _variables, adding "()" for arrays and using Variant when no type
    ''' is given, e.g. x with an array Long argument gives "x() As Long". The first call starts the
    ''' text with "Dim "; later calls add the separator and, when VariablesSeparateLines is "-1",
    ''' their own indented Dim.
    ''' </summary>
    Private Sub AddVariable(variableName As String, arg As Argument)

        Dim varCode = ""
        Dim arraySuffix As String = ""
        Dim argType As String = arg.Type
        If String.IsNullOrEmpty(argType) Then
            argType = "Variant"
        End If
        varCode = variableName + "{0} As " + argType

        arraySuffix = IIf(arg.IsArray, "()", "")
        varCode = String.Format(varCode, arraySuffix)
        If Not String.IsNullOrEmpty(_variables) Then
            _variables = _variables + _variablesSeparator
            If Preferences.preferenceTable("VariablesSeparateLines") = "-1" Then
                varCode = _currentIndent + "Dim " + varCode
            End If
        Else
            _variables = "Dim "
        End If

        _variables = _variables + varCode

    End Sub

    ''' <summary>
    ''' Returns the name of the last variable in targetProcedure.Variables whose Type equals
    ''' typeName, or "" when none match.
    ''' </summary>
    Private Function GetLastVariableName(ByVal targetProcedure As Procedure, ByVal typeName As String) As String

        Dim variables As IEnumerable(Of Variable)
        Dim LastVariableName As String = ""


        variables = From item In targetProcedure.Variables Where item.Type = typeName Select item

        If variables IsNot Nothing And variables.Count > 0 Then
            LastVariableName = variables(variables.Count - 1).Name
        End If

        Return LastVariableName

    End Function

End Class
