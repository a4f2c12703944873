' Keeps a snapshot of the active module's selection: Initialize copies the selected lines and text
' and, when lines are selected, the selection's start and end coordinates.
Namespace CodeContext
Friend Module SelectedLines
#Region "Properties"

    Friend Property Lines As String() = New String() {}
    Friend Property SelectedText As String = ""
    Friend Property StartLine As Integer = 0
    Friend Property EndLine As Integer = 0
    Friend Property StartColumn As Integer = 0
    Friend Property EndColumn As Integer = 0

    Friend ReadOnly Property HasCommentLine As Boolean
        Get
            Dim result As Boolean = False
            ' Nothing entries are skipped, the first line starting with an apostrophe or REM plus
            ' a space ends the search, and an empty array gives False.
            For Each line As String In Lines
                If line IsNot Nothing Then
                    result = (line.Trim.StartsWith("'") OrElse
                              line.TrimStart.ToUpper.StartsWith("REM "))
                    If result Then
                        Exit For
                    End If
                End If
            Next
            Return result
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' The coordinates fall back to 0 when no module is current or no lines are selected, while
    ''' Lines and SelectedText are still copied.
    ''' </summary>
    Friend Sub Initialize()
        StartLine = 0
        EndLine = 0
        StartColumn = 0
        EndColumn = 0
        Lines = CurrentModule.SelectedLines
        SelectedText = CurrentModule.SelectedString
        If HasCurrentModule AndAlso
           CurrentModule.HasSelectedLines Then
            StartLine = CurrentModule.SelectedArea.StartLine
            EndLine = CurrentModule.SelectedArea.EndLine
            StartColumn = CurrentModule.SelectedArea.StartColumn
            EndColumn = CurrentModule.SelectedArea.EndColumn
        End If
    End Sub

#End Region

End Module
End Namespace
