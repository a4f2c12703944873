' Menu button that records a class name and an object type read from its XML element.
Imports System.Windows.Forms
Imports System.Xml.Linq

Public Class CommandBarButtonGenerateClass

    Inherits CommandBarButton

    Private _reflectedObjectType As String = ""

    Private _name As String = ""
    Private _class As VBAClass = Nothing

    Friend Overrides Sub Parse(element As XElement)
        If element IsNot Nothing AndAlso element.HasAttributes Then
            ' An attribute called name, in any case, sets _name. Any other attribute's name
            ' becomes the type, and its value fills _name only while _name is still empty.
            For Each attr In element.Attributes
                If attr.Name.ToString.ToLower = "name" Then
                    Me._name = attr.Value
                Else
                    Me._reflectedObjectType = attr.Name.ToString
                    If Me._name.Length = 0 Then
                        Me._name = attr.Value
                    End If
                End If
            Next
        End If
    End Sub

    Friend Sub Execute()
    End Sub

End Class
