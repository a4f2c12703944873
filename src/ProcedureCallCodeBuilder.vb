' Builds the VBA text for a call to a procedure described either by an XML element or by a
' Procedure object. Parse and GetArguments turn the element's attributes and its Arguments
' children into a Procedure. Execute then picks an object qualifier, an expression for each
' argument and, when there is a return type, a variable to assign to. Where it can, it reuses
' variables declared above the current line; otherwise it adds new ones to VariablesToDeclare. The
' results are read from ProcedureCallEmptyLine, ProcedureCallNotEmptyLine and ReturnVariableName
' after Execute, and "<cursor>" marks where the caret should go.
Imports System.Xml.Linq
Imports VBIDE

Friend Class ProcedureCallCodeBuilder

    ''' <summary>
    ''' Substrings looked for in Type and ReturnType attributes: any value containing "Array" marks
    ''' an array, and one that also contains "StringArray" gets String as its element type.
    ''' </summary>
    Private Const cArray As String = "Array"
    Private Const cStringArray As String = "StringArray"
    Private Const cStringArray2D As String = "StringArray2D"

    ''' <summary>
    ''' Execute only appends here and nothing in this class clears the list, so repeated calls on
    ''' one instance accumulate variables for the caller to declare.
    ''' </summary>
    Friend VariablesToDeclare As New List(Of Variable)
    Public Sub New()

    End Sub

    ' public Execute method to be called from other places
    Public Sub Execute(CallProcedure As XElement,
                VariablesAboveCurrentLine As List(Of Variable),
                            PreferencesDeclareVariables As Boolean,
                                PreferencesExplicitArguments As Boolean)
        ' No button is passed, so a Parent attribute of "parent" resolves to an empty parent and
        ' the ClassName is used instead.
        Dim Procedure = Me.Parse(CallProcedure, Nothing)
        Me.Execute(Procedure, VariablesAboveCurrentLine, PreferencesDeclareVariables, PreferencesExplicitArguments)

    End Sub

    ''' <summary>
    ''' Works in three passes: it picks the object qualifier, classifies existing variables by type,
    ''' and then writes the arguments and the assignment; the later passes depend on the mappings
    ''' built by the earlier ones.
    ''' </summary>
    Public Sub Execute(Procedure As Procedure,
                            VariablesAboveCurrentLine As List(Of Variable),
                                PreferencesDeclareVariables As Boolean,
                                    PreferencesExplicitArguments As Boolean)
        ' The code that calls the procedure consists of 
        ' an object variable for the collection or class
        ' the collectiom/class name
        ' the procedure name
        ' RegistrationArguments

        Dim Parent As String = Procedure.ClassName

        ' An explicit Parent takes precedence over ClassName as the object called on; the name is
        ' then written as ObjectVar.ClassName.Name further down.
        If Not String.IsNullOrEmpty(Procedure.Parent) Then
            Parent = Procedure.Parent
        End If
        ' Set up the object variable
        Dim ObjectVar As String = String.Empty
        If Not String.IsNullOrEmpty(Parent) Then
            ' Database is reached through CurrentDb rather than through a variable.
            If Parent = "Database" Then
                ObjectVar = "CurrentDb"
            Else
                ' Listed classes are used by their bare name, or as "Application.<class>"; neither
                ' case creates a variable.
                If Helper.ClassesForSpecialHandling.Contains(Parent) Then
                    ObjectVar = Parent
                ElseIf Helper.ClassesUseViaApplication.Contains(Parent) Then
                    ObjectVar = "Application." & Parent
                Else
                    ' see if there is a variable for the object before the current line
                    ObjectVar = CodeBuilderHelper.LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine, Parent)
                    ' No variable of this type exists above the line, so a prefix-based name is
                    ' queued for declaration; this happens whatever PreferencesDeclareVariables
                    ' says.
                    If String.IsNullOrEmpty(ObjectVar) Then
                        ' doesn't exist, create it
                        ObjectVar = Helper.GetPrefix(Parent)
                        Dim VariableToAdd As New Variable
                        VariableToAdd.Name = ObjectVar
                        VariableToAdd.Type = Parent
                        Me.VariablesToDeclare.Add(VariableToAdd)
                    End If
                End If
            End If
        End If
        '----------------------------------------------------------------------
        ' Arguments of the call 
        '----------------------------------------------------------------------
        ' collection of variables for the arguments, key= variable type, value = variable, including counter if two variables have the same type
        Dim MappingTypeVariables As New Dictionary(Of String, Variable)
        ' argumentTypesTwoVariables holds TypeX keys that have exactly two matching variables;
        ' argumentTypes holds keys with exactly one, in the order they were found. Both, together
        ' with MappingTypeVariables, drive FindOrCreateVariable later.
        Dim argumentTypesTwoVariables As New List(Of String)
        Dim argumentTypes As New List(Of String)

        '-----------------------------------------------------------------------
        ' find variables matching the arguments for the procedure that is called
        '-----------------------------------------------------------------------
        Dim ExistsCount As Integer
        ' find variables for the arguments of the called procedure
        Dim VariableToCheck As Variable
        Dim VarMatchingArgument As Variable
        ' A single search key is reused, and only its Type and IsArray are set before each count.
        Dim SearchKey As New Variable
        ' This first pass only records matches; counts other than 1 or 2 leave the type
        ' unrecorded. When several arguments share a TypeX, the first match is kept and later ones
        ' are skipped.
        For Each Argument In Procedure.Arguments
            VarMatchingArgument = New Variable
            ' Check if there are variables already present like this argument
            SearchKey.Type = Argument.Type
            SearchKey.IsArray = Argument.IsArray
            ExistsCount = CodeBuilderHelper.CountVarsLikeArg(SearchKey, VariablesAboveCurrentLine, VarMatchingArgument)
            If ExistsCount = 1 Then
                VariableToCheck = VarMatchingArgument
                If Not MappingTypeVariables.ContainsKey(Argument.TypeX) Then
                    MappingTypeVariables.Add(Argument.TypeX, VariableToCheck)
                    argumentTypes.Add(Argument.TypeX)
                End If
            ElseIf ExistsCount = 2 Then
                If argumentTypesTwoVariables.Contains(Argument.TypeX) Then
                    ' If there is more than one argument with this kind of type and there are already two 
                    ' variables above the current line, they should be already chosen for the arguments.
                    ' All arguments of this kind have already been checked for variables.
                Else
                    argumentTypesTwoVariables.Add(Argument.TypeX)
                End If
            End If
        Next

        SearchKey.Type = Procedure.ReturnType
        SearchKey.IsArray = Procedure.ReturnsArray
        VarMatchingArgument = New Variable

        ' check if a variable is available for the return value
        ExistsCount = CodeBuilderHelper.CountVarsLikeArg(SearchKey, VariablesAboveCurrentLine, VarMatchingArgument)

        'if the procedure call also returns a value, we need to add this value as a argument
        ' to find the variable name
        Dim returnValArg = New Argument
        ' The return value is classified like an argument, and an Argument is built so that its
        ' TypeX key lines up with the argument keys.
        returnValArg.IsArray = Procedure.ReturnsArray
        returnValArg.Type = Procedure.ReturnType
        If ExistsCount = 1 Then
            VariableToCheck = VarMatchingArgument
            If Not MappingTypeVariables.ContainsKey(returnValArg.TypeX) Then
                MappingTypeVariables.Add(returnValArg.TypeX, VariableToCheck)
                argumentTypes.Add(returnValArg.TypeX)
            End If
        ElseIf ExistsCount = 2 Then
            If Not argumentTypesTwoVariables.Contains(returnValArg.TypeX) Then
                argumentTypesTwoVariables.Add(returnValArg.TypeX)
            End If

        End If


        Dim Args As String = String.Empty

        Dim explicitArgumentsFlag As Integer
        ' Named-argument syntax is used only when the preference is on and the call has more than
        ' one argument or is typed in the Immediate window. For example, a one-argument call in a
        ' code window stays positional.
        If PreferencesExplicitArguments AndAlso (Procedure.Arguments.Count > 1 OrElse CodeContext.ActiveWindow.Type = vbext_WindowType.vbext_wt_Immediate) Then
            explicitArgumentsFlag = 1
        Else
            explicitArgumentsFlag = 0
        End If
        ' Integer to Boolean conversion: 1 gives True, 0 gives False.
        Dim ExplicitArguments As Boolean = explicitArgumentsFlag
        ' Collects ", " separators for skipped optional arguments. They are flushed only when a
        ' later argument is written, so trailing omitted optionals add nothing. Example: for A
        ' required, B optional without a default, and String C with default x, the result is a, ,
        ' "x".
        Dim moreArguments As String = String.Empty
        Dim CursorSet As Boolean
        For Each Argument In Procedure.Arguments

            ' An argument is written when it is not a ParamArray and is either required or has a
            ' DefaultValue. A DefaultValue of Nothing means no default; an empty string still
            ' counts as present.
            If Not (Argument.IsOptional And IsNothing(Argument.DefaultValue)) And Not Argument.IsParamArray Then
                If moreArguments.Length > 0 Then
                    Args += moreArguments
                    moreArguments = String.Empty
                End If
                If Not String.IsNullOrEmpty(Args) Then
                    Args += ", "
                End If
                If ExplicitArguments Then
                    ' For Len, Abs, LBound and UBound, no "Name:=" prefix is written, even in
                    ' explicit mode.
                    Select Case LCase(Procedure.Name)
                        Case "len"
                        Case "abs"
                        Case "lbound"
                        Case "ubound"
                        Case Else
                            Args += Argument.Name & ":="
                    End Select

                End If
                ' String defaults are wrapped in double quotes and all other defaults are written
                ' verbatim. An empty default falls through to the placeholder logic below.
                If Not String.IsNullOrEmpty(Argument.DefaultValue) Then
                    If Argument.Type = "String" Then
                        Args += """" & Argument.DefaultValue & """"
                    Else
                        Args += Argument.DefaultValue
                    End If
                Else
                    ' Arguments of listed types, or whose name ends in Name, Domain or Criteria or
                    ' contains Expr, get no variable. The first such argument gets the cursor and
                    ' any later ones get a single space.
                    If Helper.ArgumentTypeWithoutDeclaringVariable.Contains(Argument.Type) OrElse
                            Argument.Name.EndsWith("Name") OrElse
                            Argument.Name.EndsWith("Domain") OrElse
                            Argument.Name.EndsWith("Criteria") OrElse
                            Argument.Name.Contains("Expr") Then
                        If Not CursorSet Then
                            Args += "<cursor>"
                            CursorSet = True
                        Else
                            Args += " "
                        End If
                    Else
                        ' argument of a Enum type?
                        If VB6Helper.IsEnum(Argument.Type) Then
                            Args += Argument.Type
                            If Not CursorSet Then
                                Args += "<cursor>"
                                CursorSet = True
                            End If
                            ' The procedure expects one variable for each argument type
                        Else
                            ' Reuses the mapped variable for this type or creates one. A name of
                            ' three characters or fewer also receives the cursor if it is still
                            ' unplaced.
                            Dim VarName As String = CodeBuilderHelper.FindOrCreateVariable(Argument, argumentTypesTwoVariables, argumentTypes, MappingTypeVariables, PreferencesDeclareVariables, Me.VariablesToDeclare)
                            Args += VarName
                            If Not CursorSet AndAlso Len(VarName) <= 3 Then
                                Args += "<cursor>"
                                CursorSet = True
                            End If
                        End If
                    End If
                End If
            ElseIf Argument.IsOptional And IsNothing(Argument.DefaultValue) And ExplicitArguments = False Then
                ' Argument is optional and only the first argument has to be specified
                moreArguments &= ", "
            End If
        Next

        ' When no argument was written, the call has no brackets at all, for example obj.Name
        ' rather than obj.Name().
        Dim brackets As String = ""
        If Not String.IsNullOrEmpty(Args) Then
            brackets = "(" & Args & ")"
        End If
        Dim ProcedureName As String
        ' No parent gives the bare name; a parent taken from ClassName gives ObjectVar.Name; an
        ' explicit Parent gives ObjectVar.ClassName.Name. For example, Parent "Database",
        ' ClassName X and Name Y give CurrentDb.X.Y.
        If String.IsNullOrEmpty(Parent) Then
            ProcedureName = Procedure.Name
        Else
            If String.IsNullOrEmpty(Procedure.Parent) Then
                ProcedureName = ObjectVar & "." & Procedure.Name
            Else
                ProcedureName = ObjectVar & "." & Procedure.ClassName & "." + Procedure.Name
            End If
        End If


        ' Is the call of the Procedure assigned? 
        If String.IsNullOrEmpty(Procedure.ReturnType) AndAlso Not Procedure.ReturnsArray Then
            ' A call without a return value is a statement, so the arguments follow a space
            ' without brackets, for example obj.Name a, b. In this case the not-empty-line form is
            ' set to "".
            If String.IsNullOrEmpty(Parent) Then
                Me._ProcedureCallEmptyLine = Procedure.Name
            Else
                Me._ProcedureCallEmptyLine = ProcedureName
            End If

            ' do we have to add arguments?
            If Not String.IsNullOrEmpty(Args) Then
                Me._ProcedureCallEmptyLine += " " & Args
            End If

            ' just put the standard call on the line.
            Me._ProcedureCallNotEmptyLine = ""
        Else
            ' A Set property of enum type needs no return variable, because the line becomes call
            ' = EnumType<cursor>.
            Dim returnTypeEnum = VB6Helper.IsEnum(Procedure.ReturnType)
            If Not (Procedure.KindName = "Set" And returnTypeEnum) Then
                Dim foundVariableName As String = ""
                ' Listed return types get no variable, so _ReturnVariableName keeps whatever it
                ' held before (Nothing on a fresh instance).
                If Not Helper.ArgumentTypeWithoutDeclaringVariable.Contains(Procedure.ReturnType) Then

                    Dim returnValue = New Argument

                    ' An array return whose element type InterpretArrayType left empty is held in
                    ' a plain, non-array Variant.
                    If Procedure.ReturnsArray AndAlso Procedure.ReturnType = "" Then
                        ' If type is object and the return value is an array, we Dim e.g. as variant
                        returnValue.Type = "Variant"
                        returnValue.IsArray = False
                    Else
                        returnValue.Type = Procedure.ReturnType
                        returnValue.IsArray = Procedure.ReturnsArray
                    End If

                    ' The preferred variable name comes from the ReturnVariableNames lookup keyed
                    ' by procedure name, and otherwise is the procedure name itself;
                    ' FindOrCreateVariable uses it as the argument name.
                    Dim variableNamesInstance = ReturnVariableNames.GetInstance
                    If variableNamesInstance.variableNames.ContainsKey(Procedure.Name) Then
                        returnValue.Name = variableNamesInstance.variableNames(Procedure.Name)
                    Else
                        returnValue.Name = Procedure.Name
                    End If
                    'add Variable if not present yet
                    foundVariableName = CodeBuilderHelper.FindOrCreateVariable(returnValue, argumentTypesTwoVariables, argumentTypes, MappingTypeVariables, PreferencesDeclareVariables, Me.VariablesToDeclare)
                    ' InStr is a substring test, so a found name such as p also matches inside
                    ' "(pRange)". In that case a prefix-based name is used for the result instead.
                    If InStr(brackets, foundVariableName) > 0 Then
                        ' It might happen that we try to find a variable with the same type as the return value
                        ' this would result in the variable that holds the object that we need to assign the result
                        ' e.g. in Sub aFriends: set aFriend = ActiveSheet.ListObjects("tblFriends").DataBodyRange.Find(What:=<cursor>)
                        '   we would want to add default objects like Northwind.Suppliers, for now we just create a Dim p AS Person
                        '   for the result, unless p is the name found or new variables are not declared
                        _ReturnVariableName = Helper.GetPrefix(returnValue.Type)
                        ' The new name is declared only when declaring is preferred and it differs
                        ' from the variable already found.
                        If PreferencesDeclareVariables AndAlso _ReturnVariableName <> foundVariableName Then Me.VariablesToDeclare.Add(New Variable(_ReturnVariableName, returnValue.Type, returnValue.IsArray))
                    Else
                        _ReturnVariableName = foundVariableName
                    End If

                End If
            End If
            Dim SetKeyword As String = ""

            ' Object results need the Set keyword in VBA assignments.
            If VB6Helper.IsObjectType(Procedure.ReturnType) Then
                SetKeyword = "Set "
            End If
            ' The not-empty-line form is the bare call expression with brackets, for inserting
            ' into existing code; the empty-line form is a full statement.
            Me._ProcedureCallNotEmptyLine = ProcedureName + brackets
            ' Function and Get give ret = call; a Set property of enum type gives call =
            ' Enum<cursor>; any other Set gives call = ret, prefixed with Set for object types.
            If Procedure.KindName <> "Set" Then
                Me._ProcedureCallEmptyLine = SetKeyword + Me._ReturnVariableName & " = " & Me._ProcedureCallNotEmptyLine
            ElseIf returnTypeEnum Then
                Me._ProcedureCallEmptyLine = Me._ProcedureCallNotEmptyLine & " = " & Procedure.ReturnType & "<cursor>"
            Else
                Me._ProcedureCallEmptyLine = SetKeyword + Me._ProcedureCallNotEmptyLine & " = " & Me._ReturnVariableName
            End If
        End If
    End Sub

    ''' <summary>
    ''' The full statement for a blank line, set by Execute.
    ''' </summary>
    Private _ProcedureCallEmptyLine As String
    Public ReadOnly Property ProcedureCallEmptyLine As String
        Get
            Return _ProcedureCallEmptyLine
        End Get
    End Property
    ''' <summary>
    ''' The call expression alone; it is "" for procedures without a return value.
    ''' </summary>
    Private _ProcedureCallNotEmptyLine As String
    Public ReadOnly Property ProcedureCallNotEmptyLine As String
        Get
            Return _ProcedureCallNotEmptyLine
        End Get
    End Property
    ''' <summary>
    ''' The variable that receives the result. It is set only when Execute looks for a return
    ''' variable.
    ''' </summary>
    Private _ReturnVariableName As String
    Public ReadOnly Property ReturnVariableName As String
        Get
            Return _ReturnVariableName
        End Get
    End Property
    ''' <summary>
    ''' Every type containing "StringArray", StringArray2D included, maps to String; any other array
    ''' type gives "", which Execute turns into Variant.
    ''' </summary>
    Private Function InterpretArrayType(str As String)

        If (str.Contains(cStringArray)) Then
            Return "String"
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Missing attributes leave the Procedure's defaults in place, and the button is consulted only
    ''' to resolve a Parent of "parent".
    ''' </summary>
    Friend Function Parse(element As XElement, Optional button As CommandBarButtonCallProcedure = Nothing) As Procedure
        Dim result As New Procedure
        Dim attribute As XAttribute = Nothing
        attribute = element.Attribute("Name")
        If attribute IsNot Nothing Then result.Name = attribute.Value
        attribute = element.Attribute("ReturnType")
        If attribute IsNot Nothing Then

            ' Any ReturnType containing "Array" sets ReturnsArray, and the element type comes from
            ' InterpretArrayType.
            If attribute.Value.Contains(cArray) Then
                result.ReturnsArray = True
                result.ReturnType = InterpretArrayType(attribute.Value)
            Else
                result.ReturnType = attribute.Value
            End If

        End If
        attribute = element.Attribute("Class")
        If attribute IsNot Nothing Then
            result.ClassName = attribute.Value
        End If
        attribute = element.Attribute("Parent")
        If attribute IsNot Nothing Then
            Dim parent As String = attribute.Value
            ' The literal "parent" is replaced by the ParentClass of the popup holding the button.
            ' Without a button or popup it becomes "", so Execute falls back to ClassName.
            If parent = "parent" Then
                parent = ""
                If button IsNot Nothing AndAlso TypeOf button.Parent Is CommandBarPopup Then
                    Dim popup As CommandBarPopup = DirectCast(button.Parent, CommandBarPopup)
                    If Not String.IsNullOrEmpty(popup.ParentClass) Then
                        parent = popup.ParentClass
                    End If
                End If
            End If
            result.Parent = parent
        End If
        attribute = element.Attribute("Collection")
        If attribute IsNot Nothing Then
            result.CollectionProperty = attribute.Value
        End If
        attribute = element.Attribute("Kind")
        If attribute IsNot Nothing Then
            result.KindName = attribute.Value
            ' ProcKind is set only for Function and Sub. Property reads the ReadOnly attribute,
            ' Get is read-only, and Set is write-only. Any other value sets only KindName.
            Select Case attribute.Value
                Case "Function"
                    result.ProcKind = vbext_ProcKind.vbext_pk_Proc
                    result.Kind = CodeContext.CodeContext.ptProcedureType.ptFunction
                Case "Sub"
                    result.ProcKind = vbext_ProcKind.vbext_pk_Proc
                    result.Kind = CodeContext.CodeContext.ptProcedureType.ptSub
                Case "Property"
                    result.Kind = CodeContext.CodeContext.ptProcedureType.ptProperty
                    attribute = element.Attribute("ReadOnly")
                    If attribute IsNot Nothing Then result.IsReadOnly = (attribute.Value = "True")
                Case "Get"
                    result.Kind = CodeContext.CodeContext.ptProcedureType.ptProperty
                    result.IsReadOnly = True
                Case "Set"
                    result.Kind = CodeContext.CodeContext.ptProcedureType.ptProperty
                    result.IsWriteOnly = True
            End Select
        Else
            ' Without a Kind attribute, the presence of a return type decides between Sub and
            ' Function. An array return that is not a StringArray has ReturnType "" and therefore
            ' becomes a Sub.
            result.ProcKind = vbext_ProcKind.vbext_pk_Proc
            If String.IsNullOrEmpty(result.ReturnType) Then
                result.Kind = CodeContext.CodeContext.ptProcedureType.ptSub
            Else
                result.Kind = CodeContext.CodeContext.ptProcedureType.ptFunction
            End If
        End If
        attribute = element.Attribute("Source")
        If attribute IsNot Nothing Then
            result.Source = attribute.Value
        End If

        ' Only children named Arguments that have child elements contribute, and several of them
        ' would append their arguments in order.
        If element.HasElements Then
            For Each child As XElement In element.Elements()
                If child.Name = "Arguments" AndAlso child.HasElements Then
                    GetArguments(child, result)
                End If
            Next
        End If

        Return result

    End Function
    Private Sub GetArguments(argumentsElement As XElement, Procedure As Procedure)
        Dim argument As Argument
        Dim attribute As XAttribute
        For Each child As XElement In argumentsElement.Elements
            argument = New Argument
            ' The element name itself is the argument name.
            argument.Name = child.Name.ToString
            attribute = Nothing

            attribute = child.Attribute("Type")
            If attribute IsNot Nothing Then

                ' A Type containing "Array" marks an array; when Type is missing, the argument
                ' defaults to Variant.
                If attribute.Value.Contains(cArray) Then
                    argument.IsArray = True
                    argument.Type = InterpretArrayType(attribute.Value)
                Else
                    argument.Type = attribute.Value
                End If

            Else
                argument.Type = "Variant"
            End If


            attribute = child.Attribute("Optional")
            If attribute IsNot Nothing Then
                argument.IsOptional = attribute.Value = "True"
            End If

            attribute = child.Attribute("ParamArray")
            If attribute IsNot Nothing Then
                argument.IsParamArray = attribute.Value = "True"
            End If

            ' When present, the IsArray attribute overrides the array flag derived from Type.
            attribute = child.Attribute("IsArray")
            If attribute IsNot Nothing Then
                argument.IsArray = attribute.Value = "True"
            End If

            attribute = child.Attribute("ByVal")
            If attribute IsNot Nothing Then
                argument.IsByVal = attribute.Value = "True"
            End If

            ' Even an empty DefaultValue attribute makes DefaultValue non-Nothing, so Execute
            ' writes the argument instead of skipping it.
            attribute = child.Attribute("DefaultValue")
            If attribute IsNot Nothing Then
                argument.DefaultValue = attribute.Value
            End If

            Procedure.Arguments.Add(argument)
        Next
    End Sub
End Class
