' The code supplies a grid column whose cells draw image delete buttons, and builders that write
' VBA source into the active VBA project. TypeBuilder collects a name and fields in a dialog, then
' hands them to a type creator that inserts the type into the current code module. VBAClass adds a
' class module in design mode and fills it with text from its property and method dictionaries:
' one private backing variable per property first, then the property procedures, then each
' method's text. VBAProperty builds the Get, Let and Set procedure text for one property, choosing
' plain assignment or Set from its type.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class DataGridViewImageButtonDeleteCell
    Inherits DataGridViewImageButtonCell

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Supplies the delete bitmaps in place of the base cell's images; the hot state reuses the
    ''' pressed bitmap.
    ''' </summary>
    Public Overrides Sub LoadImages()
        _buttonImageNormal = My.Resources.DeleteNormal
        _buttonImageDisabled = My.Resources.DeleteDisabled
        _buttonImageHot = My.Resources.DeletePressed
    End Sub
End Class

Public Class DataGridViewImageButtonDeleteColumn
    Inherits DataGridViewButtonColumn

    Sub New()
        ' The template makes every cell this column creates a delete cell, so new rows show the
        ' delete images.
        CellTemplate = New DataGridViewImageButtonDeleteCell()
        ' The fixed width of 22 with resizing turned off keeps the column at icon size.
        Width = 22
        Resizable = DataGridViewTriState.False
    End Sub
End Class

Public Class TypeBuilder
    Inherits Builder
    ' Type builder.
    Friend Property Name As String = Nothing
    Friend Property Fields As List(Of BuilderItem)

    Public Sub New()
        Caption = "Type"
    End Sub


    ''' <summary>
    ''' Nothing is generated if the dialog is cancelled; otherwise the dialog's name and field list
    ''' replace Name and Fields before any code is written.
    ''' </summary>
    Friend Sub Execute()
        Dim objVBProject As VBIDE.VBProject
        Dim objModule As VBIDE.CodeModule
        ' Display a form that lets the user enter the required info.
        Using F As New FormConstructor(Me)
            If F.ShowDialog = Windows.Forms.DialogResult.OK Then
                Name = F.ObjectName
                Fields = F.BuilderItems
            Else
                Exit Sub
            End If
        End Using
        ' An empty field list closes the dialog without generating anything.
        If Fields.Count > 0 Then
            objVBProject = Connect.CurrentVBE.ActiveVBProject
            objModule = CodeContext.CodeContext.CurrentCodeModule
            Dim cd As New CustomDataTypeCreator
            With cd
                ' The raw dialog name is passed through VB6Helper.NormalizeVBAName with 255 before
                ' it becomes the type name.
                .Name = VB6Helper.NormalizeVBAName(Name, 255)
                .Fields = Fields
                .ActiveModule = objModule
                .Execute()
                ' No type was inserted when it exists already; the message said so.
                If .VBComponent Is Nothing Then Exit Sub
                ' Activating the component and focusing its pane brings the inserted type into
                ' view.
                .VBComponent.Activate()
                .VBComponent.CodeModule.CodePane.Window.SetFocus()
            End With
        End If
    End Sub

End Class

