<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlCodeExplorer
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ControlCodeExplorer))
        Me.tvCodeExplorer = New ControlCodeExplorer.FlickerFreeTreeView()
        Me.ilIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'tvCodeExplorer
        '
        Me.tvCodeExplorer.AllowDrop = True
        Me.tvCodeExplorer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvCodeExplorer.HideSelection = False
        Me.tvCodeExplorer.Location = New System.Drawing.Point(0, 0)
        Me.tvCodeExplorer.Name = "tvCodeExplorer"
        Me.tvCodeExplorer.Size = New System.Drawing.Size(150, 150)
        Me.tvCodeExplorer.TabIndex = 0
        '
        'ilIcons
        '
        Me.ilIcons.ImageStream = CType(resources.GetObject("ilIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.ilIcons.Images.SetKeyName(0, "FolderClosed")
        Me.ilIcons.Images.SetKeyName(1, "FolderOpen")
        Me.ilIcons.Images.SetKeyName(2, "Project")
        Me.ilIcons.Images.SetKeyName(3, "UserForm")
        Me.ilIcons.Images.SetKeyName(4, "Report")
        Me.ilIcons.Images.SetKeyName(5, "Chart")
        Me.ilIcons.Images.SetKeyName(6, "Class")
        Me.ilIcons.Images.SetKeyName(7, "Document")
        Me.ilIcons.Images.SetKeyName(8, "Module")
        Me.ilIcons.Images.SetKeyName(9, "Worksheet")
        Me.ilIcons.Images.SetKeyName(10, "Workbook")
        Me.ilIcons.Images.SetKeyName(11, "CodeItem")
        Me.ilIcons.Images.SetKeyName(12, "Form")
        Me.ilIcons.Images.SetKeyName(13, "MDIForm")
        Me.ilIcons.Images.SetKeyName(14, "PropertyPage")
        Me.ilIcons.Images.SetKeyName(15, "UserControl")
        Me.ilIcons.Images.SetKeyName(16, "Designer")
        Me.ilIcons.Images.SetKeyName(17, "UserDocument")
        '
        'ControlCodeExplorer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tvCodeExplorer)
        Me.DoubleBuffered = True
        Me.Name = "ControlCodeExplorer"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ilIcons As System.Windows.Forms.ImageList
    Friend WithEvents tvCodeExplorer As ControlCodeExplorer.FlickerFreeTreeView

End Class
