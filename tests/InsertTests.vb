''' <summary>
''' The insert actions of the toolbar (With, name, collection patterns, fragments, procedure calls,
''' arguments, class module), each clicked on a caret in Work and checked by the code it writes.
''' </summary>
Public Class InsertTests
    ''' <summary>
    ''' Tests that click a caption under this popup with True reach the files Fragment writes, such
    ''' as "Count Calls" for Count Calls.vb6.
    ''' </summary>
    Private Const Folder As String = "<CommandBarPopup Caption=""&amp;Insert Tests"" />"
    ''' <summary>
    ''' The popup takes its items from form.xml; the captions clicked through it (&amp;Show,
    ''' &amp;TextWidth, M&amp;ove and the Controls patterns) come from there, and the expected code
    ''' calls them on f, the Form argument of Work.
    ''' </summary>
    Private Const FormXml As String = "<CommandBarPopupExternal Caption=""&amp;Form"" SourceFile=""form.xml"" Parent=""Form"" FragmentFolder=""Form"" />"

    ''' <summary>Opens Work with the given body lines, the caret on the first blank line of the body.</summary>
    Private Shared Function OpenWork(ParamArray body As String()) As VBE
        Dim vbe = TestIde.OpenWithData(Work(body))
        Dim line = Array.IndexOf(body, "    ") + 5
        TestIde.Caret(vbe, line, 5)
        Return vbe
    End Function

    Private Shared Function Work(ParamArray body As String()) As String
        ' col is always declared, so With and Collection arguments can find an object variable;
        ' expected texts are rebuilt through Work so that the header and End Sub match exactly.
        Return String.Join(vbCrLf, {"Option Explicit", "", "Public Sub Work(ByVal f As Form)", "    Dim col As Collection"}.Concat(body).Concat({"End Sub"}))
    End Function

    Private Shared Function Item(caption As String, action As String) As String
        ' Caption and action are spliced in raw, so the caption must already be XML-escaped (&amp;
        ' before the access key), while the caption passed to TestIde.Click uses a plain &.
        Return "<CommandBarPopup Caption=""&amp;Insert""><CommandBarButton Caption=""" & caption & """>" & action & "</CommandBarButton></CommandBarPopup>"
    End Function

    Private Shared Sub AssertCaret(vbe As VBE, line As Integer, column As Integer)
        Dim l, c, l2, c2 As Integer
        vbe.ActiveCodePane.GetSelection(l, c, l2, c2)
        ' Only the start of the selection is compared; its end is read but not checked.
        Assert.Equal({line, column}, {l, c})
    End Sub

    ''' <summary>Writes a file in the fragment folder of the popup Folder and returns its path.</summary>
    Private Shared Function Fragment(name As String, ParamArray lines As String()) As String
        ' The folder is named after the popup in Folder and is created if missing; no test here
        ' deletes the files, so later tests can see earlier fragments.
        Dim file = Path.Combine(Directory.CreateDirectory(Path.Combine(AppSettings.FragmentsFolder, "Insert Tests")).FullName, name)
        ' Lines are joined with CRLF and no trailing line break; with no lines the file is empty,
        ' which is enough to give the file dialog an existing path.
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines))
        Return file
    End Function

    ''' <summary>
    ''' Answers the modal dialogs an action opens: a timer hands each new open form to answer once,
    ''' and closes a form still open at a later tick, so no dialog outlives the action.
    ''' </summary>
    Private Shared Sub Answering(answer As Action(Of Form), run As Action)
        ' Forms already handed to answer; a form seen again at a later tick is closed instead of
        ' being answered twice.
        Dim answered As New List(Of Form)
        ' Tick, a Windows Forms timer event, runs on this thread while the modal dialog inside run
        ' pumps messages; Using disposes the timer once run returns.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' ToList copies OpenForms first, since Close removes a form
                                       ' from that collection during the loop.
                                       For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                           ' The single-line If puts both statements after Else,
                                           ' so a new form is recorded before answer runs, and
                                           ' answer may then close it itself.
                                           If answered.Contains(f) Then f.Close() Else answered.Add(f) : answer(f)
                                       Next
                                   End Sub
            timer.Start()
            run()
        End Using
    End Sub

    <Fact>
    Public Sub InsertWithWritesABlockForTheLastObjectVariable()
        Dim vbe = OpenWork("    ")
        TestIde.Click(Item("&amp;With", "<InsertWith />"), "&With")
        Assert.Equal(Work("    With col", "        ", "    End With", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 6, 9)
    End Sub

    <Fact>
    Public Sub InsertWithKeepsTheUnderscoresOfContinuedDeclarations()
        Dim vbe = OpenWork("    Dim the_form As Form, _", "        n As Long", "    ")
        TestIde.Click(Item("&amp;With", "<InsertWith />"), "&With")
        Assert.Equal("    With the_form", vbe.ActiveCodePane.CodeModule.Lines(7, 1))
        ' The same check on a continued procedure header, where the_form is a parameter rather
        ' than a Dim.
        vbe = TestIde.OpenWithData(String.Join(vbCrLf, "Public Sub Work(ByVal the_form As Form, _", "    ByVal n As Long)", "    ", "End Sub"))
        TestIde.Caret(vbe, 3, 5)
        TestIde.Click(Item("&amp;With", "<InsertWith />"), "&With")
        Assert.Equal("    With the_form", vbe.ActiveCodePane.CodeModule.Lines(3, 1))
    End Sub

    <Fact>
    Public Sub InsertWithTakesAVariableDeclaredAfterAColonInAString()
        ' The colon inside the quoted string must not split the statement; only the colon after
        ' the string starts the Dim of frm.
        Dim vbe = OpenWork("    Debug.Print ""a:b"": Dim frm As Form", "    ")
        TestIde.Click(Item("&amp;With", "<InsertWith />"), "&With")
        Assert.Equal("    With frm", vbe.ActiveCodePane.CodeModule.Lines(6, 1))
    End Sub

    <Fact>
    Public Sub CallProcedureTakesAnObjectVariableDeclaredAsNew()
        ' A Dim ... As New still declares an object variable, so names fills the Collection
        ' argument.
        Dim vbe = TestIde.OpenWithData(String.Join(vbCrLf, "Public Sub Work()", "    Dim names As New Collection", "    ", "End Sub"))
        TestIde.Caret(vbe, 3, 5)
        TestIde.Click(Item("&amp;Report", "<CallProcedure Name=""Report"" Kind=""Sub""><Arguments><Items Type=""Collection"" /></Arguments></CallProcedure>"), "&Report")
        Assert.Equal("    Report names", vbe.ActiveCodePane.CodeModule.Lines(3, 1))
    End Sub

    <Fact>
    Public Sub InsertNameQuotesTheModuleNameAfterAnEqualSign()
        Dim vbe = OpenWork("    x = ", "    ")
        TestIde.Caret(vbe, 5, 9)
        TestIde.Click(Item("&amp;Module Name", "<InsertName Name=""CurrentModule"" />"), "&Module Name")
        Assert.Equal(Work("    x = ""Module1""", "    "), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub InsertNameOfASelectedFileTakesItFromTheFileDialog()
        ' The empty file exists only to give the dialog a real path to choose.
        Dim file = Fragment("My Data.txt")
        Dim vbe = OpenWork("    x = ", "    ")
        TestIde.Caret(vbe, 5, 9)
        Answering(Sub(dialog)
                      ' Mono's open dialog: the second combo box takes the file name.
                      dialog.Controls.OfType(Of ComboBox)().ElementAt(1).Text = file
                      ' The button is found by its text, so this answer depends on the dialog's
                      ' English label.
                      dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                  End Sub,
                  Sub() TestIde.Click(Item("Select F&amp;ile...", "<InsertName Name=""SelectFile"" />"), "Select F&ile..."))
        ' The chosen full path goes in quotes as it is, spaces included.
        Assert.Equal(Work("    x = """ & file & """", "    "), TestIde.Text(vbe))
    End Sub

    <Theory>
    <InlineData("Controls &Loop by Index", "    Dim i As Long, ctl As Control|    For i = 0 To f.Controls.Count - 1|        Set ctl = f.Controls.Item(i)|        |    Next i|    ")>
    <InlineData("For &Each Control in parent", "    Dim ctl As Control|    For Each ctl In f.Controls|        |    Next ctl|    ")>
    <InlineData("Controls.&Count", "    Dim iCount As Long|    iCount = f.Controls.Count|    ")>
    <InlineData("Control by &Name", "    Dim strName As String, ctl As Control|    strName = |    Set ctl = f.Controls(strName)|    ")>
    <InlineData("Cont&rols(...)", "    Dim ctl As Control|    Set ctl = f.Controls()|    ")>
    Public Sub InsertCollectionPatternWritesThePatternWithItsDeclarations(caption As String, code As String)
        Dim vbe = OpenWork("    ")
        TestIde.Click(FormXml, caption)
        ' Splitting on | gives the lines Work joins; in the Count case the pattern replaces the
        ' blank line with a Dim iCount line and the assignment, and a blank line remains after
        ' them.
        Assert.Equal(Work(code.Split("|"c)), TestIde.Text(vbe))
    End Sub

    <Theory>
    <InlineData("Controls.&Count", "    Debug.Print f.Controls.Count")>
    <InlineData("Control by &Name", "    Dim strName As String: strName = |    Debug.Print f.Controls(strName)")>
    Public Sub InsertCollectionPatternOnACodeLineDeclaresNoItemVariable(caption As String, code As String)
        ' On a code line the pattern completes the expression, so Count writes no iCount; Control
        ' by Name still declares strName, with its assignment after a colon on one line.
        Dim vbe = OpenWork("    Debug.Print ", "    ")
        TestIde.Caret(vbe, 5, 17)
        TestIde.Click(FormXml, caption)
        Assert.Equal(Work(code.Split("|"c).Concat({"    "}).ToArray()), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub InsertFragmentFromCDataPutsTheCaretAtItsMarker()
        Dim vbe = OpenWork("    ")
        ' The CDATA text uses LF breaks and a tab for the inner indent, which ends up as four
        ' spaces added to the caret's indent; <cursor> is dropped, leaving two spaces, and the
        ' caret takes its place at 5:8.
        TestIde.Click(Item("&amp;If ... Then", "<InsertFragment><![CDATA[If <cursor> Then" & vbLf & vbTab & vbLf & "End If]]></InsertFragment>"), "&If ... Then")
        Assert.Equal(Work("    If  Then", "        ", "    End If", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 5, 8)
    End Sub

    <Fact>
    Public Sub InsertForNextDeclaresItsCounterWithoutAnAssignment()
        Dim vbe = OpenWork("    ")
        ' The shipped toolbar.xml supplies the Loops popup, so this checks the real For ... Next
        ' item.
        Dim loops = XDocument.Load(Path.Combine(AppSettings.AppPath, "toolbar.xml")).Descendants("CommandBarPopup").First(Function(e) e.@Caption = "&Loops")
        TestIde.Click(loops.ToString(), "&For ... Next")
        ' The counter gets its own Dim line above the loop; the caret at 6:25 sits after "To ",
        ' where the upper bound goes.
        Assert.Equal(Work("    Dim lngIndex As Long", "    For lngIndex = 1 To ", "        ", "    Next lngIndex", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 6, 25)
    End Sub

    <Fact>
    Public Sub InsertFragmentRemovesOnlyItsPlaceholderBeforeTheCaret()
        Dim vbe = OpenWork("    ")
        ' Chr(160) is a non-breaking space inside the string and must survive; only <cursor> is
        ' removed, leaving the caret at column 21, after the trailing space.
        TestIde.Click(Item("&amp;Weight", "<InsertFragment><![CDATA[MsgBox ""10" & Chr(160) & "kg"", <cursor>]]></InsertFragment>"), "&Weight")
        Assert.Equal(Work("    MsgBox ""10" & Chr(160) & "kg"", ", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 5, 21)
    End Sub

    <Fact>
    Public Sub InsertFragmentFromAFileReplacesItsMarkers()
        ' Traced against the expected text: <modulename> and <procedurename> become Module1 and
        ' Work, <eval: CStr(6 * 7)> becomes 42, each <Long:Calls> becomes lngCalls with one Dim
        ' added above, and <proceduretype> becomes Sub.
        Fragment("Count Calls.vb6",
                 "Debug.Print ""<modulename>.<procedurename> <eval: CStr(6 * 7)>""",
                 "<Long:Calls> = <Long:Calls> + 1",
                 "If <Long:Calls> > <cursor> Then Exit <proceduretype>")
        Dim vbe = OpenWork("    ")
        ' With this preference at -1 the fragment's name is written first as a comment line
        ' ('Count Calls); Finally resets it to 0 even when the click throws.
        Preferences.preferenceTable("AddFragmentTitle") = "-1"
        Try
            TestIde.Click(Folder, "Count Calls", True)
        Finally
            Preferences.preferenceTable("AddFragmentTitle") = "0"
        End Try
        Assert.Equal(Work("    Dim lngCalls As Long", "    'Count Calls", "    Debug.Print ""Module1.Work 42""",
                          "    lngCalls = lngCalls + 1", "    If lngCalls >  Then Exit Sub", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 9, 19)
    End Sub

    <Fact>
    Public Sub InsertFragmentEvaluatesItsEvalTagsAnewAtEachInsert()
        Dim vbe = OpenWork("    ", "    ")
        ' Click returns the action it ran, so the same action can be run again at another caret
        ' without rebuilding the menu.
        Dim action = TestIde.Click(Item("&amp;Id", "<InsertFragment><![CDATA[Debug.Print <eval: 6 * 7>, ""<eval: Guid.NewGuid().ToString()>""]]></InsertFragment>"), "&Id")
        TestIde.Caret(vbe, 6, 5)
        CType(action, CommandBarButtonInsertFragment).Execute()
        Dim lines = TestIde.Text(vbe).Split({vbCrLf}, StringSplitOptions.None)
        ' Both lines evaluate 6 * 7 to 42, but their GUIDs must differ, which shows that the eval
        ' tags are not reused from the first insert.
        Assert.StartsWith("    Debug.Print 42, """, lines(4))
        Assert.StartsWith("    Debug.Print 42, """, lines(5))
        Assert.NotEqual(lines(4), lines(5))
    End Sub

    <Fact>
    Public Sub InsertFragmentImportsItsIncludeFirst()
        Fragment("textutil.bas", "Attribute VB_Name = ""textutil""", "Public Function Shout(ByVal Text As String) As String", "    Shout = UCase(Text)", "End Function")
        ' The <include> line imports textutil.bas before the fragment's own line is written, and
        ' it adds no line to Work.
        Fragment("Shout Name.vb6", "<include textutil.bas>", "<String:Loud> = Shout(""<procedurename>"")")
        Dim vbe = OpenWork("    ")
        TestIde.Click(Folder, "Shout Name", True)
        Assert.Equal(Work("    Dim strLoud As String", "    strLoud = Shout(""Work"")", "    "), TestIde.Text(vbe))
        ' The imported component is found under the name from its Attribute VB_Name line.
        Assert.Equal("Public Function Shout(ByVal Text As String) As String", vbe.ActiveVBProject.VBComponents("textutil").CodeModule.Lines(1, 1))
    End Sub

    <Fact>
    Public Sub CallProcedureDeclaresItsArgumentAndNamesItsResult()
        Dim vbe = OpenWork("    ")
        TestIde.Click(FormXml, "&TextWidth")
        ' The argument gets a String variable and the Single result gets sngWidth, both on one Dim
        ' line; the caret at 6:15 waits after "strText = " for the value.
        Assert.Equal(Work("    Dim strText As String, sngWidth As Single", "    strText = ", "    sngWidth = f.TextWidth(strText)", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 6, 15)
    End Sub

    <Theory>
    <InlineData("<Arguments><Value Type=""Long"" /></Arguments>", "    Dim lngValue As Long: lngValue = |    v = Twice(lngValue)")>
    <InlineData("", "    v = Twice")>
    Public Sub CallFunctionOnACodeLineNeitherDeclaresNorAssignsItsResult(arguments As String, code As String)
        Dim vbe = OpenWork("    v = ", "    ")
        TestIde.Caret(vbe, 5, 9)
        TestIde.Click(Item("&amp;Twice", "<CallProcedure Name=""Twice"" Kind=""Function"" ReturnType=""Long"">" & arguments & "</CallProcedure>"), "&Twice")
        Assert.Equal(Work(code.Split("|"c).Concat({"    "}).ToArray()), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub CallFunctionDeclaresANewResultVariableWhenTheFoundOneIsItsArgument()
        Dim vbe = OpenWork("    Dim sum As Currency", "    ")
        TestIde.Click(Item("&amp;AddTax", "<CallProcedure Name=""AddTax"" Kind=""Function"" ReturnType=""Currency""><Arguments><Amount Type=""Currency"" /></Arguments></CallProcedure>"), "&AddTax")
        ' sum is the only Currency variable, but it fills Amount, so the result goes into a new
        ' variable cur instead of overwriting sum.
        Assert.Equal(Work("    Dim sum As Currency", "    Dim cur As Currency", "    cur = AddTax(sum)", "    "), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub CallProcedureSetsANewObjectVariableToItsDefaultInstance()
        Dim vbe = TestIde.OpenWithData("Public Sub Work()" & vbCrLf & "    " & vbCrLf & "End Sub")
        TestIde.Caret(vbe, 2, 5)
        TestIde.Click(FormXml, "&Show")
        ' A new Form variable needs an object before Show, so it is set to Screen.ActiveForm after
        ' a colon on its Dim line.
        Assert.Equal("Public Sub Work()" & vbCrLf & "    Dim frm As Form: Set frm = Screen.ActiveForm" & vbCrLf & "    frm.Show" & vbCrLf & "    " & vbCrLf & "End Sub", TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub CallProcedureFromABasFragmentImportsThatModuleFirst()
        Fragment("fileutil.bas", "Attribute VB_Name = ""fileutil""", "Public Function ReadTextFile(ByVal FileName As String) As String", "End Function")
        Dim vbe = OpenWork("    ")
        TestIde.Click(Folder, "ReadTextFile", True)
        ' The caret at 6:28 sits inside the empty parentheses for FileName; the count of 2 shows
        ' that fileutil was imported beside Module1.
        Assert.Equal(Work("    Dim strText As String", "    strText = ReadTextFile()", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 6, 28)
        Assert.Equal(2, vbe.ActiveVBProject.VBComponents.Count)
        Assert.Equal("fileutil", vbe.ActiveVBProject.VBComponents(2).Name)
    End Sub

    <Fact>
    Public Sub CallProcedureMapsEachArgumentToAVariableOfItsType()
        Dim vbe = OpenWork("    Dim strA As String, strB As String", "    Dim lngTotal As Long", "    ")
        TestIde.Click(Item("&amp;Report", "<CallProcedure Name=""Report"" Kind=""Sub""><Arguments><Caption Type=""String"" /><Total Type=""Long"" /></Arguments></CallProcedure>"), "&Report")
        ' Two String variables match Caption, so only their shared prefix str is written, with the
        ' caret after it at 7:15; the single Long variable fills Total whole.
        Assert.Equal(Work("    Dim strA As String, strB As String", "    Dim lngTotal As Long", "    Report str, lngTotal", "    "), TestIde.Text(vbe))
        AssertCaret(vbe, 7, 15)
    End Sub

    <Fact>
    Public Sub CallProcedureInAWithBlockShortensOnlyTheWithVariable()
        Dim vbe = TestIde.OpenWithData(String.Join(vbCrLf, "Public Sub Work()", "    Dim f As Form, f2 As Form", "    With f", "        Load f2", "        ", "    End With", "End Sub"))
        TestIde.Caret(vbe, 5, 9)
        TestIde.Click(FormXml, "&Show")
        ' Inside With f, a call on f2 keeps its full name; only f itself may be shortened to the
        ' leading dot.
        Assert.Equal("        f2.Show", vbe.ActiveCodePane.CodeModule.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub InsertArgumentOffersTheLastCalledProceduresArgumentsAndWritesTheChosenOne()
        Dim vbe = OpenWork("    ")
        ' Arguments... reads the last called procedure from AppToolbar; it is reset to Nothing
        ' below so that it does not carry into later tests.
        AppToolbar.LastMenuClickCalledProcedure = CType(TestIde.Click(FormXml, "M&ove"), CommandBarButtonCallProcedure).Procedure
        vbe.ActiveCodePane.CodeModule.ReplaceLine(6, "    f.Move sngLeft, ")
        TestIde.Caret(vbe, 6, 21)
        ' What the Arguments... item runs; its menu strip is read to choose an item as a click would.
        Dim menu As New ArgumentsMenu With {.Procedure = AppToolbar.LastMenuClickCalledProcedure}
        menu.Show()
        ' The strip is a private field, read by reflection so that its captions can be checked and
        ' an item clicked.
        Dim strip = CType(GetType(ArgumentsMenu).GetField("__argumentsMenuStrip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(menu), ContextMenuStrip)
        Dim captions = strip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToList()
        ' Item 1 is Top; it follows sngLeft as the named argument "Top:=", leaving the caret at
        ' 6:26.
        strip.Items(1).PerformClick()
        strip.Close()
        AppToolbar.LastMenuClickCalledProcedure = Nothing
        Assert.Equal({"Left", "Top", "Width", "Height"}, captions)
        Assert.Equal("    f.Move sngLeft, Top:=", vbe.ActiveCodePane.CodeModule.Lines(6, 1))
        AssertCaret(vbe, 6, 26)
    End Sub

    ''' <summary>Clicks New Class Module..., answers its InputBox with the name, and returns the captions of the dialogs shown.</summary>
    Private Shared Function InsertClassModule(name As String) As List(Of String)
        Dim captions As New List(Of String)
        Answering(Sub(dialog)
                      captions.Add(dialog.Text)
                      ' Only the input box has a text box; a message box that follows gets no
                      ' answer and is closed at a later tick.
                      If dialog.Controls.OfType(Of TextBox)().Any() Then dialog.Controls.OfType(Of TextBox)().First().Text = name : dialog.AcceptButton.PerformClick()
                  End Sub,
                  Sub() TestIde.Click(Item("New Class &amp;Module...", "<InsertClassModule />"), "New Class &Module..."))
        Return captions
    End Function

    <Fact>
    Public Sub InsertClassModuleAddsAndActivatesTheNamedClass()
        Dim vbe = OpenWork("    ")
        ' A valid name shows just one dialog, the input box.
        Assert.Equal({"Insert  new class"}, InsertClassModule("Account"))
        Assert.Equal(vbext_ComponentType.vbext_ct_ClassModule, vbe.ActiveVBProject.VBComponents("Account").Type)
        Assert.Equal("Account", vbe.ActiveCodePane.CodeModule.Parent.Name)
    End Sub

    ' Names are compared without case, as VB6 compares them, with the project, modules and references.
    <Theory>
    <InlineData("My Class")>
    <InlineData("project1")>
    <InlineData("module1")>
    <InlineData("vba")>
    Public Sub InsertClassModuleRefusesABadOrTakenNameWithAMessage(name As String)
        Dim vbe = OpenWork("    ")
        ' The refusal message follows the input box, and the count of 1 shows that no component
        ' was added beside Module1.
        Assert.Equal({"Insert  new class", "Incorrect class name"}, InsertClassModule(name))
        Assert.Equal(1, vbe.ActiveVBProject.VBComponents.Count)
    End Sub
End Class
