''' <summary>
''' The current procedure at the cursor, adding the code above the cursor line to what Procedure
''' holds.
''' </summary>
Friend Class CurrentProcedure
    Inherits Procedure

    ' The code from the start of the current procedure up to the line before the cursor
    Friend Function CodeUpToCurrentCodeLine() As String
        Dim result As String = String.Empty
        If CurrentModule.HasCurrentLine Then
            Dim nrLines As Integer
            ' Counting starts after the declaration lines, so the header is never returned.
            Dim startLine As Integer = Me.ProcBodyStartLine + Me.DeclarationLines
            nrLines = CodeContext.CurrentLine.LineNumber - startLine
            ' A new line is counted too; e.g. start 10 and cursor 14 give 4 lines, or 5.
            If CodeContext.CurrentLine.IsNewLine Then
                nrLines += 1
            End If
            ' Zero or fewer lines means the cursor is at or above the body, giving an empty
            ' string.
            If nrLines > 0 Then
                result = CurrentModule.Lines(startLine, nrLines)
            End If
        End If
        Return result
    End Function

    Friend Sub New(ByVal textOfProc As String, ByVal proc As CurrentModule.Proc)
        MyBase.New(textOfProc, proc)

    End Sub

End Class
