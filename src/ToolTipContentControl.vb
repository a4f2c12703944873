''' <summary>
''' Hosts a designer-built rich text box named rtb in a user control, seeds it with the
''' constructor's text and publishes it through the RichTextBox property. The nested
''' OpaqueRichTextBox subclass turns on opaque painting with transparent back color support and
''' starts transparent.
''' </summary>
Public Class ToolTipContentControl
    Inherits UserControl

#Region "Properties"
    Friend Property RichTextBox As RichTextBox = Nothing
#End Region


    Public Class OpaqueRichTextBox
        Inherits RichTextBox

        Private TransparentImage As Image
        Private Shared ReadOnly DefaultBackground As Color = Color.Transparent

        Public Sub New()
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            ' Opaque tells WinForms the control paints its whole area, so the background is not
            ' erased first.
            Me.SetStyle(ControlStyles.Opaque, True)
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            BackColor = DefaultBackground
        End Sub

        Public Overrides Property BackColor() As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(ByVal value As Color)
                MyBase.BackColor = value
            End Set
        End Property

        Public Property Image() As Image
            Get
                Return TransparentImage
            End Get
            Set(ByVal value As Image)
                TransparentImage = value
                Invalidate()
            End Set
        End Property

        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim createparms As CreateParams = MyBase.CreateParams
                ' Or keeps the base class's extended style bits and only adds bit 32.
                createparms.ExStyle = createparms.ExStyle Or 32
                Return createparms
            End Get
        End Property

        Public Function ShouldSerializeBackColor() As Boolean
            ' The designer serializes BackColor only when it differs from the transparent default.
            Return BackColor <> DefaultBackground
        End Function

        Public Sub ResetBackground()
            BackColor = DefaultBackground
        End Sub

    End Class

    Public Sub New(textValue As String)

        ' La llamada a InitializeComponent() es necesaria para el diseñador.
        InitializeComponent()
        ' Assigned after InitializeComponent, which creates rtb; before that call it would still
        ' be Nothing.
        RichTextBox = Me.rtb
        Me.rtb.Text = textValue

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
End Class
