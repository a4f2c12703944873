''' <summary>
''' Declares a constant of the type read by Parse: Execute replaces the current line with the result
''' of ConstantDeclarer.DeclareConstant when it is not Nothing, and GetCode supplies the same text
''' for the tooltip.
''' </summary>
Class CommandBarButtonDeclareConstant
    Inherits CommandBarButton

    Private _VBAType As String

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

    Friend Overrides Sub Parse(ByVal element As System.Xml.Linq.XElement)
        VBAType = element.Attribute("Type").Value
    End Sub

    Friend Sub Execute()
        ' Both a current module and a current line are required; otherwise the click has no
        ' effect.
        If CodeContext.HasCurrentModule AndAlso CurrentModule.HasCurrentLine Then
            Dim constStatement As String
            constStatement = ConstantDeclarer.DeclareConstant(VBAType, Me)
            If constStatement IsNot Nothing Then
                CodeContext.CurrentLine.ReplaceLine(constStatement)
            End If
        End If
    End Sub

    Friend Function GetCode() As String
        ' The cursor marker is removed because this text is only shown. Where no constant fits, the
        ' tooltip shows no code.
        Return If(ConstantDeclarer.DeclareConstant(VBAType, Me), "").Replace("<cursor>", "")
    End Function

End Class
