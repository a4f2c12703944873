' Converts a System.Drawing.Image into a COM IPictureDisp by deriving from AxHost, whose shared
' GetIPictureFromPicture helper is protected and so can only be reached from a derived class.
Imports  stdole
Imports System.Diagnostics.CodeAnalysis
Imports System.Security.Permissions
<SuppressMessage("Microsoft.Performance", "CA1812"), PermissionSet(SecurityAction.Demand, Name:="FullTrust")> Friend Class ConvertImage
    Inherits AxHost
    '-------------------------------------------------------------------'
    ' Add New Methods to the ConvertImage Class
    '-------------------------------------------------------------------'
    Public Sub New()
        ' AxHost's constructor requires a CLSID string.
        MyBase.New("87393494-a4fb-41aa-b56c-1479dfba1993")
    End Sub

    Public Shared Function Convert(ByVal Image As System.Drawing.Image) As IPictureDisp
        Convert = GetIPictureFromPicture(Image)
    End Function


End Class
