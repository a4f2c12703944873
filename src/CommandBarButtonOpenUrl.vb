' Opens the Url attribute through Process.Start, which hands it to the shell's default handler; an
' empty or missing Url does nothing.
Imports System.Xml.Linq

Friend Class CommandBarButtonOpenUrl
    Inherits CommandBarButton

    Friend Url As String = ""

    Public Sub New()


    End Sub

    Friend Overrides Sub Parse(ByVal element As XElement)
        If element.Attribute("Url") IsNot Nothing Then
            Url = element.Attribute("Url").Value
        End If
    End Sub

    Friend Sub Execute()
        If Not String.IsNullOrEmpty(Url) Then
            System.Diagnostics.Process.Start(Url)
        End If
    End Sub

End Class
