''' <summary>
''' Builds a user-defined type declaration from Fields and inserts it into the declarations section
''' of a standard module in the project that owns ActiveModule. Execute calls TestTypeName, which
''' picks the target: the active module if it is a standard module, otherwise a module named
''' modTypes, created hidden if absent. TestTypeName clears that choice when TypeExistInModule finds
''' the name already declared as a type there or in modTypes. After an insert, VBComponent holds the
''' module written to.
''' </summary>
Public Class CustomDataTypeCreator

    Friend Property Name As String
    Friend Property Fields As List(Of BuilderItem)
    Friend Property ActiveModule As VBIDE.CodeModule
    Friend Property VBComponent As VBIDE.VBComponent

    Friend Sub Execute()

        Dim strFields As String = ""

        Dim moduleForInserting As VBIDE.VBComponent = Nothing

        Try

            TestTypeName(Me.Name, moduleForInserting)

            ' moduleForInserting is Nothing when there is no active module or the type name was
            ' already found, so nothing is inserted.
            If moduleForInserting Is Nothing Then
                Return
            End If

            If Me.Fields.Count > 0 Then

                For Each fld As BuilderItem In Me.Fields
                    ' Each field becomes one tab-indented line with its name passed through
                    ' NormalizeVBAName, so a field Count of type Long gives a tab, then "Count As
                    ' Long", then a line break.
                    strFields &= vbTab & VB6Helper.NormalizeVBAName(fld.Name, 255) & " As " & fld.DataType & vbCrLf
                Next

                If Not String.IsNullOrEmpty(strFields) Then

                    Dim strType As String = "Public Type " & Me.Name & vbCrLf & strFields & "End Type"

                    ' With an empty declarations section the type simply becomes the module's
                    ' first line.
                    If moduleForInserting.CodeModule.CountOfDeclarationLines = 0 Then
                        moduleForInserting.CodeModule.InsertLines(1, strType)
                    Else
                        ' Looping back from the last declaration line means that the type goes
                        ' directly after the last Option statement, below any comment above them,
                        ' or at line 1 when there is none.
                        For i As Integer = moduleForInserting.CodeModule.CountOfDeclarationLines To 0 Step -1
                            ' The i = 0 case ends the loop, so the type is always inserted even
                            ' when no Option line exists.
                            If i = 0 OrElse moduleForInserting.CodeModule(i, 1).TrimStart.StartsWith("Option ") Then
                                moduleForInserting.CodeModule.InsertLines(i + 1, strType)
                                Exit For
                            End If
                        Next
                    End If

                    Me.VBComponent = moduleForInserting

                End If

            End If

        Catch ex As Exception
            ' Errors are reported rather than rethrown, so VBComponent keeps its previous value.
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

    End Sub

    Private Sub TestTypeName(ByVal typeName As String, ByRef moduleForInserting As VBIDE.VBComponent)

        If Me.ActiveModule Is Nothing Then
            Exit Sub
        End If

        ' Climbs from the code module to its component, the components collection and finally the
        ' owning project.
        Dim p As VBIDE.VBProject = Me.ActiveModule.Parent.Collection.Parent

        Dim modTypes As VBIDE.VBComponent = Nothing
        Try
            ' Item throws when no component has this name; the catch turns that into Nothing.
            modTypes = p.VBComponents.Item("modTypes")
        Catch ex As Exception
            modTypes = Nothing
        End Try

        If Me.ActiveModule.Parent.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
            moduleForInserting = Me.ActiveModule.Parent
        Else

            If modTypes Is Nothing Then
                moduleForInserting = p.VBComponents.Add(VBIDE.vbext_ComponentType.vbext_ct_StdModule)
                moduleForInserting.Name = "modTypes"
                moduleForInserting.CodeModule.CodePane.Window.Visible = False
                ' A module just created cannot hold the type, so the duplicate checks are skipped.
                Return
            Else
                moduleForInserting = modTypes
            End If

        End If

        If moduleForInserting IsNot Nothing Then

            If TypeExistInModule(typeName, moduleForInserting) Then
                moduleForInserting = Nothing
            End If

            If moduleForInserting IsNot Nothing Then
                ' When writing into the active module, modTypes is checked too, so the name is not
                ' declared in both.
                If moduleForInserting.Name <> "modTypes" Then
                    If modTypes IsNot Nothing Then
                        If TypeExistInModule(typeName, modTypes) Then
                            moduleForInserting = Nothing
                        End If
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Accepts Public, Private or bare Type declarations after leading whitespace, and shows a
    ''' message box on the first match.
    ''' </summary>
    Private Function TypeExistInModule(ByVal typeName As String, ByVal mdl As VBIDE.VBComponent) As Boolean

        Dim result As Boolean = False

        For i As Integer = 1 To mdl.CodeModule.CountOfDeclarationLines - 1

            ' The space added after the line and the name makes only the whole name match.
            Dim strDeclLine As String = mdl.CodeModule(i, 1) & " "

            If strDeclLine.TrimStart.StartsWith("Public Type " & typeName & " ") OrElse _
                strDeclLine.TrimStart.StartsWith("Type " & typeName & " ") OrElse _
                strDeclLine.TrimStart.StartsWith("Private Type " & typeName & " ") Then
                System.Windows.Forms.MessageBox.Show("Type " & typeName & " already exist in module " & mdl.Name & "!", "fenrodex", _
                  System.Windows.Forms.MessageBoxButtons.OK, _
                  System.Windows.Forms.MessageBoxIcon.Exclamation)
                result = True
                Exit For
            End If

        Next

        Return result

    End Function

End Class
