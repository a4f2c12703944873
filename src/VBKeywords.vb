''' <summary>
''' Named string constants for VB6 keywords, spelled as they appear in VB6 source, so one spelling
''' can serve wherever these words are matched.
''' </summary>
Friend Module VBKeywords

#Region "VB Keywords"
    Public Const kwDim As String = "Dim"
    Public Const kwConst As String = "Const"
    Public Const kwStatic As String = "Static"
    Public Const kwWith As String = "With"
    Public Const kwPublic As String = "Public"
    Public Const kwPrivate As String = "Private"
    Public Const kwGlobal As String = "Global"
    Public Const kwFriend As String = "Friend"
    ''' <summary>
    ''' In VB6, Property is followed by Get, Let or Set to name the kind of property procedure.
    ''' </summary>
    Public Const kwGet As String = "Get"
    Public Const kwLet As String = "Let"
    Public Const kwSet As String = "Set"
    Public Const kwFunction As String = "Function"
    Public Const kwSub As String = "Sub"
    Public Const kwProperty As String = "Property"
    Public Const kwEnd As String = "End"
#End Region

End Module
