<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConstructor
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
        TableLayoutPanel1 = New TableLayoutPanel()
        Cancel_Button = New Button()
        Help_Button = New Button()
        OK_Button = New Button()
        txtObjectName = New TextBox()
        txtName = New System.Windows.Forms.Label()
        GroupBoxFields = New GroupBox()
        grdControls = New DataGridView()
        txtControlName = New DataGridViewTextBoxColumn()
        cboDataType = New DataGridViewComboBoxColumn()
        cboControlType = New DataGridViewComboBoxColumn()
        chkRequired = New DataGridViewCheckBoxColumn()
        ButtonSelectNames = New Button()
        TableLayoutPanel1.SuspendLayout()
        GroupBoxFields.SuspendLayout()
        CType(grdControls, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'TableLayoutPanel1
        '
        TableLayoutPanel1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        TableLayoutPanel1.ColumnCount = 3
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33333F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33333F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33333F))
        TableLayoutPanel1.Controls.Add(Cancel_Button, 1, 0)
        TableLayoutPanel1.Controls.Add(Help_Button, 2, 0)
        TableLayoutPanel1.Controls.Add(OK_Button, 0, 0)
        TableLayoutPanel1.Location = New Point(297, 264)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 29.0F))
        TableLayoutPanel1.Size = New Size(232, 29)
        TableLayoutPanel1.TabIndex = 4
        '
        'Cancel_Button
        '
        Cancel_Button.Anchor = AnchorStyles.None
        Cancel_Button.DialogResult = DialogResult.Cancel
        Cancel_Button.Location = New Point(82, 3)
        Cancel_Button.Name = "Cancel_Button"
        Cancel_Button.Size = New Size(66, 23)
        Cancel_Button.TabIndex = 7
        Cancel_Button.Text = "Cancel"
        '
        'Help_Button
        '
        Help_Button.Anchor = AnchorStyles.None
        Help_Button.Location = New Point(159, 3)
        Help_Button.Name = "Help_Button"
        Help_Button.Size = New Size(67, 23)
        Help_Button.TabIndex = 8
        Help_Button.Text = "&Help"
        '
        'OK_Button
        '
        OK_Button.Anchor = AnchorStyles.None
        OK_Button.Enabled = False
        OK_Button.Location = New Point(5, 3)
        OK_Button.Name = "OK_Button"
        OK_Button.Size = New Size(66, 23)
        OK_Button.TabIndex = 6
        OK_Button.Text = "&Create"
        '
        'txtObjectName
        '
        txtObjectName.Location = New Point(113, 12)
        txtObjectName.Name = "txtObjectName"
        txtObjectName.Size = New Size(307, 20)
        txtObjectName.TabIndex = 1
        '
        'txtName
        '
        txtName.AutoSize = True
        txtName.Location = New Point(21, 15)
        txtName.Name = "txtName"
        txtName.Size = New Size(38, 13)
        txtName.TabIndex = 0
        txtName.Text = "&Name:"
        '
        'GroupBoxFields
        '
        GroupBoxFields.Controls.Add(grdControls)
        GroupBoxFields.Location = New Point(24, 49)
        GroupBoxFields.Name = "GroupBoxFields"
        GroupBoxFields.Size = New Size(505, 203)
        GroupBoxFields.TabIndex = 2
        GroupBoxFields.TabStop = False
        GroupBoxFields.Text = "Controls"
        '
        'grdControls
        '
        grdControls.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdControls.Columns.AddRange(New DataGridViewColumn() {txtControlName, cboDataType, cboControlType, chkRequired})
        grdControls.Location = New Point(6, 19)
        grdControls.Name = "grdControls"
        grdControls.Size = New Size(490, 178)
        grdControls.TabIndex = 0
        '
        'txtControlName
        '
        txtControlName.HeaderText = "Name"
        txtControlName.Name = "txtControlName"
        txtControlName.Width = 142
        '
        'cboDataType
        '
        cboDataType.HeaderText = "Data Type"
        cboDataType.Name = "cboDataType"
        cboDataType.Resizable = DataGridViewTriState.[True]
        cboDataType.SortMode = DataGridViewColumnSortMode.Automatic
        '
        'cboControlType
        '
        cboControlType.HeaderText = "Control Type"
        cboControlType.Name = "cboControlType"
        '
        'chkRequired
        '
        chkRequired.HeaderText = "Required"
        chkRequired.Name = "chkRequired"
        chkRequired.Width = 55
        '
        'ButtonSelectNames
        '
        ButtonSelectNames.Anchor = AnchorStyles.None
        ButtonSelectNames.Location = New Point(24, 267)
        ButtonSelectNames.Name = "ButtonSelectNames"
        ButtonSelectNames.Size = New Size(90, 23)
        ButtonSelectNames.TabIndex = 3
        ButtonSelectNames.Text = "&Select Names..."
        '
        'FormConstructor
        '
        AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(541, 305)
        Controls.Add(ButtonSelectNames)
        Controls.Add(GroupBoxFields)
        Controls.Add(txtName)
        Controls.Add(txtObjectName)
        Controls.Add(TableLayoutPanel1)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FormConstructor"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Builder"
        TableLayoutPanel1.ResumeLayout(False)
        GroupBoxFields.ResumeLayout(False)
        CType(grdControls, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents txtObjectName As TextBox
    Friend WithEvents txtName As System.Windows.Forms.Label
    Friend WithEvents GroupBoxFields As GroupBox
    Friend WithEvents grdControls As DataGridView
    Friend WithEvents txtControlName As DataGridViewTextBoxColumn
    Friend WithEvents cboDataType As DataGridViewComboBoxColumn
    Friend WithEvents cboControlType As DataGridViewComboBoxColumn
    Friend WithEvents chkRequired As DataGridViewCheckBoxColumn
    Friend WithEvents Help_Button As Button
    Friend WithEvents ButtonSelectNames As Button
End Class
