''' <summary>
''' Asks the user to buy a license: the constructor fills the window title, label and button
''' captions from optional arguments and stores a purchase address, and clicking the button opens
''' that address, then closes the dialog with an OK result.
''' </summary>
Public Class LicMessage
    Private _url As String = _
        "https://secure.shareit.com/shareit/checkout.html?productid=PRODUCT_ID"

    Friend Sub New( _
            Optional ByVal LabelText As String = "This feature is not available because your trial period has expired. To use this feature you need to buy a license.", _
            Optional ByVal TitleText As String = "Not licensed", _
            Optional ByVal ButtonText As String = "Buy", _
            Optional ByVal Url As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = TitleText
        MyClass.Label.Text = LabelText
        MyClass.OK_Button.Text = ButtonText

        ' An empty or missing Url argument falls back to the built-in checkout address, so _url is
        ' never left empty.
        If String.IsNullOrEmpty(Url) Then
            Url = "https://secure.shareit.com/shareit/checkout.html?productid=PRODUCT_ID"
        End If

        _url = Url
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Not String.IsNullOrEmpty(_url) Then
            Process.Start(_url)
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
