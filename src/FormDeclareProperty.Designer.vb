<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormDeclareProperty
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.TextBoxName = New System.Windows.Forms.TextBox()
        Me.LabelName = New System.Windows.Forms.Label()
        Me.chkGet = New System.Windows.Forms.CheckBox()
        Me.chkSet = New System.Windows.Forms.CheckBox()
        Me.rbtnPublic = New System.Windows.Forms.RadioButton()
        Me.rbtnPrivate = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Enabled = False
        Me.btnOk.Location = New System.Drawing.Point(75, 113)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(156, 113)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'TextBoxName
        '
        Me.TextBoxName.Location = New System.Drawing.Point(15, 25)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.Size = New System.Drawing.Size(216, 20)
        Me.TextBoxName.TabIndex = 0
        '
        'LabelName
        '
        Me.LabelName.AutoSize = True
        Me.LabelName.Location = New System.Drawing.Point(12, 9)
        Me.LabelName.Name = "LabelName"
        Me.LabelName.Size = New System.Drawing.Size(80, 13)
        Me.LabelName.TabIndex = 3
        Me.LabelName.Text = "Property &Name:"
        '
        'chkGet
        '
        Me.chkGet.AutoSize = True
        Me.chkGet.Checked = True
        Me.chkGet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGet.Location = New System.Drawing.Point(15, 54)
        Me.chkGet.Name = "chkGet"
        Me.chkGet.Size = New System.Drawing.Size(43, 17)
        Me.chkGet.TabIndex = 1
        Me.chkGet.Text = "&Get"
        Me.chkGet.UseVisualStyleBackColor = True
        '
        'chkSet
        '
        Me.chkSet.AutoSize = True
        Me.chkSet.Checked = True
        Me.chkSet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSet.Location = New System.Drawing.Point(15, 77)
        Me.chkSet.Name = "chkSet"
        Me.chkSet.Size = New System.Drawing.Size(42, 17)
        Me.chkSet.TabIndex = 2
        Me.chkSet.Text = "&Set"
        Me.chkSet.UseVisualStyleBackColor = True
        '
        'rbtnPublic
        '
        Me.rbtnPublic.AutoSize = True
        Me.rbtnPublic.Location = New System.Drawing.Point(156, 53)
        Me.rbtnPublic.Name = "rbtnPublic"
        Me.rbtnPublic.Size = New System.Drawing.Size(54, 17)
        Me.rbtnPublic.TabIndex = 3
        Me.rbtnPublic.TabStop = True
        Me.rbtnPublic.Text = "&Public"
        Me.rbtnPublic.UseVisualStyleBackColor = True
        '
        'rbtnPrivate
        '
        Me.rbtnPrivate.AutoSize = True
        Me.rbtnPrivate.Location = New System.Drawing.Point(156, 77)
        Me.rbtnPrivate.Name = "rbtnPrivate"
        Me.rbtnPrivate.Size = New System.Drawing.Size(58, 17)
        Me.rbtnPrivate.TabIndex = 4
        Me.rbtnPrivate.TabStop = True
        Me.rbtnPrivate.Text = "Pri&vate"
        Me.rbtnPrivate.UseVisualStyleBackColor = True
        '
        'FormDeclareProperty
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(243, 148)
        Me.Controls.Add(Me.rbtnPrivate)
        Me.Controls.Add(Me.rbtnPublic)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.chkSet)
        Me.Controls.Add(Me.chkGet)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.LabelName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormDeclareProperty"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Declare Property"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents chkGet As System.Windows.Forms.CheckBox
    Friend WithEvents chkSet As System.Windows.Forms.CheckBox
    Friend WithEvents rbtnPublic As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnPrivate As System.Windows.Forms.RadioButton
End Class