Friend Class VBAClass

    Friend Property Name As String
    Friend Property Description As String
    Friend Property Properties As New Dictionary(Of String, VBAProperty)
    Friend Property Methods As New Dictionary(Of String, Method)

    ''' <summary>
    ''' The class module is added only when the project is in design mode; in any other mode the
    ''' call does nothing. Any exception from the steps below goes to Helper.ReportError.
    ''' </summary>
    Friend Sub Create()
        Try
            ' Mode is read through CObj, so the call is late bound.
            If CObj(Connect.CurrentVBE.ActiveVBProject).Mode = VBIDE.vbext_VBAMode.vbext_vm_Design Then
                Dim vbC As VBIDE.VBComponent = _
                    Connect.CurrentVBE.ActiveVBProject.VBComponents.Add(VBIDE.vbext_ComponentType.vbext_ct_ClassModule)
                Try
                    ' If setting Name fails, the module keeps the name the IDE gave it and code is
                    ' still added.
                    vbC.Properties.Item("Name").Value = Name
                Catch enEX As Exception
                    'There is no name property. It's probably set in the Initialize
                    'event or in the variable names. Just be quiet and continue.
                End Try
                Dim strCode As String = GenerateCode()
                vbC.CodeModule.AddFromString(strCode)
                vbC.Activate()
                ' Focus goes to the IDE's active code pane, which is the new module after the
                ' Activate call above.
                Connect.CurrentVBE.ActiveCodePane.Window.SetFocus()
            End If
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub


    ''' <summary>
    ''' Declarations are written before any procedure, because VBA needs module-level declarations
    ''' above the first procedure. For a property "Count" of type "Long", when Helper.GetPrefix
    ''' returns an empty prefix, the first loop writes "Private mvarCount As Long".
    ''' </summary>
    Private Function GenerateCode() As String
        Dim strCode As String = ""
        'Find all var names in one loop.
        For Each Prop As KeyValuePair(Of String, VBAProperty) In Properties
            strCode &= "Private " & _
                Prop.Value.PrivPropVarName(Prop.Value.DataType, Prop.Value.Name)
            ' An empty DataType leaves the declaration untyped, which VBA treats as Variant.
            If Prop.Value.DataType.Length > 0 Then
                strCode &= " As " & Prop.Value.DataType
            End If
            strCode &= vbCrLf
        Next
        'Add all property procedures.
        For Each Prop2 As KeyValuePair(Of String, VBAProperty) In Properties
            ' ModuleName is written into each shared property object before its procedures are
            ' generated.
            Prop2.Value.ModuleName = Name
            ' The property's own GetPart and SetPart flags decide which procedures are written for
            ' it.
            strCode &= Prop2.Value.PropertyProceduresCodeCreate(Prop2.Value.GetPart, Prop2.Value.SetPart)
        Next
        ' Get the methods.
        For Each Proc As KeyValuePair(Of String, Method) In Methods
            Proc.Value.ModuleName = Name
            ' Each method's text is appended as stored, followed by a line break that separates it
            ' from the next method.
            strCode &= Proc.Value.GenerateCode() & vbCrLf
        Next
        Return strCode
    End Function

End Class

Friend Class Method

    Friend Property Name As String = ""
    Friend Property ModuleName As String = ""
    Friend Property ProcedureContent As String = ""

    ''' <summary>
    ''' Returns ProcedureContent unchanged; Name and ModuleName do not affect the text.
    ''' </summary>
    Friend Function GenerateCode() As String
        GenerateCode = ProcedureContent
    End Function

End Class

