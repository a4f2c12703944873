' Opens the element's Url through the shell when the button is clicked.
Imports System.Diagnostics
Public Class CommandBarButtonMSOOpenUrl
    Inherits CommandBarButtonMSO

    Friend Url As String = ""

    Friend Overrides Sub Parse(element As XElement)
        If Not element.Attribute("Url") Is Nothing Then
            Me.Url = element.Attribute("Url").Value
        End If
    End Sub

    Friend Sub Execute()
        ' Without a Url attribute, Url stays empty and the click does nothing.
        If Not String.IsNullOrEmpty(Me.Url) Then
            Process.Start(Me.Url)
        End If
    End Sub
End Class
