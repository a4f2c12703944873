''' <summary>
''' Keep the names (each variable, object name) we want to change the variable (and object) names
''' </summary>
''' <remarks></remarks>
Public Class ReturnVariableNames
    ''' <summary>
    ''' Dictionary of items from the AppName.AppVariableNames file
    ''' </summary>
    ''' <remarks></remarks>
    Public variableNames As Dictionary(Of String, String)

    ''' <summary>
    ''' Private so that instances come only from GetInstance; the settings file is read once, when
    ''' the first instance is built.
    ''' </summary>
    Private Sub New()
        variableNames = New Dictionary(Of String, String)

        If variableNames.Count = 0 Then
            Using r As New IO.StreamReader(AppSettings.AppVariableNamesFile)
                Do While r.Peek() <> -1
                    Dim l As String = r.ReadLine()
                    ' Only lines with exactly one "=" are used; "a=b=c" splits into three parts
                    ' and is skipped, as is a line with no "=".
                    Dim splitedLine As String() = l.Split(New Char() {"="c})

                    If splitedLine.Length = 2 Then
                        'Not a comment
                        If Not splitedLine(0).Trim.StartsWith(";") Then
                            Dim prevName As String = splitedLine(0).Trim
                            Dim newName As String = splitedLine(1).Trim
                            ' The first pair for a name wins; later duplicates in the file are
                            ' ignored.
                            If Not variableNames.ContainsKey(prevName) Then
                                variableNames.Add(prevName, newName)
                            End If
                        End If
                    End If

                Loop
            End Using
        End If
    End Sub

#Region " Singleton Pattern "
    Shared _Instance As ReturnVariableNames

    Public Shared Function GetInstance() As ReturnVariableNames

        ' Built lazily on the first call, so later edits to the file are not seen.
        If _Instance Is Nothing Then
            _Instance = New ReturnVariableNames
        End If

        GetInstance = _Instance

    End Function
#End Region
End Class
