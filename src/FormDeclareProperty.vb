''' <summary>
''' A dialog that collects a property name, a public or private access choice, and whether to
''' generate Get and Set. Its read-only properties read the controls directly, so callers read them
''' after the dialog closes. OK is enabled only once a name is typed, and it returns
''' DialogResult.Yes.
''' </summary>
Public Class FormDeclareProperty

    Friend ReadOnly Property UseGet As Boolean
        Get
            Return chkGet.Checked
        End Get
    End Property

    Friend ReadOnly Property UseSet As Boolean
        Get
            Return chkSet.Checked
        End Get
    End Property

    Friend ReadOnly Property UsePublic As Boolean
        Get
            Return rbtnPublic.Checked
        End Get
    End Property

    Friend ReadOnly Property UsePrivate As Boolean
        Get
            Return rbtnPrivate.Checked
        End Get
    End Property

    Friend ReadOnly Property PropertyName As String
        Get
            Return TextBoxName.Text
        End Get
    End Property

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' On a form shown with ShowDialog, setting DialogResult closes the form.
        DialogResult = Windows.Forms.DialogResult.Yes
    End Sub

    Private Sub TextBoxName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxName.TextChanged
        ' Only null or empty text is checked, so a name of spaces still enables OK.
        btnOk.Enabled = Not String.IsNullOrEmpty(TextBoxName.Text)
    End Sub

    Private Sub rbtnPublic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnPublic.CheckedChanged

    End Sub
End Class
