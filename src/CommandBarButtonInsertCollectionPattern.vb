''' <summary>
''' Menu button that inserts collection code such as loops, Item lookups and Count, built by
''' CollectionPatternCodeBuilder from the pattern read in Parse. Execute and GetCode both go through
''' CreateCodeBlock, which gathers the variables and arguments above the current line and three user
''' preferences before building. Execute hands the result to CodeInserter, and GetCode joins it into
''' preview text.
''' </summary>
Friend Class CommandBarButtonInsertCollectionPattern

    Inherits CommandBarButton

    ''' <summary>
    ''' Pattern names. Execute compares four of them with CollectionPattern.Pattern.
    ''' </summary>
    Private Const ForEach As String = "ForEach"
    Private Const ItemByNumber As String = "ItemByNumber"
    Private Const ItemByName As String = "ItemByName"
    Private Const ItemByUndecided As String = "ItemByUndecided"
    Private Const ForCount As String = "ForCount"
    Private Const Count As String = "Count"


    '<Pattern Name="ForEach" Code="For Each <object> in <collection> Next"/>
    '<Pattern Name="ItemByNumber" Code="<collection>.item( <number> )"/>
    '<Pattern Name="ItemByName" Code='<collection>.item("name")'/>
    '<Pattern Name="ItemByUndecided" Code="<collection>.item( <object> )"/>
    '<Pattern Name="ForCount" Code="For <number> = 1 to <collection>.count next"/>
    '<Pattern Name="Count" Code="<collection>.count"/>
    Friend Property CollectionPattern As CollectionPattern

    Friend Overrides Sub Parse(element As XElement)
        Dim builder As New CollectionPatternCodeBuilder
        Me.CollectionPattern = builder.Parse(element, Me)
    End Sub

    Friend Sub Execute()

        Dim codeBlock = Me.CreateCodeBlock()
        Dim inserter As New CodeInserter

        ' Code is inserted on a blank line, or on any line for the Count, Item and Delete
        ' patterns. Other patterns, such as ForEach, do nothing on a line that already holds text.
        ' Or evaluates every test rather than stopping at the first true one.
        If CodeContext.CurrentLine.HasOnlySpaces _
                        Or Me.CollectionPattern.Pattern = Count _
                        Or Me.CollectionPattern.Pattern = ItemByName _
                        Or Me.CollectionPattern.Pattern = ItemByNumber _
                        Or Me.CollectionPattern.Pattern = ItemByUndecided _
                        Or Me.CollectionPattern.Pattern = "Delete" Then

            inserter.VariablesToDeclare = codeBlock.VariablesToDeclare
            inserter.CodeBlock = codeBlock.CodeBlock
            ' Each return variable is handed to the inserter as "ReturnVariable=<name>".
            inserter.ExtraArguments = codeBlock.ReturnVariableNames.Select(Function(name) "ReturnVariable=" + name).ToList()
            inserter.Execute()
        End If

    End Sub

    Friend Overloads Function GetCode() As String
        Dim retval As String = ""
        Dim codeBlock As List(Of String) = Nothing
        ' Any failure while building yields an empty preview instead of an error.
        Try
            codeBlock = Me.CreateCodeBlock.CodeBlock
        Catch ex As Exception
        End Try
        If Not (codeBlock Is Nothing) AndAlso codeBlock.Count > 0 Then
            retval = String.Join(vbNewLine, codeBlock.ToArray).Replace("<cursor>", "")
        End If
        Return retval
    End Function

    Private Function CreateCodeBlock() As CollectionPatternCodeBuilder
        Dim variables = CodeBuilderHelper.GetVariablesAndArgsAboveCurrentLine()
        Dim currentProcedure As String = ""
        Dim currentProcedureKind As String = ""
        Dim procedure = CodeContext.CurrentLine.Procedure
        If procedure IsNot Nothing Then
            currentProcedure = procedure.Name
            currentProcedureKind = procedure.KindName
        End If
        Dim tempvars As New List(Of Variable)
        Dim builder = New CollectionPatternCodeBuilder
        ' The builder itself is returned, so callers read CodeBlock, VariablesToDeclare and
        ' ReturnVariableNames from it.
        builder.Execute(Me.CollectionPattern, variables, CodeContext.CurrentLine.IsNewLine, _
                          Preferences.preferenceTable("DeclareVariables"), _
                          Preferences.preferenceTable("ExplicitArguments"), _
                          Preferences.preferenceTable("UseShortSyntaxForItemInCollection"))

        Return builder
    End Function

End Class
