''' <summary>
''' Evaluates a Visual Basic expression, such as the one in a fragment's eval tag, by compiling it
''' in memory.
''' </summary>
Friend Class EvalProvider
    Friend Shared Function Eval(expression As String) As Object
        ' The expression is pasted unchanged as the operand of Return, so it must be one
        ' expression that compiles there; for "1 + 2", Evaluate returns the Integer 3 as an
        ' Object.
        Dim source As String = "Imports System" & vbLf & "Imports Microsoft.VisualBasic" & vbLf &
            "Public Module Evaluator" & vbLf & "Public Function Evaluate() As Object" & vbLf &
            "Return " & expression & vbLf & "End Function" & vbLf & "End Module"
        ' Only the assemblies that hold these four types are referenced, so the expression can use
        ' only what they define.
        Dim references = {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(Microsoft.VisualBasic.Strings)}.
            Select(Function(t) CType(Microsoft.CodeAnalysis.MetadataReference.CreateFromFile(t.Assembly.Location), Microsoft.CodeAnalysis.MetadataReference))
        ' A new GUID in the assembly name keeps each call's compilation distinct.
        Dim compilation = Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilation.Create("Eval" & Guid.NewGuid().ToString("N"),
            {Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree.ParseText(source)}, references,
            New Microsoft.CodeAnalysis.VisualBasic.VisualBasicCompilationOptions(Microsoft.CodeAnalysis.OutputKind.DynamicallyLinkedLibrary))
        Using stream As New IO.MemoryStream()
            Dim result = compilation.Emit(stream)
            If Not result.Success Then
                ' The message lists only error diagnostics, one per line, so warnings alone do not
                ' stop evaluation.
                Throw New ArgumentException(String.Join(vbLf, result.Diagnostics.Where(Function(d) d.Severity = Microsoft.CodeAnalysis.DiagnosticSeverity.Error)))
            End If
            Return Reflection.Assembly.Load(stream.ToArray()).GetType("Evaluator").GetMethod("Evaluate").Invoke(Nothing, Nothing)
        End Using
    End Function
End Class
