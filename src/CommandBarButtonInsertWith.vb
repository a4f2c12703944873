' Builds a With … End With block around the object most likely in use at the cursor, and either
' inserts it into the current procedure or returns it as text. CreateCodeBlock takes the last
' object variable found in the code up to the cursor line, else the first object-typed argument
' that is not a ParamArray. Execute inserts only on a blank line.
Imports System.Xml.Linq

Friend Class CommandBarButtonInsertWith
    Inherits CommandBarButton

    Friend Overrides Sub Parse(ByVal element As XElement)
    End Sub

    Friend Sub Execute()
        Dim pBlock = CreateCodeBlock()
        ' CreateCodeBlock returns an empty list rather than Nothing when there is no current
        ' procedure, so this test alone stops insertion there.
        If pBlock.Count > 0 Then

            Dim Inserter As New CodeInserter

            Dim variables = New List(Of Variable)

            If CodeContext.CurrentLine.HasOnlySpaces Then
                Inserter.CodeBlock = pBlock
                Inserter.VariablesToDeclare = variables
                Inserter.Execute()
            Else
                Return
            End If

        End If
    End Sub


    Friend Function GetCode() As String
        Dim ret As String = ""
        Dim pBlock = CreateCodeBlock()
        If pBlock IsNot Nothing AndAlso pBlock.Count > 0 Then
            ret = String.Join(vbNewLine, pBlock.ToArray()).Replace("<cursor>", "")
        End If
        Return ret
    End Function

    Private Function CreateCodeBlock() As List(Of String)
        Dim pBlock As New List(Of String)

        If CodeContext.CurrentLine.Procedure Is Nothing Then Return pBlock

        Dim lastVariable As Variable = VariableLocator.LastObjectVariable(CodeContext.CurrentLine.Procedure.Variables, CodeContext.CurrentLine.Procedure.CodeUpToCurrentCodeLine())
        Dim objectName As String = String.Empty

        If Not IsNothing(lastVariable) Then
            objectName = lastVariable.Name
        Else
            For Each a As Argument In CodeContext.CurrentLine.Procedure.Arguments
                If VB6Helper.IsObjectType(a.Type) And Not a.IsParamArray Then
                    objectName = a.Name
                    Exit For
                End If
            Next
        End If

        ' If neither is found, objectName stays empty and the line is plain "With ".
        pBlock.Add("With " & objectName)
        ' The "<cursor>" marker sits on the body line; GetCode removes it and leaves a lone tab.
        pBlock.Add(vbTab & "<cursor>")
        pBlock.Add("End With")

        Return pBlock
    End Function

End Class
