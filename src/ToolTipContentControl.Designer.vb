<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ToolTipContentControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.rtb = New fenrodex.ToolTipContentControl.OpaqueRichTextBox()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelTitle = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'rtb
        '
        Me.rtb.BackColor = System.Drawing.Color.Transparent
        Me.rtb.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtb.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.rtb.Enabled = False
        Me.rtb.Image = Nothing
        Me.rtb.Location = New System.Drawing.Point(3, 22)
        Me.rtb.Name = "rtb"
        Me.rtb.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.rtb.Size = New System.Drawing.Size(185, 22)
        Me.rtb.TabIndex = 0
        Me.rtb.Text = ""
        Me.rtb.UseWaitCursor = True
        '
        'LinkLabelHelp
        '
        Me.LinkLabelHelp.AutoSize = True
        Me.LinkLabelHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.LinkLabelHelp.Location = New System.Drawing.Point(0, 53)
        Me.LinkLabelHelp.Margin = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.LinkLabelHelp.Name = "LinkLabelHelp"
        Me.LinkLabelHelp.Size = New System.Drawing.Size(29, 13)
        Me.LinkLabelHelp.TabIndex = 1
        Me.LinkLabelHelp.TabStop = True
        Me.LinkLabelHelp.Text = "Help"
        '
        'LinkLabelTitle
        '
        Me.LinkLabelTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LinkLabelTitle.Location = New System.Drawing.Point(3, 4)
        Me.LinkLabelTitle.Margin = New System.Windows.Forms.Padding(6)
        Me.LinkLabelTitle.Name = "LinkLabelTitle"
        Me.LinkLabelTitle.Size = New System.Drawing.Size(184, 12)
        Me.LinkLabelTitle.TabIndex = 0
        Me.LinkLabelTitle.TabStop = True
        Me.LinkLabelTitle.Text = "Click me"
        '
        'ToolTipContentControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LinkLabelTitle)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.rtb)
        Me.Name = "ToolTipContentControl"
        Me.Size = New System.Drawing.Size(192, 66)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rtb As fenrodex.ToolTipContentControl.OpaqueRichTextBox
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelTitle As System.Windows.Forms.LinkLabel

End Class
