Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The images of My/Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("fenrodex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property DeleteDisabled() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DeleteDisabled"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DeleteNormal() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DeleteNormal"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DeletePressed() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DeletePressed"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
