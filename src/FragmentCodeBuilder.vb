Imports System.Text.RegularExpressions

Class FragmentCodeBuilder
    Friend Const AddFragmentTitle As String = "AddFragmentTitle"
    Private Const ProcedureNameMarker As String = "<procedurename>"
    Private Const ProcedureTypeMarker As String = "<proceduretype>"
    Private Const ModuleNameMarker As String = "<modulename>"
    Private Const ObjectMarker As String = "<Object>"
    Private Const NoNewLineMarker As String = "<NoNewLine>"
    Private Const NoTitleMarker As String = "<NoTitle>"
    Private _CodeBlock As New List(Of String)
    Private _VariablesToDeclare As New List(Of Variable)
    Private _NoNewLine As Boolean = False
    Private _ReturnVariable As String = String.Empty
    Private _NoTitle As Boolean = False

    Public ReadOnly Property CodeBlock As List(Of String)
        Get
            Return _CodeBlock
        End Get
    End Property

    Public ReadOnly Property VariablesToDeclare As List(Of Variable)
        Get
            Return _VariablesToDeclare
        End Get
    End Property

    Public ReadOnly Property NoNewLine As Boolean
        Get
            Return _NoNewLine
        End Get
    End Property

    Public ReadOnly Property ReturnVariable As String
        Get
            Return _ReturnVariable
        End Get
    End Property

    Sub Execute(ByVal Fragment As String, ByVal ProcedureName As String, ByVal ProcedureType As String, ByVal VariablesAboveCurrentLine As List(Of Variable),
                ByVal PreferencesDeclareVariables As Boolean, ByVal PreferencesAddFragmentTitle As Boolean, ByVal FragmentTitle As String)
        'Se buscan las variables en el fragmento y se genera el tag
        Dim ModuleName As String = String.Empty
        If CodeContext.CodeContext.CurrentCodeModule IsNot Nothing Then
            ModuleName = CodeContext.CodeContext.CurrentCodeModule.Parent.Name
        End If
        ' The markers are replaced before Parse, which would otherwise treat them as variable
        ' tags. With no current code module, <modulename> becomes empty.
        Fragment = System.Text.RegularExpressions.Regex.Replace(Fragment, ModuleNameMarker, ModuleName, RegexOptions.IgnoreCase)
        Fragment = System.Text.RegularExpressions.Regex.Replace(Fragment, ProcedureNameMarker, ProcedureName, RegexOptions.IgnoreCase)
        Fragment = System.Text.RegularExpressions.Regex.Replace(Fragment, ProcedureTypeMarker, ProcedureType, RegexOptions.IgnoreCase)

        'Caso especial si en el fragmento se encuentra variable con tag <Object> intentamos esta logica:
        '   recorrer las variables definidas encima del fragmento en orden inverso hasta 
        '   encontrar la primer variable de sistema que sea "objeto" y utilizarla en lugar de 
        '   <Object>; por el momento objeto es form y control de .NET
        If Fragment.Contains(ObjectMarker) Then
            ' Buscamos la última variable objeto definida arriba del fragmento
            ' si la encontramos usamos su rol; en caso de que no exista una variable objeto
            ' se remplaza <Object> por el cursor
            Dim LastObjectRoleAboveCurrentLine As String = CodeBuilderHelper.LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine)
            If Len(LastObjectRoleAboveCurrentLine) > 0 Then
                Fragment = Fragment.Replace(ObjectMarker, LastObjectRoleAboveCurrentLine)
            Else
                ' All existing cursor marks are removed first, so exactly one <cursor> is placed,
                ' at the first <Object>. Every <Object> after that becomes a space.
                Fragment = Fragment.Replace("<cursor> ", "")
                Fragment = Fragment.Replace("<cursor>", "")
                Dim intLocation As Integer = InStr(Fragment, ObjectMarker)
                If intLocation > 0 Then
                    Dim strFront As String = Left(Fragment, intLocation - 1)
                    ' InStr is 1-based and Substring is 0-based. For example, a location of 5 puts
                    ' 4 characters in front and starts the rest at index 4.
                    Dim strEnd As String = Fragment.Substring(intLocation - 1)
                    strEnd = strEnd.Replace(ObjectMarker, " ")
                    Fragment = strFront & "<cursor>" & strEnd
                End If
            End If
        End If
        ' Parse sets _NoNewLine and _NoTitle as it reads the markers, so it must run before the
        ' title check. Neither flag is ever reset on this instance.
        Dim variables As Dictionary(Of String, VariableInFragment) = Parse(Fragment)

        ' Buscamos en el lugar de la actualización si existe la variable necesaria para el Fragmento
        Dim variablesByType As New Dictionary(Of String, Variable)
        Dim typesFoundMoreThanOnce As New List(Of String)
        Dim typesFoundOnce As New List(Of String)

        ' searchKey is reused across tags, and only Type and IsArray are reset on each pass.
        Dim searchKey As New Variable
        Dim matchCount As Integer

        For Each reg As KeyValuePair(Of String, VariableInFragment) In variables
            Dim vf As VariableInFragment = reg.Value
            Dim foundVariable As New Variable
            searchKey.Type = vf.Type
            searchKey.IsArray = vf.IsArray
            matchCount = CodeBuilderHelper.CountVarsLikeArg(searchKey, VariablesAboveCurrentLine, foundVariable)
            ' A count of 1 maps TypeX to the found variable, and the first tag of that TypeX wins.
            ' A count of 2 only records TypeX in typesFoundMoreThanOnce. Any other count adds nothing.
            Select Case matchCount
                Case 1
                    If Not variablesByType.ContainsKey(vf.TypeX) Then
                        variablesByType.Add(vf.TypeX, foundVariable)
                        typesFoundOnce.Add(vf.TypeX)
                    End If
                Case 2
                    If Not typesFoundMoreThanOnce.Contains(vf.TypeX) Then
                        typesFoundMoreThanOnce.Add(vf.TypeX)
                    End If
            End Select
        Next

        For Each reg As KeyValuePair(Of String, VariableInFragment) In variables
            Dim vf As VariableInFragment = reg.Value
            ' Tags of these types keep an empty Name, so the replacement below deletes them from
            ' the fragment.
            If Helper.ArgumentTypeWithoutDeclaringVariable.Contains(vf.Type) Then
                Continue For
            End If
            Dim arg As New Argument With {
                .Name = vf.Role,
                .Type = vf.Type,
                .IsArray = vf.IsArray
            }
            vf.Name = CodeBuilderHelper.FindOrCreateVariable(arg, typesFoundMoreThanOnce, typesFoundOnce, variablesByType, PreferencesDeclareVariables, VariablesToDeclare)
        Next

        'Se hacen los remplazos en el fragmento
        For Each reg As KeyValuePair(Of String, VariableInFragment) In variables
            Dim vf As VariableInFragment = reg.Value
            ' Tag is used as a case-insensitive regex pattern, and it replaces every occurrence of
            ' the tag.
            Fragment = System.Text.RegularExpressions.Regex.Replace(Fragment, vf.Tag, vf.Name, RegexOptions.IgnoreCase)
        Next

        'Si está habilita la preferencia de agregar título AddFragmentTitle agregamos 
        'el título a la variable codeblock
        If Not _NoTitle AndAlso Not String.IsNullOrEmpty(FragmentTitle) Then
            If PreferencesAddFragmentTitle Then
                CodeBlock.Add("'" + FragmentTitle)
            End If
        End If

        Dim source() As String
        source = Fragment.Split(New String() {vbLf, vbCrLf}, StringSplitOptions.None)
        Dim Subline As String = String.Empty
        For i As Integer = LBound(source) To UBound(source)
            Subline = source(i)
            ' A line holding an include, <NoNewLine> or <NoTitle> is dropped whole, along with any
            ' code on it.
            If Not Subline.ToLower.Contains("<include ".ToLower) AndAlso
                Not Subline.ToLower.Contains(NoNewLineMarker.ToLower) AndAlso
                Not Subline.ToLower.Contains(NoTitleMarker.ToLower) Then
                CodeBlock.Add(Subline)
                If Len(_ReturnVariable) = 0 Then
                    ' The first kept line whose text before its first "=", after a leading "For",
                    ' equals a variable name sets ReturnVariable. For example, "total = a + b" and
                    ' "For total = 1 To 3" give "total".
                    Dim pos As Integer = InStr(Subline, "=")
                    If pos > 0 Then
                        Dim assignedName As String = Regex.Replace(Trim(Left(Subline, pos - 1)), "^For\s+", "", RegexOptions.IgnoreCase)
                        For Each reg As KeyValuePair(Of String, VariableInFragment) In variables
                            Dim vf As VariableInFragment = reg.Value
                            If assignedName = vf.Name Then
                                _ReturnVariable = assignedName
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    Friend Function Parse(ByVal Fragment As String) As Dictionary(Of String, VariableInFragment)
        Dim result As New Dictionary(Of String, VariableInFragment)
        Dim exotags As New List(Of String) From {"<cursor>"}
        ' The pattern cannot span a "<". In "a < b <Integer>", only "<Integer>" matches.
        For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Fragment, "<[^<]+?>")
            If exotags.Contains(match.Value.ToLower) Then
                Continue For
            ElseIf match.Value.ToLower.StartsWith("<include ".ToLower) Then
                Continue For
            ElseIf match.Value.ToLower.StartsWith(NoNewLineMarker.ToLower) Then
                _NoNewLine = True
            ElseIf match.Value.ToLower.StartsWith(NoTitleMarker.ToLower) Then
                _NoTitle = True
            Else
                Dim Type As String = ""
                Dim Role As String = ""
                ' The text "String:name" gives type String and role name. Only the first two
                ' colon-separated parts are used.
                Dim tag As String = match.Value.TrimStart("<").TrimEnd(">").Trim
                If tag.Contains(":") Then
                    Type = tag.Split(":")(0)
                    Role = tag.Split(":")(1)
                Else
                    Type = tag
                End If
                Dim IsArray As Boolean = Type.EndsWith("Array")
                If IsArray Then
                    If Type = "Array" Then
                        Type = ""
                    Else
                        ' The last five characters are stripped, so "IntegerArray" becomes
                        ' "Integer" and a bare "Array" becomes an empty type.
                        Type = Type.Substring(0, Type.Length - 5)
                    End If
                End If
                Dim var As New VariableInFragment(Role, Type, IsArray)
                If Not result.ContainsKey(var.Id) Then
                    result.Add(var.Id, var)
                End If
            End If
        Next
        Return result
    End Function
End Class
