Attribute VB_Name = "fileutil"
Option Explicit

Public Function FileExists(ByVal FileName As String) As Boolean
    On Error Resume Next
    FileExists = ((GetAttr(FileName) And vbDirectory) = 0)
End Function

Public Function ReadTextFile(ByVal FileName As String) As String
    Dim intFile As Integer
    Dim strText As String
    intFile = FreeFile
    Open FileName For Binary Access Read As #intFile
    strText = Space$(LOF(intFile))
    Get #intFile, , strText
    Close #intFile
    ReadTextFile = strText
End Function

Public Sub WriteTextFile(ByVal FileName As String, ByVal Text As String)
    Dim intFile As Integer
    intFile = FreeFile
    Open FileName For Output As #intFile
    Print #intFile, Text;
    Close #intFile
End Sub
