''' <summary>
''' The document object of a tool window: the IDE creates it from its ProgId and the add-in places
''' its own control into it.
''' </summary>
<Runtime.InteropServices.ProgId("fenrodex.UserControlHost"), Runtime.InteropServices.ComVisible(True)> _
Public Class UserControlHost
    Inherits UserControl

    Friend Sub AddUserControl(control As UserControl)
        control.Dock = DockStyle.Fill
        Controls.Add(control)
    End Sub
End Class
