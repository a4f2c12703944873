Attribute VB_Name = "Module1"
' Sample standard module: a greeting built from a list of names.
Option Explicit

Private Const Separator As String = ", "
Private mCount As Long
Public Names As Collection

' Fills the list and shows the greeting.
Public Sub Main()
    Dim message As String
    Set Names = New Collection
    With Names
        .Add "Ada"
        .Add "Grace"
    End With
    message = Greeting(Names)
    ShowMessage message
End Sub

' Joins the names behind "Hello".
Private Function Greeting(ByVal list As Collection) As String
    Dim item As Variant
    Dim text As String
    For Each item In list
        If Len(text) > 0 Then text = text & Separator
        text = text & item
    Next item
    mCount = list.Count
    Greeting = "Hello " & text
End Function

Private Sub ShowMessage(ByVal message As String)
    MsgBox message, vbInformation, "Module1"
End Sub
