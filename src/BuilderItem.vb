Option Explicit On

Friend Class BuilderItem

    Friend Property Name As String
    Friend Property DataType As String
    Friend Property ControlType As String
    ''' <summary>
    ''' Kept as String, not Boolean, so code that reads it must compare text.
    ''' </summary>
    Friend Property Required As String

    ''' <summary>
    ''' Leaves all four properties Nothing until the caller assigns them.
    ''' </summary>
    Friend Sub New()
    End Sub

    Friend Sub New(name As String, dataType As String, controlType As String, required As Boolean)
        Me.Name = name
        Me.DataType = dataType
        Me.ControlType = controlType
        ' Stored as text, "True" or "False".
        Me.Required = CStr(required)
    End Sub
End Class
