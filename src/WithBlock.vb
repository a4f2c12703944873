''' <summary>
''' Records a With block's variable name and its start and end lines.
''' </summary>
Friend Class WithBlock
    Friend Property VariableName As String = ""
    Friend Property StartLine As Integer = 0
    Friend Property EndLine As Integer = 0
End Class
