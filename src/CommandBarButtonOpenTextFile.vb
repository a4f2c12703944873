' Opens a configured text file in Notepad, after expanding the same "[My Documents]" and
' "[Application Data]" placeholders as the folder button. Execute does nothing when the file's
' directory is missing and creates an empty file when only the file is missing.
Imports System.Xml.Linq
Imports System.IO

Friend Class CommandBarButtonOpenTextFile
    Inherits CommandBarButton

    Private Filename As String = ""

    Public Sub New()
        MyBase.New()
    End Sub


    Friend Overrides Sub Parse(ByVal element As XElement)
        If element.Attribute("File") IsNot Nothing Then
            Filename = _
                element.Attribute("File").Value.Replace("[My Documents]", System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)).Replace("[Application Data]", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        End If
    End Sub

    Friend Sub Execute()
        If Not String.IsNullOrEmpty(Filename) Then

            If Not Directory.Exists(Path.GetDirectoryName(Filename)) Then
                Exit Sub
            End If

            If Not File.Exists(Filename) Then
                ' The Using block closes the new file's stream at once, so the file is not held
                ' open when Notepad starts.
                Using (File.Create(Filename))
                End Using
            End If

            Dim p As New System.Diagnostics.Process()
            Dim psi As New System.Diagnostics.ProcessStartInfo("notepad.exe")
            psi.Arguments = Filename
            p.StartInfo = psi
            p.Start()

        End If
    End Sub
End Class
