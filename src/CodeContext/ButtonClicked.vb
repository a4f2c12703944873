Namespace CodeContext

    Friend Module ButtonClicked
        Public Property Product As CodeContext.pProduct

        ''' <summary>
        ''' Both entry points set the same value, so Product is always fenrodex.
        ''' </summary>
        Friend Sub Initialize()
            Product = CodeContext.pProduct.fenrodex
        End Sub

        Friend Sub DefineProduct(button As CommandBarButton)
            Product = CodeContext.pProduct.fenrodex
        End Sub

    End Module

End Namespace
