''' <summary>
''' Picks variable names for generated code from lists of Variable taken from the current procedure.
''' GetVariablesAndArgsAboveCurrentLine returns the variables found above the current line, followed
''' by the procedure's arguments; it returns an empty or partial list when there is no procedure or
''' an exception is thrown. The LastObjectVariableAboveCurrentLine overloads scan from the end, so
''' the last match wins, and return an empty string when nothing matches. FindOrCreateVariable
''' returns a bare prefix for a type seen more than once, the name of the single variable for a type
''' seen once, or prefix plus argument name, queued in VariablesToDeclare when declaring is
''' preferred. CountVarsLikeArg stops counting at 2 and keeps a clone only of a single match.
''' </summary>
Module CodeBuilderHelper

    Public Const ReturnVariable As String = "ReturnVariable"

    Public Function LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine As List(Of Variable), Type As String) As String
        For index = VariablesAboveCurrentLine.Count - 1 To 0 Step -1
            If VariablesAboveCurrentLine.Item(index).Type = Type Then Return VariablesAboveCurrentLine.Item(index).Name
        Next
        LastObjectVariableAboveCurrentLine = String.Empty
    End Function
    Public Function LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine As List(Of Variable)) As String
        For index = VariablesAboveCurrentLine.Count - 1 To 0 Step -1
            If VB6Helper.IsObjectType(VariablesAboveCurrentLine.Item(index).Type) Then Return VariablesAboveCurrentLine.Item(index).Name
        Next
        LastObjectVariableAboveCurrentLine = String.Empty
    End Function

    Public Function GetVariablesAndArgsAboveCurrentLine() As List(Of Variable)
        GetVariablesAndArgsAboveCurrentLine = New List(Of Variable)
        Try
            If CodeContext.CurrentLine.Procedure IsNot Nothing Then
                GetVariablesAndArgsAboveCurrentLine = VariableLocator.VariablesAboveCurrentLine(CodeContext.CurrentLine.Procedure.Variables, CodeContext.CurrentLine.Procedure.CodeUpToCurrentCodeLine())
                Dim variable As Variable, argument As Argument
                For Each argument In CodeContext.CurrentLine.Procedure.Arguments
                    variable = New Variable
                    variable.Name = argument.Name
                    variable.Type = argument.Type
                    variable.IsArray = argument.IsArray
                    GetVariablesAndArgsAboveCurrentLine.Add(variable)
                Next
            End If
        Catch ex As Exception
        End Try
    End Function


    Public Function FindOrCreateVariable(arg As Argument, TypesAboveCurrentLineMoreThanOnceInArgs As List(Of String), TypesAboveCurrentLineOnceInArgs As List(Of String), VariablesAboveCurrentLineNotMoreThanOnceInArgs As Dictionary(Of String, Variable), PreferencesDeclareVariables As Boolean, VariablesToDeclare As List(Of Variable)) As String
        FindOrCreateVariable = ""
        Dim prefix As String
        If arg.IsArray Then prefix = Helper.GetPrefix("Array") Else prefix = Helper.GetPrefix(arg.Type)
        If TypesAboveCurrentLineMoreThanOnceInArgs.Contains(arg.TypeX) Then
            FindOrCreateVariable = prefix
        ElseIf TypesAboveCurrentLineOnceInArgs.Contains(arg.TypeX) Then
            Return VariablesAboveCurrentLineNotMoreThanOnceInArgs.Item(arg.TypeX).Name
        ElseIf arg.IsArray And TypesAboveCurrentLineOnceInArgs.Contains("Variant") Then
            Return VariablesAboveCurrentLineNotMoreThanOnceInArgs.Item("Variant").Name
        ElseIf arg.IsArray And TypesAboveCurrentLineMoreThanOnceInArgs.Contains("Variant") Then
            FindOrCreateVariable = Helper.GetPrefix("Variant")
        ElseIf PreferencesDeclareVariables Then
            FindOrCreateVariable = prefix & arg.Name
            Dim variable As New Variable(FindOrCreateVariable, arg.Type)
            variable.IsArray = arg.IsArray
            VariablesToDeclare.Add(variable)
        End If
    End Function

    Public Function CountVarsLikeArg(VarLikeArg As Variable, VariablesAboveCurrentLine As List(Of Variable), ByRef VarIf1 As Variable) As Integer
        For Each v As Variable In VariablesAboveCurrentLine
            If ((VarLikeArg.Type = v.Type) And (VarLikeArg.IsArray = v.IsArray)) Or _
            (VarLikeArg.IsArray And v.IsArray And String.IsNullOrEmpty(VarLikeArg.Type)) Or _
            ((v.Type = "Variant") And VarLikeArg.IsArray) Then
                CountVarsLikeArg += 1
                If CountVarsLikeArg = 1 Then VarIf1 = v.Clone
                If CountVarsLikeArg = 2 Then VarIf1 = Nothing : Exit Function
            End If
        Next

    End Function

    Public Function VariableExists(Variable As Variable, VariablesAboveCurrentLine As List(Of Variable)) As Boolean
        For Each v In VariablesAboveCurrentLine
            If v.Equals(Variable) Then Return True
        Next
    End Function

End Module
