' Stand-in for the Licensing library, whose licence server cannot be had here. It knows one
' product, fenrodex, which is never licensed: every validation and activation is refused.

Namespace Licensing
    Public Enum LicenseState
        lsNoLicense
        lsInvalidLicense
        lsLicensed
        lsTrialExpired
        lsTrialRunning
    End Enum

    Public Class LicenseItem
        Public Property ProductId As Integer
        Public Property Name As String
        Public Property FullName As String
        Public Property LicenseState As LicenseState = LicenseState.lsNoLicense
        Public Property LicenseExpirationDate As Date = Date.MinValue
    End Class

    Public Class LicManager
        Public Shared Event LicenseValidationThreadComplete As EventHandler

        Public Shared ReadOnly Property LicenseItems As New List(Of LicenseItem) From {
            New LicenseItem With {.ProductId = 2, .Name = "fenrodex", .FullName = "fenrodex"}}

        ''' <summary>Validation asks the server, which refuses: each item is left unlicensed.</summary>
        Public Shared Sub BeginLicenseValidation()
            Dim validation As New Threading.Thread(
                Sub()
                    For Each item In LicenseItems
                        item.LicenseState = LicenseState.lsNoLicense
                        RaiseEvent LicenseValidationThreadComplete(item, EventArgs.Empty)
                    Next
                End Sub)
            validation.IsBackground = True
            validation.Start()
        End Sub

        ''' <summary>No product is licensed, so no feature is allowed.</summary>
        Public Shared Function Allowed(feature As Object) As Boolean
            Return False
        End Function

        Public Shared Sub ActivateLicense(item As LicenseItem, key As String)
            item.LicenseState = If(String.IsNullOrEmpty(key), LicenseState.lsNoLicense, LicenseState.lsInvalidLicense)
            RaiseEvent LicenseValidationThreadComplete(item, EventArgs.Empty)
        End Sub

        Public Shared Function GetHardwareId() As String
            Dim hash = Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & Environment.UserName))
            Return BitConverter.ToString(hash, 0, 8)
        End Function
    End Class
End Namespace
