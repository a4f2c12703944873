' Opens a folder named by the Folder attribute, where "[My Documents]" and "[Application Data]"
' become the user's Personal and ApplicationData folders. Execute creates the folder first when it
' is missing and returns without opening anything if that fails.
Imports System.Xml.Linq
Imports System.IO

Friend Class CommandBarButtonOpenFolder
    Inherits CommandBarButton

    Friend Folder As String = System.String.Empty

    Public Sub New()
        MyBase.New()
    End Sub


    Friend Overrides Sub Parse(ByVal element As XElement)
        If element.Attribute("Folder") IsNot Nothing Then
            Folder = _
                element.Attribute("Folder").Value.Replace("[My Documents]", System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)).Replace("[Application Data]", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        End If
    End Sub

    Friend Sub Execute()
        ' An empty Folder makes CreateDirectory throw, so nothing opens.
        If Not System.IO.Directory.Exists(Folder) Then
            Try
                System.IO.Directory.CreateDirectory(Folder)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        Dim p As New System.Diagnostics.Process()
        p.StartInfo.FileName = Folder
        p.Start()
    End Sub

End Class
