''' <summary>
''' Holds the VBA type names as string constants, spelled as the type literals PropertyDeclarer
''' compares against.
''' </summary>
Public Class Types
    Friend Const cvbaString = "String"
    Friend Const cvbaByte = "Byte"
    Friend Const cvbaBoolean = "Boolean"
    Friend Const cvbaInteger = "Integer"
    Friend Const cvbaLong = "Long"
    Friend Const cvbaSingle = "Single"
    Friend Const cvbaDouble = "Double"
    Friend Const cvbaCurrency = "Currency"
    Friend Const cvbaDate = "Date"
    Friend Const cvbaVariant = "Variant"
    Friend Const cvbaObject = "Object"
    Friend Const cvbaCollection = "Collection"
End Class
