''' <summary>
''' Turns collection patterns into VBA code. CollectionPattern holds one pattern's attributes, which
''' Parse reads from an XML element's Type, Pattern, Collection and Parent attributes.
''' CollectionPatternCodeBuilder.Execute looks for item, collection and parent variables declared
''' above the current line. It reuses any it finds and queues new declarations for the rest, then
''' adds the pattern's code lines. Its three output lists match the shape of CodeInserter's
''' CodeBlock and VariablesToDeclare and its ReturnVariable arguments.
''' </summary>
Class CollectionPattern
    ''' <summary>
    ''' These are the values matched against Pattern in Execute; any other value adds no code lines.
    ''' </summary>
    Friend Const ForEach As String = "ForEach"
    Friend Const ItemByNumber As String = "ItemByNumber"
    Friend Const ItemByName As String = "ItemByName"
    Friend Const ItemByUndecided As String = "ItemByUndecided"
    Friend Const ForCount As String = "ForCount"
    Friend Const Count As String = "Count"
    Friend Const Delete As String = "Delete"

    ''' <summary>
    ''' Every property starts empty, so a missing attribute leaves an empty string rather than
    ''' Nothing.
    ''' </summary>
    Sub New()
        Parent = String.Empty
        Collection = String.Empty
        Type = String.Empty
        Pattern = String.Empty
        Name = String.Empty
    End Sub

    Friend Property Name As String
    Friend Property Pattern As String
    Friend Property Type As String
    Friend Property Collection As String
    Friend Property Parent As String
End Class



Class CollectionPatternCodeBuilder
    ''' <summary>
    ''' Execute only appends to these lists and never clears them, so a second call on the same
    ''' instance adds to the first call's output.
    ''' </summary>
    Private _CodeBlock As New List(Of String)
    Private _VariablesToDeclare As New List(Of Variable)
    Private _ReturnVariableNames As New List(Of String)
    ReadOnly Property CodeBlock As List(Of String)
        Get
            Return _CodeBlock
        End Get
    End Property
    ReadOnly Property VariablesToDeclare As List(Of Variable)
        Get
            Return _VariablesToDeclare
        End Get
    End Property
    ReadOnly Property ReturnVariableNames As List(Of String)
        Get
            Return _ReturnVariableNames
        End Get
    End Property

    ''' <summary>
    ''' Parses without a menu button, so a Parent of "parent" becomes empty.
    ''' </summary>
    Public Sub Execute(ByVal CollectionPatternElement As XElement, ByVal VariablesAboveCurrentLine As List(Of Variable), EmptyLine As Boolean, ByVal PreferencesDeclareVariables As Boolean, ByVal PreferencesExplicitArguments As Boolean, ByVal PreferencesUseShortSyntaxForItemInCollection As Boolean)
        Dim CollectionPattern As CollectionPattern = Parse(CollectionPatternElement)
        Execute(CollectionPattern, VariablesAboveCurrentLine, EmptyLine, PreferencesDeclareVariables, PreferencesExplicitArguments, PreferencesUseShortSyntaxForItemInCollection)
    End Sub
    ''' <summary>
    ''' EmptyLine selects between a full statement for an empty line and a bare expression to splice
    ''' into an existing line. The pattern decides which variables are declared and which of them
    ''' skip an assignment.
    ''' </summary>
    Public Sub Execute(ByVal CollectionPattern As CollectionPattern, ByVal VariablesAboveCurrentLine As List(Of Variable), EmptyLine As Boolean, ByVal PreferencesDeclareVariables As Boolean, ByVal PreferencesExplicitArguments As Boolean, ByVal PreferencesUseShortSyntaxForItemInCollection As Boolean)

        Dim existingItemVar As String = String.Empty
        Dim myParentVar As String = String.Empty

        'First we have to check if we have an item object variable and a collection object variable
        existingItemVar = CodeBuilderHelper.LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine, CollectionPattern.Type)

        ' An existing variable of the collection type serves as the collection expression itself,
        ' so no parent is needed.
        Dim myCollectionVar As String = CodeBuilderHelper.LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine, CollectionPattern.Collection)
        If String.IsNullOrEmpty(myCollectionVar) Then

            'If the collection is the parent of the collection (e.g. Members for Team Owner in MS Access), we don't need any parent object
            If CollectionPattern.Parent = "Database" Then
                myParentVar = "CurrentDb"
                'If collection bla of type {Class}.blaCollection actually is class.collection, we don't need any parent object
            ElseIf Helper.ClassesForSpecialHandling.Contains(CollectionPattern.Parent) Then
                myParentVar = CollectionPattern.Parent
            Else
                Dim newVariable As New Variable
                ' If no parent variable exists, a new one named by Helper.GetPrefix is declared.
                ' If that name is empty, nothing is declared and the expression starts with the
                ' dot.
                myParentVar = CodeBuilderHelper.LastObjectVariableAboveCurrentLine(VariablesAboveCurrentLine, CollectionPattern.Parent)
                If String.IsNullOrEmpty(myParentVar) Then
                    'a variable for the parent object is missing, so we will create it
                    myParentVar = Helper.GetPrefix(CollectionPattern.Parent)
                    If Not String.IsNullOrEmpty(myParentVar) Then
                        newVariable.Name = myParentVar
                        newVariable.Type = CollectionPattern.Parent
                        VariablesToDeclare.Add(newVariable)
                    End If
                End If
            End If
        End If

        'Preparation of parts of the new String
        Dim myBuildString As String = IIf(String.IsNullOrEmpty(myCollectionVar), myParentVar & "." & CollectionPattern.Collection, myCollectionVar)

        Dim myItemVar As String

        ' An existing item variable wins over the prefix name; "ite" is used when neither is
        ' available.
        myItemVar = Helper.GetPrefix(CollectionPattern.Type)

        If existingItemVar.Length > 0 Then myItemVar = existingItemVar

        If String.IsNullOrEmpty(myItemVar) Then myItemVar = "ite"

        Dim myItemRef As String
        myItemRef = ""

        ' wenn der Itemzugriff als ".Item(...)" statt "(...)" geschrieben werden soll
        If PreferencesUseShortSyntaxForItemInCollection = "0" Then myItemRef = ".Item"

        'new VariableName and type
        Dim patternVariable As New Variable

        Select Case CollectionPattern.Pattern
            Case CollectionPattern.ForEach
                'For Each
                patternVariable.Name = myItemVar
                patternVariable.Type = CollectionPattern.Type
                ' Listed in _ReturnVariableNames so it gets no assignment line, since the loop
                ' assigns it.
                If Not CodeBuilderHelper.VariableExists(patternVariable, VariablesAboveCurrentLine) Then
                    VariablesToDeclare.Add(patternVariable)
                    _ReturnVariableNames.Add(patternVariable.Name)
                End If
                CodeBlock.Add("For Each " & myItemVar & " In " & myBuildString)
                ' A lone tab forms the loop body line, one level deeper than For and Next.
                CodeBlock.Add(vbTab)
                CodeBlock.Add("Next " & myItemVar)
            Case CollectionPattern.ForCount
                ' The counter is always "i" and runs from 0 to Count - 1. For example, "For i = 0
                ' To obj.Items.Count - 1" is followed by "Set ite = obj.Items(i)", with ".Item"
                ' inserted before "(i)" when myItemRef is set.
                patternVariable.Name = "i"
                patternVariable.Type = "Long"
                If Not CodeBuilderHelper.VariableExists(patternVariable, VariablesAboveCurrentLine) Then
                    VariablesToDeclare.Add(patternVariable)
                    ' The loop sets the counter, so it gets no assignment line.
                    _ReturnVariableNames.Add(patternVariable.Name)
                End If
                ' The loop body sets the item, so it is declared without an assignment line too.
                Dim itemVariable As New Variable(myItemVar, CollectionPattern.Type)
                If Not CodeBuilderHelper.VariableExists(itemVariable, VariablesAboveCurrentLine) Then
                    VariablesToDeclare.Add(itemVariable)
                    _ReturnVariableNames.Add(itemVariable.Name)
                End If

                CodeBlock.Add("For i = 0 To " & myBuildString & ".Count - 1")
                CodeBlock.Add(vbTab & "Set " & myItemVar & " = " & myBuildString & myItemRef & "(i)")
                CodeBlock.Add(vbTab)
                CodeBlock.Add("Next i")
            Case CollectionPattern.Delete
                ' cannot be dynamic
                If EmptyLine Then
                    CodeBlock.Add(myBuildString & ".Delete()")
                End If
            Case CollectionPattern.Count, CollectionPattern.ItemByName, CollectionPattern.ItemByNumber, CollectionPattern.ItemByUndecided
                Dim myLinePrefix As String = ""

                Select Case CollectionPattern.Pattern
                    Case CollectionPattern.ItemByName, CollectionPattern.ItemByNumber, CollectionPattern.ItemByUndecided
                        Dim myAdditionalVar As String = ""

                        Select Case CollectionPattern.Pattern
                            Case CollectionPattern.ItemByName, CollectionPattern.ItemByNumber
                                ' ItemByName uses a String index named from the String prefix plus
                                ' "Name", or "strName" when there is no prefix. ItemByNumber uses
                                ' a Long "i". Unlike the item variable, the index is not added to
                                ' _ReturnVariableNames.
                                Dim indexVariable As New Variable
                                If CollectionPattern.Pattern = CollectionPattern.ItemByName Then
                                    myAdditionalVar = Helper.GetPrefix("String")
                                    If String.IsNullOrEmpty(myAdditionalVar) Then myAdditionalVar = "str"
                                    myAdditionalVar = myAdditionalVar + "Name"
                                    indexVariable.Type = "String"
                                ElseIf CollectionPattern.Pattern = CollectionPattern.ItemByNumber Then
                                    myAdditionalVar = "i"
                                    indexVariable.Type = "Long"
                                End If
                                indexVariable.Name = myAdditionalVar
                                If Not CodeBuilderHelper.VariableExists(indexVariable, VariablesAboveCurrentLine) Then
                                    VariablesToDeclare.Add(indexVariable)
                                End If
                            Case CollectionPattern.ItemByUndecided
                                ' The marker takes the index's place, so the caret lands inside
                                ' the parentheses.
                                myAdditionalVar = "<cursor>"
                        End Select
                        'Line completion in the code window
                        myBuildString = myBuildString & "(" & myAdditionalVar & ")"
                        ' On an empty line, "Set ite = " makes a full statement such as "Set ite =
                        ' obj.Items(strName)", and the item variable is declared. On other lines
                        ' only the expression is added.
                        If EmptyLine Then
                            'We can set the cursor in a new empy codeline without adding a linebreak at the end
                            myLinePrefix = "Set " & myItemVar & " = "

                            'new VariableName and type
                            patternVariable.Name = myItemVar
                            patternVariable.Type = CollectionPattern.Type
                        End If
                    Case CollectionPattern.Count 'Return the number of items in this collection
                        'Line completion in the code window
                        myBuildString = myBuildString & ".Count"

                        ' On an empty line this gives "iCount = obj.Items.Count" with a Long
                        ' iCount; otherwise just "obj.Items.Count".
                        If EmptyLine Then
                            myLinePrefix = "iCount = "

                            'new VariableName and type
                            patternVariable.Name = "iCount"
                            patternVariable.Type = "Long"
                        End If
                End Select

                'Line completion in the code window
                myBuildString = myLinePrefix & myBuildString
                CodeBlock.Add(myBuildString)

                'Variables to add above the current line
                ' The item or count variable is named only on an empty line.
                If EmptyLine AndAlso Not CodeBuilderHelper.VariableExists(patternVariable, VariablesAboveCurrentLine) Then
                    VariablesToDeclare.Add(patternVariable)
                    _ReturnVariableNames.Add(patternVariable.Name)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A Parent of "parent" becomes the ParentClass of the popup holding the button. It becomes
    ''' empty when there is no button, the button's parent isn't a CommandBarPopup, or ParentClass
    ''' is empty. Any other Parent is kept as written.
    ''' </summary>
    Friend Function Parse(element As XElement, Optional button As CommandBarButtonInsertCollectionPattern = Nothing) As CollectionPattern
        Parse = New CollectionPattern

        Dim attr As XAttribute

        attr = element.Attribute("Type")
        If attr IsNot Nothing Then Parse.Type = attr.Value

        attr = element.Attribute("Pattern")
        If attr IsNot Nothing Then Parse.Pattern = attr.Value

        attr = element.Attribute("Collection")
        If attr IsNot Nothing Then Parse.Collection = attr.Value

        attr = element.Attribute("Parent")
        If attr IsNot Nothing Then
            Dim strParent As String = attr.Value
            Select Case strParent
                Case "parent"
                    strParent = ""
                    If button IsNot Nothing AndAlso TypeOf (button.Parent) Is CommandBarPopup Then
                        Dim cbp As CommandBarPopup = button.Parent
                        If Not String.IsNullOrEmpty(cbp.ParentClass) Then
                            strParent = cbp.ParentClass
                        End If
                    End If
            End Select
            Parse.Parent = strParent
        End If
    End Function
End Class
