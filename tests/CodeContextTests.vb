''' <summary>
''' Opens a small module in the test IDE, puts the caret at a given line and column, and checks what
''' CurrentLine and RuleAllow report for that spot. The reports cover the position in the module,
''' the enclosing procedure and its end line, the With variable, typed constants and the module
''' kind. Each test opens its own IDE, and the checks run only after Caret, so they see that
''' position.
''' </summary>
Public Class CodeContextTests
    Private Const Sample As String =
        "Option Explicit" & vbCrLf &
        "Private mTotal As Long" & vbCrLf &
        "" & vbCrLf &
        "' Adds the holiday count" & vbCrLf &
        "Public Sub IsPublicHoliday()" & vbCrLf &
        "    Dim SubTotal As Long" & vbCrLf &
        "    SubTotal = 1" & vbCrLf &
        "    With mCol" & vbCrLf &
        "        " & vbCrLf &
        "    End With" & vbCrLf &
        "End Sub" & vbCrLf &
        "" & vbCrLf &
        "Private Function Twice(ByVal n As Long) As Long" & vbCrLf &
        "    Twice = n * 2" & vbCrLf &
        "End Function"

    <Fact>
    Public Sub CaretInProcedureBodyIsFoundWithItsProcedure()
        Dim vbe = TestIde.Open(Sample)
        TestIde.Caret(vbe, 7, 5)
        Assert.Equal(cpimCursorPositionInModule.cpimInsideProcedure, CurrentLine.PositionInModule)
        Assert.Equal("IsPublicHoliday", CurrentLine.Procedure.Name)
        Assert.True(RuleAllow.CurrentLineIsInProcedure)
    End Sub

    <Fact>
    Public Sub CaretInDeclarationsAndBetweenProceduresIsPlaced()
        Dim vbe = TestIde.Open(Sample)
        TestIde.Caret(vbe, 2, 1)
        Assert.Equal(cpimCursorPositionInModule.cpimModuleDeclarationSection, CurrentLine.PositionInModule)
        TestIde.Caret(vbe, 4, 1)
        ' The comment line directly above the first procedure still counts as the last declaration
        ' line.
        Assert.True(CurrentLine.CursorPositionLastModuleDeclarationLine)
        TestIde.Caret(vbe, 12, 1)
        Assert.Equal(cpimCursorPositionInModule.cpimBetweenProcedures, CurrentLine.PositionInModule)
        Assert.False(CurrentLine.CursorPositionLastModuleDeclarationLine)
    End Sub

    <Fact>
    Public Sub CommentAfterCodeIsSeenWhateverItHolds()
        ' The trailing comment holds an apostrophe and doubled quotes, and the line must still not
        ' be read as an empty new line.
        Dim vbe = TestIde.Open("Sub A()" & vbCrLf & "    If s = ""a"" Then ' it's ""b""" & vbCrLf & "End Sub")
        TestIde.Caret(vbe, 2, 20)
        Assert.False(RuleAllow.CurrentLineIsNewLine)
    End Sub

    <Fact>
    Public Sub ProcedureEndsAtItsEndLineAndKnowsItsWithVariable()
        Dim vbe = TestIde.Open(Sample)
        TestIde.Caret(vbe, 9, 9)
        Assert.Equal(11, CurrentLine.Procedure.ProcBodyEndLine)
        Assert.Equal("mCol", CurrentLine.WithVariableName)
    End Sub

    <Fact>
    Public Sub TypedConstantInProcedureKeepsItsType()
        Dim vbe = TestIde.Open("Public Sub Work()" & vbCrLf & "    Const Rate As Double = 1.5" & vbCrLf & "End Sub")
        TestIde.Caret(vbe, 2, 5)
        Assert.Equal("Double", CurrentLine.Procedure.Constants.Single().Type)
    End Sub

    <Fact>
    Public Sub ClassModuleIsToldFromStandardModule()
        Dim vbe = TestIde.Open(Sample, vbext_ComponentType.vbext_ct_ClassModule)
        TestIde.Caret(vbe, 7, 5)
        Assert.True(RuleAllow.InClassModule)
        Assert.False(RuleAllow.InNormalModule)
    End Sub
End Class
