''' <summary>
''' The declare actions of the Variable and Procedure menus, clicked through the items of
''' toolbar.xml on a module taken from the sample project.
''' </summary>
Public Class DeclareTests
    Private Const Sample As String =
        "Option Explicit" & vbCrLf &
        "Private mCount As Long" & vbCrLf &
        "" & vbCrLf &
        "Public Sub Main()" & vbCrLf &
        "    Dim message As String" & vbCrLf &
        "    " & vbCrLf &
        "End Sub" & vbCrLf &
        "" & vbCrLf &
        "Private Function Greeting(ByVal list As Collection)" & vbCrLf &
        "End Function"

    ''' <summary>Opens the sample, optionally rewrites a line, and places the caret on it.</summary>
    Private Shared Function At(line As Integer, column As Integer, Optional text As String = Nothing, Optional type As vbext_ComponentType = vbext_ComponentType.vbext_ct_StdModule) As VBE
        Dim vbe = TestIde.OpenWithData(Sample, type)
        If text IsNot Nothing Then vbe.ActiveCodePane.CodeModule.ReplaceLine(line, text)
        TestIde.Caret(vbe, line, column)
        Return vbe
    End Function

    ''' <summary>
    ''' Opens the sample at a caret as At does (line 0: the IDE is already open), then opens the
    ''' menus of toolbar.xml along the captions as the toolbar does (lists included) and runs the
    ''' action of the last item, as a click does once the licence gate lets it through.
    ''' </summary>
    Private Shared Function Click(line As Integer, column As Integer, text As String, ParamArray captions() As String) As VBE
        Dim vbe = If(line = 0, Nothing, At(line, column, text))
        Dim menu As New CommandBarButtonMenu() With {.MenuStrip = New ContextMenuStrip()}
        Dim element = XDocument.Load(Path.Combine(AppSettings.AppPath, "toolbar.xml")).Root.Elements().First(Function(e) e.@Caption = captions(0))
        Dim control As New CommandBarControl(element, menu)
        For Each caption In captions.Skip(1)
            Dim popup = CType(control.Inherited, CommandBarPopup)
            popup.ParseControls(Nothing)
            control = popup.Controls.First(Function(c) c.Caption = caption)
        Next
        TestIde.Execute(control)
        ' The project popup built here belongs to no toolbar; a toolbar's unload would clear it.
        AppToolbar.CurrentProjectPopup = Nothing
        Return vbe
    End Function

    ''' <summary>Checks the lines from the first on, as many as expected holds, and the caret left.</summary>
    Private Shared Sub Expect(vbe As VBE, first As Integer, expected As String, Optional caret As String = Nothing)
        Assert.Equal(expected, vbe.ActiveCodePane.CodeModule.Lines(first, expected.Split({vbCrLf}, StringSplitOptions.None).Length))
        If caret Is Nothing Then Return
        Dim line, column, endLine, endColumn As Integer
        vbe.ActiveCodePane.GetSelection(line, column, endLine, endColumn)
        Assert.Equal(caret, line & ":" & column)
    End Sub

    <Fact>
    Public Sub DimOnABlankLineInAProcedureDeclaresAPrefixedVariable()
        Expect(Click(6, 5, Nothing, "&Variable", "&Dim", "&Long"), 6, "    Dim lng As Long", "6:12")
    End Sub

    <Fact>
    Public Sub FixedArrayOnABlankLineInAProcedureGetsItsBounds()
        Expect(Click(6, 5, Nothing, "&Variable", "&Array", "&Fixed", "&String"), 6, "    Dim str(0 To 10) As String", "6:12")
    End Sub

    <Fact>
    Public Sub PrivateConstantInTheDeclarationsGetsAPrefixAndAnEmptyValue()
        Expect(Click(3, 1, Nothing, "&Variable", "&Constant", "&Private", "&String"), 2,
               "Private mCount As Long" & vbCrLf & "Private Const cstr As String = """"" & vbCrLf, "3:19")
    End Sub

    <Fact>
    Public Sub PublicFunctionBetweenProceduresIsWrittenWithItsEnd()
        Expect(Click(8, 1, Nothing, "&Procedure", "P&ublic", "&Function", "&Long"), 7,
               "End Sub" & vbCrLf & "Public Function () As Long" & vbCrLf & vbTab & vbCrLf & "End Function" & vbCrLf, "8:17")
    End Sub

    <Fact>
    Public Sub PropertyFromTheDialogWritesGetLetAndItsMemberAfterTheDeclarations()
        Dim vbe = At(8, 8, "Private", vbext_ComponentType.vbext_ct_ClassModule)
        ' A comment above the first procedure belongs to it, so the member goes above the comment.
        vbe.ActiveCodePane.CodeModule.ReplaceLine(3, "' Starts the work")
        TestIde.Caret(vbe, 8, 8)
        Dim scopeShown As Boolean
        Dim timer As New Timer() With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each form In Application.OpenForms.OfType(Of FormDeclareProperty)().ToList()
                                       If form.TextBoxName.Text = "" Then
                                           scopeShown = form.rbtnPrivate.Checked
                                           form.TextBoxName.Text = "Total"
                                           form.btnOk.PerformClick()
                                       Else
                                           form.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            Click(0, 0, Nothing, "&Procedure", "&New", "Propert&y", "&Long")
        Finally
            timer.Stop()
        End Try
        Assert.True(scopeShown)
        Expect(vbe, 2, "Private mCount As Long" & vbCrLf & "Private mlngTotal As Long" & vbCrLf & "' Starts the work" & vbCrLf & "Public Sub Main()")
        Expect(vbe, 8, "End Sub" & vbCrLf &
               "Private Property Get Total() As Long" & vbCrLf & vbTab & "Total = mlngTotal" & vbCrLf & "End Property" & vbCrLf &
               "Private Property Let Total(rData As Long)" & vbCrLf & vbTab & "mlngTotal = rData" & vbCrLf & "End Property" & vbCrLf &
               "Private Function Greeting(ByVal list As Collection)")
    End Sub

    <Fact>
    Public Sub ScopeComesFromThePopupOrFromTheScopeWordOnTheLine()
        Expect(Click(3, 1, Nothing, "&Variable", "P&ublic", "&Long"), 3, "Public lng As Long", "3:11")
        ' An indented scope word keeps its indent once, on every line of the procedure.
        Expect(Click(8, 10, "  Private", "&Procedure", "&New", "&Sub"), 8, "  Private Sub ()" & vbCrLf & "  " & vbTab & vbCrLf & "  End Sub", "8:15")
    End Sub

    <Fact>
    Public Sub DeclarationLinesTakeTheNewNameAfterACommaAndBeforeAComment()
        Expect(Click(2, 23, "Private mCount As Long ' items", "&Variable", "&Private", "&String"), 2,
               "Private mCount As Long, str As String ' items", "2:28")
        Expect(Click(2, 29, "Private Const cA As Long = 1 ' first", "&Variable", "&Constant", "&Private", "&Long"), 2,
               "Private Const cA As Long = 1, clng As Long = 0 ' first", "2:35")
    End Sub

    <Fact>
    Public Sub DeclarationLinesTakeNoNameBeforeTheirKeyword()
        Expect(Click(2, 1, "Private Const cA As Long = 1", "&Variable", "&Constant", "&Private", "&Long"), 2, "Private Const cA As Long = 1")
        Expect(Click(2, 1, Nothing, "&Variable", "&Private", "&String"), 2, "Private mCount As Long")
    End Sub

    <Fact>
    Public Sub ProcedureHeaderTakesArgumentsAndAReturnTypeWithoutScope()
        Expect(Click(9, 51, Nothing, "&Variable", "A&rgument", "&Long"), 9, "Private Function Greeting(ByVal list As Collection, lng As Long)", "9:56")
        Expect(Click(9, 51, Nothing, "&Variable", "&Optional", "&Long"), 9, "Private Function Greeting(ByVal list As Collection, Optional lng As Long)")
        Expect(Click(9, 52, Nothing, "&Variable", "&Array", "&Dynamic", "&Long"), 9, "Private Function Greeting(ByVal list As Collection) As Long()", "9:62")
        Expect(Click(9, 52, Nothing, "&Variable", "&Optional", "&Long"), 9, "Private Function Greeting(ByVal list As Collection) As Long")
    End Sub
End Class
