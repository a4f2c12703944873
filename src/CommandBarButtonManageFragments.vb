''' <summary>
''' Opens the folder given by Helper.CommandBarControlPath for this control; XML attributes are
''' ignored.
''' </summary>
Friend Class CommandBarButtonManageFragments
    Inherits CommandBarButtonOpenFolder


    Public Sub New()
    End Sub


    Friend Overrides Sub Parse(ByVal element As System.Xml.Linq.XElement)
        Folder = Helper.CommandBarControlPath(Me)
    End Sub

End Class
