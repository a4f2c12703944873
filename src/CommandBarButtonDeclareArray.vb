''' <summary>
''' Declares an array at the current line. Parse reads the element type, with ampersands removed,
''' and whether the array is dynamic. Execute replaces the current line with the statement returned
''' by VariableDeclarer.DeclareVariable, and GetCode returns the same statement for the tooltip.
''' </summary>
Class CommandBarButtonDeclareArray
    Inherits CommandBarButton

    Private _VBAType As String
    Private _Dynamic As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Property VBAType() As String
        Get
            Return _VBAType
        End Get
        Set(ByVal value As String)
            _VBAType = value
        End Set
    End Property

    Friend Property Dynamic() As Boolean
        Get
            Return _Dynamic
        End Get
        Set(ByVal value As Boolean)
            _Dynamic = value
        End Set
    End Property

    Friend Overrides Sub Parse(ByVal element As System.Xml.Linq.XElement)
        ' Both Type and Dynamic attributes are read directly, so each must be present on the
        ' element.
        VBAType = element.Attribute("Type").Value.Replace("&", "")
        ' Dynamic is True only for the exact text "True"; "true" or "1" give False.
        Dynamic = element.Attribute("Dynamic").Value = "True"
    End Sub

    Friend Sub Execute()
        If CodeContext.HasCurrentModule AndAlso CurrentModule.HasCurrentLine Then
            Dim dimStatement As String
            dimStatement = VariableDeclarer.DeclareVariable(VBAType, Dynamic, Me)
            ' A Nothing result leaves the current line unchanged.
            If dimStatement IsNot Nothing Then
                CodeContext.CurrentLine.ReplaceLine(dimStatement)
            End If
        End If
    End Sub

    Friend Function GetCode() As String
        ' The cursor marker only matters on insert, so it is removed from the tooltip text. Where no
        ' declaration fits, the tooltip shows no code.
        Return If(VariableDeclarer.DeclareVariable(VBAType, Dynamic, Me), "").Replace("<cursor>", "")
    End Function
End Class
