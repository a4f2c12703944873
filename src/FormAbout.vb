Imports System.Windows.Forms
Imports System.IO

Public NotInheritable Class FormAbout

#Region "Static declarations"
#End Region

#Region "Non-static declarations"

#Region "Form Activate"

    ''' <summary>
    ''' Its signature matches UpdateLicenseStatus, so Invoke can run that method on the form's
    ''' thread.
    ''' </summary>
    Private Delegate Sub UpdateLicenseStatusDelegate(productId As Integer, status As String)

    ''' <summary>
    ''' Updates every row whose tagged LicenseItem has this product id. It relies on each row's Tag
    ''' being a LicenseItem with a second subitem, which ShowLicenseStatus sets up.
    ''' </summary>
    Sub UpdateLicenseStatus(productId As Integer, status As String)
        For Each item As ListViewItem In Me.lvLicenseStatus.Items
            Dim licItem As LicenseItem = item.Tag
            If licItem.ProductId = productId Then
                item.SubItems(1).Text = status
            End If
        Next
    End Sub

#End Region

#Region "Form Load"

    Private Sub FormAbout_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Set the title of the form from fenrodex's own assembly, whatever the host is.
        Dim info As New ApplicationServices.AssemblyInfo(GetType(FormAbout).Assembly)
        Dim applicationTitle As String
        ' When no title attribute is set, the assembly file name without its extension is used
        ' instead.
        If info.Title <> "" Then
            applicationTitle = info.Title
        Else
            applicationTitle = System.IO.Path.GetFileNameWithoutExtension(info.AssemblyName)
        End If
        Me.Text = String.Format("About {0}", applicationTitle)

        ' Set the text to display on the link label.
        Me.LinkLabelSite.Text = "Code VB on the Web"

        ' Initialize all of the text displayed on the About Box.
        Me.LabelVersion.Text = String.Format("Version {0}", info.Version.ToString)
        Me.LabelCopyright.Text = info.Copyright

        ' Runs after the labels are set, so the list is filled last.
        ShowLicenseStatus()
    End Sub

#End Region

#Region "EndForm"

    Private Sub OKButton_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

#End Region

#Region "CodeVB on the Web"

    Private Sub LinkLabelSite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelSite.LinkClicked
        System.Diagnostics.Process.Start(AppSettings.AppPage)
    End Sub

#End Region

#Region "License management"

    Private Sub ShowLicenseStatus()
        ' The handler is subscribed before any rows exist, so a completion arriving earlier finds
        ' no row to update.
        AddHandler LicManager.LicenseValidationThreadComplete, AddressOf LicenseValidationComplete

        ' Only product id 2 is listed, and items named "subscription" are skipped, so each other
        ' matching item produces one row.
        Dim licItems As List(Of Integer) = New List(Of Integer) From {2}
        lvLicenseStatus.View = View.Details
        lvLicenseStatus.GridLines = True
        lvLicenseStatus.FullRowSelect = True
        lvLicenseStatus.HideSelection = False
        lvLicenseStatus.MultiSelect = False
        lvLicenseStatus.HeaderStyle = ColumnHeaderStyle.None

        lvLicenseStatus.Columns.Add("Product")
        lvLicenseStatus.Columns.Add("License status")

        For Each licProduct In licItems
            For Each licItem In LicManager.LicenseItems
                If licProduct = licItem.ProductId AndAlso licItem.Name <> "subscription" Then
                    Dim item As New ListViewItem
                    item.Tag = licItem

                    item.Text = licItem.FullName
                    item.SubItems.Add(GetLicenseStateString(licItem))

                    lvLicenseStatus.Items.Add(item)
                End If
            Next
        Next

        lvLicenseStatus.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        ' The status column takes the remaining list width, less a 10-pixel margin.
        lvLicenseStatus.Columns(1).Width = lvLicenseStatus.Width - lvLicenseStatus.Columns(0).Width - 10
    End Sub

    Private Sub lvLicenseStatus_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvLicenseStatus.ItemSelectionChanged
        ' Any selection is cleared at once, so the list behaves as read-only.
        If e.IsSelected Then
            e.Item.Selected = False
        End If
    End Sub

    Private Sub btnBuy_Click(sender As Object, e As EventArgs) Handles btnBuy.Click
        System.Diagnostics.Process.Start("https://secure.shareit.com/shareit/checkout.html?productid=YOUR_PRODUCT_ID")
    End Sub

    Private Sub btnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        ' Activates the first license item with an empty second argument.
        Dim licItem As LicenseItem = LicManager.LicenseItems(0)

        LicManager.ActivateLicense(licItem, "")
    End Sub

    Private Sub btnHardwareId_Click(sender As Object, e As EventArgs) Handles btnHardwareId.Click
        ' The wait cursor covers the hardware id lookup, and MessageBox blocks until the dialog is
        ' dismissed, after which the cursor is restored.
        Me.Cursor = Cursors.WaitCursor
        MessageBox.Show(LicManager.GetHardwareId(), "HardwareID", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Me.Cursor = Cursors.Default
    End Sub

    Private Function GetLicenseStateString(licItem As LicenseItem)
        Dim strStatus As String = ""

        ' Any state not listed here leaves the result as an empty string.
        Select Case licItem.LicenseState
            Case LicenseState.lsNoLicense
                strStatus = "NOT REGISTERED"
            Case LicenseState.lsInvalidLicense
                strStatus = "INVALID LICENSE"
            Case LicenseState.lsLicensed
                strStatus = "REGISTERED"
            Case LicenseState.lsTrialExpired
                ' The date reads month/day/year with no zero padding.
                strStatus = "TRIAL EXPIRED ON " & licItem.LicenseExpirationDate.Month.ToString & "/" & licItem.LicenseExpirationDate.Day.ToString & "/" & licItem.LicenseExpirationDate.Year.ToString
            Case LicenseState.lsTrialRunning
                ' Days truncates partial days and 1 is added, so an expiry 36 hours away shows 2
                ' days and one 12 hours away shows 1.
                strStatus = "TRIAL (" & (1 + (licItem.LicenseExpirationDate - Date.UtcNow).Days).ToString & " days remaining)"
        End Select

        Return strStatus
    End Function

    Private Sub LicenseValidationComplete(sender As Object, e As EventArgs)
        ' The sender is taken to be the LicenseItem that was just validated.
        Dim licItem As LicenseItem = sender

        Dim status As String = GetLicenseStateString(licItem)

        ' The update is skipped when the form has no window handle, because Invoke cannot marshal
        ' without one.
        If Me.IsHandleCreated Then
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateLicenseStatusDelegate(AddressOf UpdateLicenseStatus), licItem.ProductId, status)
            Else
                UpdateLicenseStatus(licItem.ProductId, status)
            End If
        End If
    End Sub

#End Region

#End Region

End Class
