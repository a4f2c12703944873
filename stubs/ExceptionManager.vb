' Stand-in for the ExceptionManager library: it reports an exception to a log file and, where
' asked, in a window that does not block the caller.

Namespace ExceptionManager
    Public Class UnhandledExceptionManager
        Public Shared Property ParentProduct As String = ""
        Public Shared Property LogToFile As Boolean = True
        Public Shared Property DisplayDialog As Boolean = True
        Public Shared Property ParentAssembly As Assembly

        Public Shared ReadOnly Property LogFile As String
            Get
                Return Path.Combine(Path.GetTempPath(), ParentProduct & "-errors.log")
            End Get
        End Property

        Public Shared Sub ExceptionHandler(ex As Exception, whatHappened As String, howUserAffected As String, whatUserCanDo As String)
            Dim version As String = If(ParentAssembly Is Nothing, "", ParentAssembly.GetName().Version.ToString())
            Dim report As String = String.Join(Environment.NewLine, {Now.ToString("s") & " " & ParentProduct & " " & version, whatHappened, howUserAffected, whatUserCanDo, ex.ToString(), ""})
            Console.Error.WriteLine(report)
            If LogToFile Then File.AppendAllText(LogFile, report)
            If DisplayDialog AndAlso Application.OpenForms.Count > 0 Then
                Dim box As New Form With {.Text = ParentProduct & " error", .Width = 500, .Height = 300}
                box.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both, .Text = report})
                box.Show()
            End If
        End Sub
    End Class
End Namespace
