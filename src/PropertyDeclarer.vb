' Generates the text of VBA property procedures (a Get and a Let and/or Set) together with the
' declaration of their private backing variable. The first DeclareProperty shows
' FormDeclareProperty, preselecting the assignment label and the scope, and collects the user's
' choices. It then passes them to the second DeclareProperty, which builds the lines. The code
' comes back as the return value, and the backing declaration comes back through the ByRef
' argument. The builder reads CodeContext.CurrentLine to copy its indentation and calls GetPrefix
' to name the variable.
Imports VBIDE

Module PropertyDeclarer
    'Ask for the property to declare
    Friend Function DeclareProperty(fakeArg As Boolean, TypeName As String, ByRef privateVariableDeclarationLine As String, Optional scope As String = "", Optional button As CommandBarButton = Nothing) As String

        ' An empty type becomes Variant, which then shows "Set" on the checkbox and makes the
        ' builder emit the IsObject getter and both Let and Set.
        If String.IsNullOrEmpty(TypeName) Then
            TypeName = "Variant"
        End If

        Dim ret As String = Nothing
        Dim PropertyName As String = ""
        Dim UseGetProperty As Boolean = False
        Dim UseLetProperty As Boolean = False
        Dim UsePublicScope As Boolean = False
        Dim UsePrivateScope As Boolean = False

        Using frmPropertyName As New FormDeclareProperty
            frmPropertyName.Text &= " - [" & TypeName & "]"
            ' These three types are the ones the builder gives a Property Set, so the checkbox is
            ' labelled to match; Variant also gets a Let.
            Select Case TypeName
                Case "Variant", "Object", "Collection"
                    frmPropertyName.chkSet.Text = "Set"
                Case Else
                    frmPropertyName.chkSet.Text = "Let"
            End Select
            ' The scope comes from the button only when the caller gave none; any GetScope text
            ' containing neither keyword becomes Nothing, so no radio button is preselected.
            If String.IsNullOrEmpty(scope) AndAlso button IsNot Nothing Then
                scope = Helper.GetScope(button)
                If scope.Contains("Private") Then
                    scope = "Private"
                ElseIf scope.Contains("Public") Then
                    scope = "Public"
                Else
                    scope = Nothing
                End If
            End If
            ' The match ignores case; any other scope text leaves both radio buttons at the form's
            ' defaults.
            If scope IsNot Nothing Then
                If scope.Equals("Private", StringComparison.InvariantCultureIgnoreCase) Then
                    frmPropertyName.rbtnPrivate.Checked = True
                ElseIf scope.Equals("Public", StringComparison.InvariantCultureIgnoreCase) Then
                    frmPropertyName.rbtnPublic.Checked = True
                End If
            End If

            Dim DialogResult As DialogResult = frmPropertyName.ShowDialog

            ' On Cancel, PropertyName stays "", so the builder returns Nothing and leaves
            ' privateVariableDeclarationLine unchanged.
            If DialogResult <> Windows.Forms.DialogResult.Cancel Then
                UseGetProperty = frmPropertyName.UseGet
                UseLetProperty = frmPropertyName.UseSet
                UsePublicScope = frmPropertyName.UsePublic
                UsePrivateScope = frmPropertyName.UsePrivate

                PropertyName = frmPropertyName.PropertyName

            End If

        End Using

        ' The button is passed as Nothing so the builder does not derive the scope again and
        ' override the dialog's choice; indent keeps its default of True.
        ret = DeclareProperty(TypeName, privateVariableDeclarationLine, PropertyName,
                              UseGetProperty, UseLetProperty, UsePublicScope, UsePrivateScope, Nothing)

        Return ret
    End Function

    'Create the code
    Friend Function DeclareProperty(TypeName As String, ByRef privateVariableDeclarationLine As String,
                                    propertyName As String,
                                    Optional useGet As Boolean = True,
                                    Optional useSet As Boolean = True,
                                    Optional usePublic As Boolean = False,
                                    Optional usePrivate As Boolean = False,
                                    Optional button As CommandBarButton = Nothing,
                                    Optional indent As Boolean = True) As String

        Dim ret As String = Nothing
        Dim scope As String = ""
        Dim lines As New List(Of String)
        ' With no name nothing is built, and the ByRef declaration line is left as the caller
        ' passed it.
        If String.IsNullOrEmpty(propertyName) Then Return ret

        'Scope of the property
        If button IsNot Nothing Then
            ' The button's scope can only turn a flag on, never off; because Public is tested
            ' first below, a Private button scope does not override usePublic = True.
            Dim itemScope As String = GetScope(button)
            If Not String.IsNullOrEmpty(itemScope) Then
                If itemScope.Contains("Private") Then
                    usePrivate = True
                ElseIf itemScope.Contains("Public") Then
                    usePublic = True
                End If
            End If
        End If
        ' Public wins when both flags are set; with neither set, the procedures are written with
        ' no scope keyword.
        If usePublic Then
            scope = "Public "
        ElseIf usePrivate Then
            scope = "Private "
        End If
        Dim typePrefix As String = GetPrefix(TypeName)
        ' Generated lines copy the current line's indentation, one space per leading whitespace
        ' character; with indent False (code for a new module) they start at the left margin.
        Dim spaces As String = If(indent, Space(CodeContext.CurrentLine.Text.Length - CodeContext.CurrentLine.Text.TrimStart.Length), "")

        Dim v As New Variable
        ' The backing name is "m", then whatever GetPrefix returns for the type, then the property
        ' name, so two properties with the same name and type share one variable name.
        v.Name = "m" & typePrefix & propertyName
        v.Type = TypeName

        'Property Get
        If useGet Then
            lines.Add(spaces & scope & "Property Get " & propertyName & "() As " & TypeName)
            ' A Variant may hold an object reference, which VBA can only assign with Set, so the
            ' generated getter tests IsObject at run time.
            Select Case TypeName
                Case "Variant"
                    lines.Add(spaces & vbTab & "If IsObject(" & v.Name & ") Then")
                    lines.Add(spaces & vbTab & vbTab & "Set " & propertyName & " = " & v.Name)
                    lines.Add(spaces & vbTab & "Else")
                    lines.Add(spaces & vbTab & vbTab & propertyName & " = " & v.Name)
                    lines.Add(spaces & vbTab & "End If")
                Case "Object", "Collection"
                    lines.Add(spaces & vbTab & "Set " & propertyName & " = " & v.Name)
                Case Else
                    lines.Add(spaces & vbTab & propertyName & " = " & v.Name)
            End Select
            lines.Add(spaces & "End Property")

        End If

        If useSet Then
            Select Case TypeName
                ' Variant gets both a Let and a Set; the Let is closed here, and the Set is closed
                ' by the End Property after the Select.
                Case "Variant"
                    lines.Add(spaces & scope & "Property Let " & propertyName & "(rData As " & TypeName & ")")
                    lines.Add(spaces & vbTab & v.Name & " = rData")
                    lines.Add(spaces & "End Property")

                    lines.Add(spaces & scope & "Property Set " & propertyName & "(rData As " & TypeName & ")")
                    lines.Add(spaces & vbTab & "Set " & v.Name & " = rData")
                Case "Object", "Collection"
                    lines.Add(spaces & scope & "Property Set " & propertyName & "(rData As " & TypeName & ")")
                    lines.Add(spaces & vbTab & "Set " & v.Name & " = rData")
                Case Else
                    lines.Add(spaces & scope & "Property Let " & propertyName & "(rData As " & TypeName & ")")
                    lines.Add(spaces & vbTab & v.Name & " = rData")

            End Select
            ' Closes whichever procedure the Case above left open. For example, with Long, Count,
            ' both flags, Public and a current line indented by four spaces, this yields "
            ' Public Property Get Count() As Long", a tabbed assignment, "    End Property", and
            ' then the matching Let block.
            lines.Add(spaces & "End Property")

        End If

        ' The list is empty only when useGet and useSet are both False; then Nothing is returned
        ' and the declaration line is not set.
        If lines.Count > 0 Then
            ' The lines are joined with CRLF and no trailing line break, so the caller decides
            ' what follows the last End Property.
            ret = String.Join(vbCrLf, lines.ToArray)
            ' The "()" suffix is added only when v.IsArray is True, giving, for example, "Private
            ' m<prefix>Count As Long".
            privateVariableDeclarationLine = "Private " & v.Name & IIf(v.IsArray, "()", "") & " As " & v.Type
        End If

        Return ret
    End Function
End Module
