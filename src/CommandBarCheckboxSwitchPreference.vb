' Ties a check mark to a stored preference: Parse reads the Preference attribute and sets the
' check from the preference table, and Execute writes the current check back.
Imports System.Xml.Linq


Friend Class CommandBarCheckboxSwitchPreference
    Inherits CommandBarCheckbox

#Region "Private Fields"

    Private _preferenceName As String = ""

#End Region

#Region "Public Methods"

    Friend Overrides Sub Parse(ByVal element As XElement)
        If element.Attribute("Preference") IsNot Nothing Then
            _preferenceName = element.Attribute("Preference").Value

            If Preferences.preferenceTable.ContainsKey(_preferenceName) Then
                ' "-1" means checked and any other stored value unchecked; a name missing from the
                ' table leaves the check as it was.
                If Preferences.preferenceTable(_preferenceName) = "-1" Then
                    MenuItem.Checked = True
                Else
                    MenuItem.Checked = False
                End If
            End If

            If _preferenceName = Preferences.ShowCodeExplorer Then
                AppToolbar.CodeExplorerMenuItem = MenuItem
            End If

        End If
    End Sub

    Friend Sub Execute()
        Dim v As String = IIf(MenuItem.Checked, "-1", "0")
        Preferences.SetPreference(_preferenceName, v)
    End Sub

#End Region

End Class
