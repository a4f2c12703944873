''' <summary>
''' Menu button that asks for a name and adds a class module with that name to the active project.
''' The name must first be well formed and unused. Every rejection is raised as an exception and
''' shown by the single handler at the end, which also catches failures in Add or in renaming.
''' </summary>
Public Class CommandBarButtonInsertClassModule

    Inherits CommandBarButton

    Friend Overrides Sub Parse(element As XElement)
    End Sub

    Friend Sub Execute()
        Dim className = InputBox("Give Name", "Insert  new class")
        If String.IsNullOrEmpty(className) Then
            Exit Sub
        End If
        Dim newClass As VBIDE.VBComponent = Nothing
        ' A Unicode letter followed by one or more word characters, so with the length check a
        ' name has 2 to 31 characters: "Customer1" passes, while "1Customer" and "My Class" fail.
        Dim regexTest = "^\p{L}[\w]+$"
        Try
            If Not System.Text.RegularExpressions.Regex.IsMatch(className, regexTest) OrElse className.Length > 31 Then
                Throw New Exception("Not a legal object name")
            ElseIf String.Equals(Connect.CurrentVBE.ActiveVBProject.Name, className, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("Name conflicts with VBE Project name")
            End If
            ' Comparisons ignore case, so "customer" clashes with an existing "Customer".
            For Each module1 As VBIDE.VBComponent In Connect.CurrentVBE.ActiveVBProject.VBComponents
                If String.Equals(module1.Name, className, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception("Name conflicts with existing module")
                End If
            Next
            For Each reference As VBIDE.Reference In Connect.CurrentVBE.ActiveVBProject.References
                If String.Equals(reference.Name, className, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception("Name conflicts with  object library")
                End If
            Next
            newClass = Connect.CurrentVBE.ActiveVBProject.VBComponents.Add(VBIDE.vbext_ComponentType.vbext_ct_ClassModule)
            newClass.Name = className
            newClass.Activate()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "Incorrect class name", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

End Class
