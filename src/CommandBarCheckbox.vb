' Creates a checkable menu item in the drop-down of its parent popup and flips its check mark on
' each click. Parse builds the item, then for the first SwitchPreference child constructs
' Inherited and hands it that element by reflection. Each click flips the check and then calls
' Inherited's Execute the same way, reporting any error.
Imports System.Windows.Forms
Imports System.Xml.Linq

Public Class CommandBarCheckbox
    Inherits CommandBarControl

#Region "Constants"

    Friend Const SwitchPreference As String = "SwitchPreference"

#End Region


#Region "Public Methods"

    Friend Overridable Sub Parse(ByVal element As XElement)
        ' Parent must be a CommandBarPopup or the cast throws; when the popup has no menu item, no
        ' item is created here.
        If CType(Parent, CommandBarPopup).MenuItem IsNot Nothing Then
            Dim ind As Integer = Index
            ' A negative Index appends the item at the end of the drop-down.
            If ind < 0 Then
                ind = CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Count
            End If

            If Me.BeginGroup Then
                CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(ind, New ToolStripSeparator)
                ' The separator takes position ind, so the item goes one slot later, right after
                ' it.
                ind = ind + 1
            End If

            MenuItem = New ToolStripMenuItem()
            MenuItem.Text = Caption
            MenuItem.ToolTipText = ToolTipText

            If Style = MsoButtonStyle.msoButtonIconAndCaption Then
                MenuItem.Image = Image
            End If

            CType(Parent, CommandBarPopup).MenuItem.DropDownItems.Insert(ind, MenuItem)
        End If

        If element.HasElements Then
            For Each item In element.Elements
                Select Case item.Name
                    Case SwitchPreference
                        Inherited = Helper.Construct(Of CommandBarCheckbox, CommandBarCheckboxSwitchPreference)(Me)
                End Select

                If Inherited IsNot Nothing Then
                    Dim p() As Object = {item}
                    ' NonPublic is included because Parse is declared Friend, which reflection
                    ' does not treat as public.
                    Inherited.GetType().InvokeMember("Parse", _
                        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or _
                        Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod, _
                        Nothing, Inherited, p)

                    Exit For
                End If

            Next
        End If

        AddHandlerButtonClick()
    End Sub

#End Region

#Region "Private Methods"

    Friend Sub AddHandlerButtonClick()
        If MenuItem IsNot Nothing Then AddHandler MenuItem.Click, AddressOf MenuItem_Click
    End Sub

    Friend Sub RemoveHandlerButtonClick()
        If MenuItem IsNot Nothing Then RemoveHandler MenuItem.Click, AddressOf MenuItem_Click
    End Sub

    Private Sub MenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The check flips before Execute runs, so Execute is called after the new state is set.
        MenuItem.Checked = Not MenuItem.Checked

        If Inherited IsNot Nothing Then
            Try
                Inherited.GetType().InvokeMember("Execute", _
                                                 Reflection.BindingFlags.Instance Or _
                                                 Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or _
                                                 Reflection.BindingFlags.InvokeMethod, _
                                                 Nothing, Inherited, Nothing)

            Catch ex As Exception
                ' Exceptions from the invoked method arrive wrapped by reflection and are reported
                ' here instead of escaping the click handler.
                Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", _
                            "The action you requested was not performed.")
            End Try
        End If
    End Sub

#End Region

#Region "IDisposable"

    Private disposed As Boolean = False

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                ' The click handler is removed before the item is disposed; the disposed flag
                ' turns repeat calls into no-ops.
                RemoveHandlerButtonClick()
                If MenuItem IsNot Nothing Then MenuItem.Dispose()
            End If
        End If

        disposed = True
    End Sub
#End Region

End Class
