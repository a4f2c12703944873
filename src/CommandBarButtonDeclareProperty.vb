''' <summary>
''' Menu button that replaces the current line with a property built by PropertyDeclarer and puts
''' the caret back where it was. When a backing field comes back as well, it is inserted at the end
''' of the module's declaration section. Parse sets the type, which defaults to Variant. Execute
''' needs a current module and line. GetCode builds a preview using a placeholder property name.
''' </summary>
Friend Class CommandBarButtonDeclareProperty

    Inherits CommandBarButton

    Friend Property VBAType As String = "Variant"

    Friend Overrides Sub Parse(element As XElement)
        Dim oAttr = element.Attribute("Type")
        If oAttr IsNot Nothing Then
            Me.VBAType = oAttr.Value.Replace("&", "")
        End If
    End Sub

    Friend Sub Execute()
        If Not CodeContext.HasCurrentModule _
            OrElse Not CurrentModule.HasCurrentLine _
                Then
            Exit Sub
        End If
        Dim fieldDeclaration As String = ""
        Dim scope As String = ""

        If CodeContext.CurrentLine.HasSingleWord_ScopeProcedure Then
            ' An empty separator array splits on whitespace, so only the first word is kept: "
            ' Private  " gives "Private".
            scope = CodeContext.CurrentLine.Text.TrimStart.Split(New [Char]() {}).First()
        End If

        Dim code = PropertyDeclarer.DeclareProperty(True, Me.VBAType, fieldDeclaration, scope, Me)

        If code Is Nothing Then
            Exit Sub
        End If
        'replace the actual line with the Property Let code
        'and select the insertion point
        Dim rowIndex As Integer = CodeContext.CurrentLine.LineNumber
        ' The caret column is the cursor position, else the selection's start column, else 1. The
        ' row is read before the line is replaced.
        Dim columnIndex As Integer = 1
        If CodeContext.CurrentLine.HasCursorPosition Then
            columnIndex = CodeContext.CursorPosition.Position
        ElseIf CodeContext.CurrentLine.HasSelectedString Then
            columnIndex = CodeContext.SelectedString.StartColumn
        End If
        CodeContext.CurrentLine.ReplaceLine(code)
        CodeContext.CodeContext.CurrentCodePane.SetSelection(rowIndex, columnIndex, rowIndex, columnIndex)

        'if a field was asked for
        If fieldDeclaration.Length > 0 Then
            Dim spaces As String = ""
            'add the field declaration
            'at the end of the declaration block
            If CodeContext.CodeContext.CurrentCodeModule.CountOfDeclarationLines > 0 Then
                Dim lastDeclarationLine = CurrentModule.Lines(CodeContext.CodeContext.CurrentCodeModule.CountOfDeclarationLines, 1)
                ' The field copies the indentation of the last declaration line, so "    Dim x"
                ' gives four spaces. With no declaration lines, the field gets no indentation.
                spaces = Space(lastDeclarationLine.Length - lastDeclarationLine.TrimStart.Length)
                fieldDeclaration = spaces & fieldDeclaration
            End If
            CodeContext.CodeContext.Refresh()
            ' CountOfDeclarationLines + 1 puts the field directly after the last line of the
            ' declaration section.
            CodeContext.CodeContext.CurrentCodeModule.InsertLines(CodeContext.CodeContext.CurrentCodeModule.CountOfDeclarationLines + 1, fieldDeclaration)
            ' The field line above moves the property down one line, and the caret with it.
            CodeContext.CodeContext.CurrentCodePane.SetSelection(rowIndex + 1, columnIndex, rowIndex + 1, columnIndex)
        End If
    End Sub

    Friend Overloads Function GetCode() As String
        Dim fieldDeclaration As String = ""
        Dim code = PropertyDeclarer.DeclareProperty(Me.VBAType, fieldDeclaration, "PropertyName", True, True, False, False, Nothing)
        Return (fieldDeclaration & vbCrLf & vbCrLf & code).Replace("<cursor>", "")
    End Function

End Class
