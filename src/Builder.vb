' ClassBuilder asks for a class name and fields in a FormConstructor dialog and hands them to
' ClassCreator, which adds a class module to the active project. ClassCreator gives the module a
' unique prefixed name and appends, for each field, a declaration and accessors built by
' PropertyDeclarer.
Imports fenrodex.Helper
Imports fenrodex.FileHelper
Imports fenrodex.VB6Helper
Imports fenrodex.CodeContext
Imports VBIDE

Public Class Builder
    Public Property Caption As String
End Class

Public Class ClassBuilder
    Inherits Builder

    Friend Property Name As String = Nothing
    Friend Property Fields As List(Of BuilderItem)

    Public Sub New()
        MyBase.New()

        Caption = "Class"
    End Sub

    Friend Sub Execute()
        Dim p As VBIDE.VBProject = Nothing
        Using cf As New FormConstructor(Me)
            If System.Windows.Forms.DialogResult.OK = cf.ShowDialog Then
                Me.Name = cf.ObjectName
                Me.Fields = cf.BuilderItems
            Else
                Exit Sub
            End If
        End Using
        ' A cancelled dialog or an empty field list creates no class module.
        If Fields.Count > 0 Then
            p = Connect.CurrentVBE.ActiveVBProject
            With New ClassCreator
                ' The name is limited to 255 characters here; ClassCreator then adds the prefix
                ' and limits the module name to 31.
                .Name = VB6Helper.NormalizeVBAName(Me.Name, 255)
                .Fields = Me.Fields
                .Project = p
                .Execute()
                ' No class was added when the IDE refused it; the error was reported.
                If .VBComponent Is Nothing Then Exit Sub
                .VBComponent.Activate()
                .VBComponent.CodeModule.CodePane.Window.SetFocus()
            End With
        End If
    End Sub
End Class

Public Class ClassCreator

#Region "Constructors and Destructors"

    Public Sub New()
        MyBase.New()

    End Sub

#End Region

#Region "Properties"

    Friend Property Name As String
    Friend Property Fields As List(Of BuilderItem)
    Friend Property Project As VBProject
    Friend Property VBComponent As VBComponent

#End Region

#Region "Subs and Functions"

    Friend Sub Execute()
        'First add a class module to the project
        Try
            VBComponent = Project.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
            With VBComponent
                ' The prefix comes from Helper.GetPrefix for "Class" and falls back to cls, so a
                ' name Person becomes clsPerson before normalization.
                Dim sPrefix As String = Helper.GetPrefix("Class")
                Dim sName As String = ""
                If String.IsNullOrEmpty(sPrefix) Then
                    sPrefix = "cls"
                End If
                sName = VB6Helper.NormalizeVBAName(sPrefix & Name, 31)
                Dim counter As Integer = 0
                Dim strUnique As String = ""
                ' Adds the smallest numeric suffix not already in use: with clsPerson and
                ' clsPerson1 present, the loop tries clsPerson, then clsPerson1, and ends at
                ' clsPerson2.
                Do
                    Dim found As Boolean = False
                    For Each cp As VBComponent In Project.VBComponents
                        If cp.Name = sName & strUnique Then
                            counter = counter + 1
                            strUnique = counter.ToString
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then Exit Do
                Loop
                sName = sName & strUnique
                Try
                    .Name = VB6Helper.NormalizeVBAName(sName, 31)
                Catch ex As Exception
                    'failure? The user will have to do it manually then
                End Try
                Dim strDeclarations As String = ""
                Dim strAccessors As String = ""

                For Each f As BuilderItem In Fields
                    Dim strTemp As String = ""
                    ' DeclareProperty returns the accessor code, and strTemp receives the field's
                    ' declaration text.
                    Dim strTempAccessors As String = PropertyDeclarer.DeclareProperty(f.DataType, strTemp, VB6Helper.NormalizeVBAName(f.Name, 255), True, True, True, False, Nothing, False)
                    If strDeclarations.Length > 0 Then strDeclarations &= vbNewLine
                    strDeclarations &= strTemp
                    If strAccessors.Length > 0 Then strAccessors &= vbNewLine
                    strAccessors &= strTempAccessors
                Next

                ' All declarations come before all accessors, and the block is appended after the
                ' module's last line.
                Dim strCodeBlock As String = strDeclarations & vbNewLine & strAccessors
                If String.IsNullOrEmpty(strCodeBlock) = False Then
                    Dim insertionLine As Integer = .CodeModule.CountOfLines + 1
                    .CodeModule.InsertLines(insertionLine, strCodeBlock)
                End If
            End With
        Catch ex As Exception
            ' If adding the module fails, VBComponent stays Nothing, which ClassBuilder checks
            ' after Execute.
            Helper.ReportError(ex)
        End Try
    End Sub

#End Region

End Class
