Namespace CodeContext
Friend Module SelectedString
#Region "Properties"

    Friend Property StartColumn As Integer = 0
    Friend Property EndColumn As Integer = 0
    Friend Property SelectedText As String = ""

#End Region

#Region "Functions"

    ''' <summary>
    ''' Rebuilds the selection state from the current module; the properties are reset first, so
    ''' without a current line or selected string they stay 0, 0 and "".
    ''' </summary>
    Friend Sub Initialize()
        StartColumn = 0
        EndColumn = 0
        SelectedText = ""
        If CurrentModule.HasCurrentLine Then
            If CurrentLine.HasSelectedString Then
                ' Both columns come from the module's selected area, but the text is cut from the
                ' single line at CurrentLine.LineNumber.
                StartColumn = CurrentModule.SelectedArea.StartColumn
                EndColumn = CurrentModule.SelectedArea.EndColumn
                ' Columns are 1-based and EndColumn is exclusive, so StartColumn 3 and EndColumn 7
                ' take four characters from index 2.
                SelectedText = CurrentModule.Lines(CurrentLine.LineNumber, 1).Substring(StartColumn - 1, EndColumn - StartColumn)
            End If
        End If
    End Sub

#End Region

End Module
End Namespace