Friend Class VBAProperty
    ''' <summary>
    ''' Backing-variable prefix used when Helper.GetPrefix gives none for the type.
    ''' </summary>
    Private Const mcPropProcPrivVarPrefix As String = "var"
    ''' <summary>
    ''' Closes each procedure. It starts with a line break, so body lines are written without one,
    ''' and it ends with a blank line before the next procedure.
    ''' </summary>
    Const mcstrEndProperty As String = vbCrLf & "End Property" & vbCrLf & vbCrLf
    Const mcstrProperty As String = "Property "
    Const mcstrPropertyGet As String = "Property Get "
    Const mcstrPropertyLet As String = "Property Let "
    Const mcstrPropertySet As String = "Property Set "

    ''' <summary>
    ''' In this class only eckndEnumeratedConstant and eckndUserDefinedType are compared against
    ''' DataType2, and they decide that a non-built-in type gets plain assignment instead of Set.
    ''' </summary>
    Public Enum eckndKind
        eckndVariable = 10001
        eckndConstant = 10002
        eckndEnumeratedConstant = 10003
        eckndUserDefinedType = 10004
        eckndProcedure = 10005
        eckndFunction = 10006
        eckndProperty = 10007
        eckndModule = 10008
        eckndObjectVariable = 10009
        eckndRefClass = 10010
    End Enum

    Public Name As String
        Public ID As String
        Public DataType As String
        ''' <summary>
        ''' Compared with eckndKind values when DataType is not a built-in type name.
        ''' </summary>
        Public DataType2 As Integer ' vbext_UserDefinedType, vbext_EnumeratedType, vbext_ProcedureAttribute
        Public AccessibleType As String
        Public GetPart As Boolean  ' Whether to write Get.
        Public SetPart As Boolean  ' Whether to write Set or Let.
        Public Description As String
        Public IsStatic As Boolean
        Public ModuleName As String

        Private mstrScopePrefix As String

        ''' <summary>
        ''' One indent level of spaces, set in New from AppSettings.TabWidth; nested lines use it
        ''' twice.
        ''' </summary>
        Private mstrIndent As String

        ''' <summary>
        ''' The result is the Get procedure, if requested, followed by the Let and/or Set
        ''' procedures. Any runtime error jumps to ErrHand, which exits with the function's default
        ''' value, Nothing, instead of partial text.
        ''' </summary>
        Friend Function PropertyProceduresCodeCreate(Optional ByVal vblnGet As Boolean = True, Optional ByVal vblnSet As Boolean = True) As String
            'Description: Creates the code for Property
            '             procedure set and/or get. The
            '             calling procedure determines whether
            '             the Get, Set or both should be written.
            On Error GoTo ErrHand

            Dim strCodeToReturn As String = ""
            Dim strPartCode As String = ""
            Dim strPrivPropVarName As String = ""

            ' Get the private variable name of the property.
            strPrivPropVarName = PrivPropVarName(DataType, Name)

            ' Create the Get part of the Procedure.
            If vblnGet Then
                ' Built-in value type names get a Get with plain assignment.
                Select Case DataType
                    Case "Byte", _
                         "Boolean", _
                         "Integer", _
                         "Long", _
                         "Single", _
                         "Double", _
                         "Currency", _
                         "Date", _
                         "String"
                        ' Create the get Property code.
                        NoObjectGet(strCodeToReturn, strPrivPropVarName)
                    ' A Variant or untyped property may hold an object or a value, so the
                    ' generated Get checks IsObject at run time. For Name "Item", an empty
                    ' DataType and the "var" prefix, it writes "Property Get Item()" followed by
                    ' the If IsObject(mvarItem) block.
                    Case "Variant", ""
                        ' Create the get Property code.
                        strPartCode = ""
                        If Len(AccessibleType) > 0 Then
                            strPartCode = strPartCode & AccessibleType & " "
                        End If
                        If IsStatic = True Then
                            strPartCode = strPartCode & " Static "
                        End If
                        strPartCode = strPartCode & mcstrPropertyGet & Name & "()" & _
                            IIf(Len(DataType) > 0, " As " & DataType, "") & vbCrLf
                        strPartCode = strPartCode & _
                            mstrIndent & "If IsObject(" & strPrivPropVarName & ") Then" & vbCrLf & _
                            mstrIndent & mstrIndent & "Set " & Name & " = " & _
                                strPrivPropVarName & vbCrLf & _
                            mstrIndent & "Else" & vbCrLf & _
                            mstrIndent & mstrIndent & Name & " = " & _
                                strPrivPropVarName & vbCrLf & _
                            mstrIndent & "End if" & vbCrLf
                        strPartCode = strPartCode & mcstrEndProperty
                        strCodeToReturn = strCodeToReturn & strPartCode
                    Case Else
                        ' Other type names get plain assignment only when DataType2 marks them as
                        ' an enum or a user-defined type; anything else is treated as an object
                        ' and gets Set.
                        If DataType2 = eckndKind.eckndEnumeratedConstant _
                        Or DataType2 = eckndKind.eckndUserDefinedType Then
                            ' Create the get Property code.
                            NoObjectGet(strCodeToReturn, strPrivPropVarName)
                        Else
                            ' Create the get Property code.
                            strPartCode = ""
                            If Len(AccessibleType) > 0 Then
                                strPartCode = strPartCode & AccessibleType & " "
                            End If
                            If IsStatic = True Then
                                strPartCode = strPartCode & " Static "
                            End If
                            strPartCode = strPartCode & mcstrPropertyGet & Name & "()" & _
                                IIf(Len(DataType) > 0, " As " & DataType, "") & vbCrLf
                            ' No line break is added here because mcstrEndProperty begins with
                            ' one.
                            strPartCode = strPartCode & _
                            mstrIndent & "Set " & Name & " = " & strPrivPropVarName
                            strPartCode = strPartCode & mcstrEndProperty
                            strCodeToReturn = strCodeToReturn & strPartCode
                        End If
                End Select
            End If ' GetPart

            ' Create the Let or Set part of the Procedure.
            If vblnSet Then
                ' The same type split decides whether Let, Set or both are written.
                Select Case DataType
                    Case "Byte", _
                         "Boolean", _
                         "Integer", _
                         "Long", _
                         "Single", _
                         "Double", _
                         "Currency", _
                         "Date", _
                         "String"
                        NoObjectLet(strCodeToReturn, strPrivPropVarName)
                    ' Variant or untyped properties get both Let and Set, writing to the same
                    ' backing variable, so callers can assign either a value or an object.
                    Case "Variant", ""
                        ' Create the Let property code.
                        strPartCode = ""
                        If Len(AccessibleType) > 0 Then
                            strPartCode = strPartCode & AccessibleType & " "
                        End If
                        If IsStatic = True Then
                            strPartCode = strPartCode & " Static "
                        End If
                        strPartCode = strPartCode & mcstrPropertyLet & Name & "(rData" & _
                            IIf(Len(DataType) > 0, " As " & DataType, "") & ")" & vbCrLf
                        strPartCode = strPartCode & mstrIndent & strPrivPropVarName & " = rData"
                        strPartCode = strPartCode & mcstrEndProperty
                        strCodeToReturn = strCodeToReturn & strPartCode
                        ' Create the Set property code.
                        strPartCode = ""
                        If Len(AccessibleType) > 0 Then
                            strPartCode = strPartCode & AccessibleType & " "
                        End If
                        If IsStatic = True Then
                            strPartCode = strPartCode & " Static "
                        End If
                        strPartCode = strPartCode & mcstrPropertySet & Name & "(rData" & _
                            IIf(Len(DataType) > 0, " As " & DataType, "") & ")" & vbCrLf
                        strPartCode = strPartCode & mstrIndent & "Set " & strPrivPropVarName & " = rData"
                        strPartCode = strPartCode & mcstrEndProperty
                        strCodeToReturn = strCodeToReturn & strPartCode
                    ' Object types get only a Set procedure and no Let.
                    Case Else
                        If DataType2 = eckndKind.eckndEnumeratedConstant _
                        Or DataType2 = eckndKind.eckndUserDefinedType Then
                            ' Create the Let property code.
                            NoObjectLet(strCodeToReturn, strPrivPropVarName)
                        Else
                            ' Create the Set property code.
                            strPartCode = ""
                            If Len(AccessibleType) > 0 Then
                                strPartCode = strPartCode & AccessibleType & " "
                            End If
                            If IsStatic = True Then
                                strPartCode = strPartCode & " Static "
                            End If
                            strPartCode = strPartCode & mcstrPropertySet & Name & "(rData" & _
                                IIf(Len(DataType) > 0, " As " & DataType, "") & ")" & vbCrLf
                            strPartCode = strPartCode & mstrIndent & "Set " & strPrivPropVarName & " = rData"
                            strPartCode = strPartCode & mcstrEndProperty
                            strCodeToReturn = strCodeToReturn & strPartCode
                        End If
                End Select
            End If ' SetPart
            ' Returning here keeps the normal path from running into the error label.
            Return strCodeToReturn
ErrHand:
            Exit Function

        End Function

        ''' <summary>
        ''' Appends to the caller's strCode through ByRef; strPrivPropVarName is only read.
        ''' </summary>
        Private Sub NoObjectGet( _
            ByRef strCode As String, _
            ByRef strPrivPropVarName As String)
            'Description: Don't use this for object data types.
            'Creates the get part of the procedure without
            'using the Set keyword.
            Dim strPartCode As String = ""
            If Len(AccessibleType) > 0 Then
                strPartCode = strPartCode & AccessibleType & " "
            End If
            If IsStatic = True Then
                strPartCode = strPartCode & " Static "
            End If
            ' The header keeps the order access keyword, Static, then "Property Get", and adds an
            ' As clause only when DataType is not empty.
            strPartCode = strPartCode + mcstrPropertyGet & Name & "()" & _
                IIf(Len(DataType) > 0, " As " & DataType, "") & vbCrLf
            strPartCode = strPartCode & _
                mstrIndent & Name & " = " & strPrivPropVarName
            strPartCode = strPartCode & mcstrEndProperty
            strCode = strCode & strPartCode
        End Sub

        ''' <summary>
        ''' Mirrors NoObjectGet for the Let side, taking the new value as rData and assigning it
        ''' without Set.
        ''' </summary>
        Private Sub NoObjectLet( _
            ByRef strCode As String, _
            ByRef strPrivPropVarName As String)
            'Description: Don't use this for object data types.
            'Creates the let part of the procedure
            'without using the Set keyword.
            Dim strPartCode As String = ""
            If Len(AccessibleType) > 0 Then
                strPartCode = strPartCode & AccessibleType & " "
            End If
            If IsStatic = True Then
                strPartCode = strPartCode & " Static "
            End If
            strPartCode = strPartCode & mcstrPropertyLet & Name & "(rData" & _
                IIf(Len(DataType) > 0, " As " & DataType, "") & ")" & vbCrLf
            strPartCode = strPartCode & mstrIndent & strPrivPropVarName & " = rData"
            strPartCode = strPartCode & mcstrEndProperty
            strCode = strCode & strPartCode
        End Sub

        ''' <summary>
        ''' Builds "m" + the type prefix from Helper.GetPrefix + the property name, with "var"
        ''' standing in for an empty prefix. VBAClass uses it for the declarations and this class
        ''' uses it inside the procedures, so the two match only when the same DataType and Name are
        ''' passed.
        ''' </summary>
        Friend Function PrivPropVarName( _
            ByVal strPropType As String, _
            ByVal strPropName As String) As String
            Dim vstrPrototypeVariablePrefix As String
            vstrPrototypeVariablePrefix = Helper.GetPrefix(strPropType)
            If Len(vstrPrototypeVariablePrefix) = 0 Then
                vstrPrototypeVariablePrefix = mcPropProcPrivVarPrefix
            End If
            PrivPropVarName = "m" & _
                vstrPrototypeVariablePrefix & _
                strPropName
        End Function

    ''' <summary>
    ''' Defaults both flags to True, so both Get and Let/Set are written unless a caller clears
    ''' them.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        With Me
            .GetPart = True
            .SetPart = True
        End With
    End Sub


    Public Sub New()
        ' The indent must be set before any procedure is generated; a TabWidth of 4 gives four
        ' spaces per level.
        mstrIndent = Space(AppSettings.TabWidth)
        Class_Initialize_Renamed()
    End Sub

End Class
