' Launches the fragment editor program from the application folder, passing it the menu's folder
' and, when available, the code selected in the current module. Parse replaces the fragments
' folder set by the constructor with this control's path, and Execute creates that folder if
' needed before starting the editor.
Imports System.IO
Imports System.Windows.Forms

Class CommandBarButtonAddFragment
    Inherits CommandBarButton

    Private Const VBFragmentEditor As String = "vbfragmenteditor.exe"
    Private MenuFolder As String

    Public Sub New()
        MenuFolder = AppSettings.FragmentsFolder()
    End Sub

    Friend Overrides Sub Parse(ByVal element As System.Xml.Linq.XElement)
        MenuFolder = Helper.CommandBarControlPath(Me)
    End Sub

    Friend Sub Execute()
        Dim editorPath As String = Path.Combine(AppSettings.AppPath(), VBFragmentEditor)
        ' Without the editor executable the click does nothing.
        If Not File.Exists(editorPath) Then
            Exit Sub
        End If

        Dim startInfo As ProcessStartInfo
        Dim proc As Process = New Process()

        If Not Directory.Exists(MenuFolder) Then
            Try
                Directory.CreateDirectory(MenuFolder)
            Catch ex As Exception
                ' If the folder cannot be created the editor is not started.
                Exit Sub
            End Try
        End If

        startInfo = New ProcessStartInfo(editorPath)

        Dim Args As String = "/folder """ & MenuFolder & """"

        Dim selectedText = ""
        If CodeContext.HasCurrentModule() Then
            If CurrentModule.HasSelectedLines() Then
                selectedText = CodeContext.SelectedLines.SelectedText
            ElseIf CurrentModule.HasCurrentLine Then
                If CodeContext.CurrentLine.HasSelectedString() Then
                    selectedText = CodeContext.SelectedString.SelectedText
                End If
            End If
        End If

        ' Quotes are doubled so the text survives inside the quoted /text argument.
        selectedText = selectedText.Replace("""", """""")

        If selectedText.Length > 0 Then
            ' Line breaks travel as the marker [vbCrLf], so two selected lines arrive as
            ' "a[vbCrLf]b".
            selectedText = selectedText.Replace(vbCrLf, "[vbCrLf]")
            Args &= " /text """ + selectedText + """"
        End If

        startInfo.Arguments = Args
        proc.StartInfo = startInfo
        proc.Start()
        proc.Dispose()

    End Sub
End Class
