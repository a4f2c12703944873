''' <summary>
''' Returns the text of an empty Sub or Function skeleton indented like the current line, with
''' "&lt;cursor&gt;" where the name goes; the scope comes from the button if one is given, else from
''' Scope.
''' </summary>
Friend Module ProcedureDeclarer

    Friend Function DeclareProcedure(TypeName As String, Scope As String, Optional button As CommandBarButton = Nothing) As String
        '-----------------------------------------------------------------------
        ' Returns and declares a procedure
        '-----------------------------------------------------------------------
        Dim result As String = Nothing
        'get the type of procdecl and then the name
        Dim Lines As New List(Of String)

        Dim VariableNamePrefix As String = Helper.GetPrefix(TypeName)

        Dim ProcedureKind As String = "Sub"
        ' Each leading whitespace character, tabs included, becomes one space.
        Dim leadingSpace As String = Space(CodeContext.CurrentLine.Text.Length - CodeContext.CurrentLine.Text.TrimStart().Length)
        Dim scopeString As String = ""
        ' TypeName "" still gives a Function, but one without an As clause.
        If Not TypeName Is Nothing Then
            ProcedureKind = "Function"
        End If
        If button IsNot Nothing Then
            scopeString &= Helper.GetScope(button)
        End If
        ' Scope is used only when the button gives no scope.
        If (String.IsNullOrEmpty(scopeString) AndAlso Not String.IsNullOrEmpty(Scope)) Then
            scopeString &= Scope & " "
        End If
        scopeString &= ProcedureKind & " " & "<cursor>" & "()"
        If Not String.IsNullOrEmpty(TypeName) Then
            scopeString &= " As " & TypeName
        End If
        Lines.Add(leadingSpace & scopeString)
        Lines.Add(leadingSpace & vbTab)
        Lines.Add(leadingSpace & "End " & ProcedureKind)

        If Lines.Count > 0 Then
            result = String.Join(vbCrLf, Lines.ToArray)
        End If

        Return result
    End Function

End Module
