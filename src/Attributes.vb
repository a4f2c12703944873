''' <summary>
''' Names of the attributes read from the XML definition files. XML names are case-sensitive, so
''' each value must match the files exactly, and renaming one breaks reading of existing files.
''' </summary>
Friend Class Attributes

    ''' <summary>
    ''' Because each value is a Const, it is fixed at compile time and can be used wherever a
    ''' constant expression is required, such as Select Case labels. Friend keeps these names
    ''' visible only within this assembly.
    ''' </summary>
    Friend Const AttributeName As String = "Name"
    Friend Const AttributePosition As String = "Position"
    Friend Const AttributeCaption As String = "Caption"
    Friend Const AttributeBeginGroup As String = "BeginGroup"
    Friend Const AttributeToolTipText As String = "ToolTipText"
    Friend Const AttributeStyle As String = "Style"
    ''' <summary>
    ''' The member name and its value differ here. The files carry "IconFile", so code that uses
    ''' AttributeIcon looks for that spelling, not "Icon".
    ''' </summary>
    Friend Const AttributeIcon As String = "IconFile"
    Friend Const AttributeCommand As String = "Command"
    Friend Const AttributeType As String = "Type"
    Friend Const AttributeUrl As String = "Url"
    Friend Const AttributeDynamic As String = "Dynamic"
    Friend Const AttributeReturnType As String = "ReturnType"
    Friend Const AttributeSource As String = "Source"
    Friend Const AttributeModule As String = "Module"

    Friend Const AttributeOptional As String = "Optional"
    Friend Const AttributeParamArray As String = "ParamArray"
    Friend Const AttributeIsArray As String = "IsArray"
    Friend Const AttributeByVal As String = "ByVal"
    Friend Const AttributeDefaultValue As String = "DefaultValue"
    Friend Const AttributeClass As String = "Class"
    Friend Const AttributeKind As String = "Kind"
    Friend Const AttributeReadOnly As String = "ReadOnly"
    Friend Const AttributePattern As String = "Pattern"
    Friend Const AttributeCollection As String = "Collection"
    Friend Const AttributeList As String = "List"

    ''' <summary>
    ''' "SourceFile" is a separate name from "Source", so an exact-match lookup for one never
    ''' returns the other.
    ''' </summary>
    Friend Const AttributeSourceFile As String = "SourceFile"
    Friend Const AttributeFolder As String = "Folder"
    Friend Const AttributeFile As String = "File"

    Friend Const AttributePreference As String = "Preference"
    Friend Const AttributeValue As String = "Value"
    Friend Const AttributeParent As String = "Parent"
    Friend Const AttributeTableName As String = "TableName"
    ''' <summary>
    ''' Likewise "Table" and "TableName", and "List" and "ListName", are distinct names, so each one
    ''' must be read separately.
    ''' </summary>
    Friend Const AttributeTable As String = "Table"
    Friend Const AttributeListName As String = "ListName"
    Friend Const AttributeHelp As String = "Help"

    ''' <summary>
    ''' "FragmentFolder" is distinct from "Folder".
    ''' </summary>
    Friend Const AttributeFragmentFolder As String = "FragmentFolder"

End Class
