''' <summary>
''' Groups bracketed string tokens naming standard user folders, shared as Friend constants within
''' the assembly.
''' </summary>
Public Class Folders
#Region "Constants"
    Friend Const MyDocuments As String = "[My Documents]"
    Friend Const MyMusic As String = "[My Music]"
    Friend Const MyPictures As String = "[My Pictures]"
    Friend Const MyVideos As String = "[My Videos]"
    Friend Const Desktop As String = "[Desktop]"
    Friend Const ApplicationData As String = "[Application Data]"
#End Region
End Class
