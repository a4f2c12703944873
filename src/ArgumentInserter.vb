''' <summary>
''' Builds the one-line block "name:=&lt;cursor&gt;" and runs CodeInserter on it; a null or empty
''' name inserts nothing.
''' </summary>
Module ArgumentInserter

    Friend Sub Execute(ByVal strArg As String)
        Dim ci As New CodeInserter
        Dim cb As New List(Of String)
        If String.IsNullOrEmpty(strArg) = False Then
            cb.Add(strArg & ":=<cursor>")
            ci.CodeBlock = cb
            ci.Execute()
        End If
    End Sub

End Module
