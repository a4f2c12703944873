''' <summary>
''' The commands of the Tools and Fragments menus, clicked from their items in toolbar.xml. Mono
''' cannot hand a page, folder or file to another program, so the start of one throws and a click
''' reports it.
''' </summary>
Public Class CommandsTests
    Private Const Sample As String =
        "Option Explicit" & vbCrLf &
        "" & vbCrLf &
        "Friend Function Greeting(ByVal list As Collection) As String" & vbCrLf &
        "    Dim item As Variant" & vbCrLf &
        "    For Each item In list" & vbCrLf &
        "        text = text & item" & vbCrLf &
        "    Next item" & vbCrLf &
        "    Greeting = ""Hello "" & text" & vbCrLf &
        "End Function" & vbCrLf &
        "" & vbCrLf &
        "Private Sub ShowMessage(ByVal message As String)" & vbCrLf &
        "    MsgBox message" & vbCrLf &
        "End Sub"

    ''' <summary>
    ''' Print as HTML is expected to write its page to this fixed temp path. The tests read the file
    ''' back after the click, whatever the attempt to open it then threw.
    ''' </summary>
    Private Shared ReadOnly HtmlFile As String = Path.Combine(Path.GetTempPath(), "welsatec.html")

    Private Shared Function Menu(caption As String) As String
        ' Takes the first root child of the toolbar file whose Caption attribute matches exactly,
        ' accelerator ampersand included. First throws if no menu has that caption.
        Return Xml.Linq.XDocument.Load(AppSettings.AppToolbarFile).Root.Elements().First(Function(e) e.@Caption = caption).ToString()
    End Function

    ''' <summary>Clicks an item of a top-level menu and returns what its action threw (a click reports
    ''' it); no window may be left open.</summary>
    Private Shared Function Click(menuCaption As String, caption As String) As Exception
        ' Stays Nothing when the action ran without throwing, so a test can assert Null on the
        ' result.
        Dim thrown As Exception = Nothing
        Try
            ' The item's action is reached through reflection, so its own exception arrives
            ' wrapped in TargetInvocationException. It is unwrapped below, and any other exception
            ' type passes straight out of Click.
            TestIde.Click(Menu(menuCaption), caption)
        Catch ex As Reflection.TargetInvocationException
            thrown = ex.InnerException
        End Try
        ' This check runs after every click, so a command that opens a dialog must be clicked
        ' inside Answer, whose steps close the dialog before control gets back here.
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) f.Visible)
        Return thrown
    End Function

    ''' <summary>Runs an action while a timer hands each dialog it opens, newest first, to the next
    ''' step, which closes it. A failing step, or a dialog left open, closes them all.</summary>
    Private Shared Sub Answer(action As Action, ParamArray steps As Action(Of Form)())
        ' failure keeps only the first exception. The order of forms in handled picks the step, so
        ' the nth dialog goes to steps(n - 1). ticks counts every tick that saw a visible form and
        ' is never reset.
        Dim failure As Exception = Nothing, handled As New List(Of Form), ticks = 0
        ' A Windows Forms timer raises Tick on the UI thread, so its ticks arrive while a modal
        ' dialog opened by the action pumps messages.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim open = Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                ' Open time is added up across all dialogs of one call. At a 100 ms interval, the
                ' check below fails after more than 50 such ticks, roughly five seconds in total.
                If open.Count > 0 Then ticks += 1
                ' The last visible form not yet handled is taken, so a message box shown over a
                ' dialog is picked before its owner.
                Dim f = open.LastOrDefault(Function(x) Not handled.Contains(x))
                Try
                    If ticks > 50 Then Throw New TimeoutException("A dialog was left open.")
                    ' Once every step has had its form, later dialogs are left alone. If they stay
                    ' open, the tick count then reaches the timeout, which closes them and fails
                    ' the call.
                    If f Is Nothing OrElse handled.Count = steps.Length Then Return
                    ' The form is recorded before its step runs. A step that throws therefore
                    ' never gets the same form again, and the next dialog goes to the next step.
                    handled.Add(f)
                    steps(handled.Count - 1)(f)
                Catch ex As Exception
                    failure = If(failure, ex)
                    ' Closing newest first shuts a message box before the dialog that owns it.
                    open.Reverse()
                    open.ForEach(Sub(x) x.Close())
                End Try
            End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposing the timer in Finally stops its ticks from reaching dialogs of later tests,
            ' even when the action throws.
            timer.Dispose()
        End Try
        ' ExceptionDispatchInfo rethrows the step's exception with its original stack trace rather
        ' than one starting here.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Opens the code, selects from a line and column to another, clicks the Tools items in
    ''' turn and returns the module's text.</summary>
    Private Shared Function Edit(code As String, startLine As Integer, startColumn As Integer, endLine As Integer, endColumn As Integer, ParamArray captions As String()) As String
        Dim vbe = TestIde.Open(code)
        TestIde.Selection(vbe, startLine, startColumn, endLine, endColumn)
        ' Captions run in order on the same module and selection, so each command works on the
        ' text the previous one left. For example, Number Lines followed by Remove Line Numbers.
        For Each caption In captions
            Click("&Tools", caption)
        Next
        Return TestIde.Text(vbe)
    End Function

    <Fact>
    Public Sub CommentLinesQuotesEachSelectedLine()
        Assert.Equal(Sample.Replace("    For Each", "'    For Each").Replace("        text =", "'        text ="), Edit(Sample, 5, 1, 7, 1, "&Comment Lines"))
    End Sub

    <Fact>
    Public Sub UncommentLinesTakesOneQuoteFromEachCommentedLine()
        Dim commented = Sample.Replace("    For Each", "    'For Each").Replace("        text =", "''        text =")
        Assert.Equal(Sample.Replace("        text =", "'        text ="), Edit(commented, 5, 1, 7, 5, "&Uncomment Lines"))
    End Sub

    <Fact>
    Public Sub NumberLinesNumbersTheStatementsOfTheSelectedProcedureOnly()
        Dim code = String.Join(vbCrLf, {
            "Friend Sub Main()",
            "    Dim n As Long",
            "    ' greet",
            "    Select Case n",
            "        Case 0",
            "            Show ""a"", _",
            "                ""b""",
            "    End Select",
            "    With Names",
            "        .Add ""Ada"" ' first",
            "    End With",
            "ErrH:",
            "    Resume Next",
            "End Sub"})
        Assert.Equal(code.Replace("    Select", "1004     Select").Replace("            Show", "1006             Show").Replace("        .Add", "1010         .Add"), Edit(code, 1, 1, 14, 8, "&Number Lines"))
    End Sub

    <Fact>
    Public Sub NumberLinesOfTheWholeModuleLeavesTheDeclarationsUnnumbered()
        Dim code = String.Join(vbCrLf, {"Option Explicit", "Private mTotal As Long", "Private mCount As Long", "Private Sub Add()", "    mTotal = mTotal + 1", "End Sub",
            "Private Sub Reset()", "    mTotal = 0", "End Sub"})
        Assert.Equal(code.Replace("    mTotal = m", "1005     mTotal = m").Replace("    mTotal = 0", "1008     mTotal = 0"), Edit(code, 1, 1, 9, 8, "&Number Lines"))
    End Sub

    <Fact>
    Public Sub RemoveLineNumbersGivesBackTheCodeAsItWasBeforeNumbering()
        Assert.Equal(Sample, Edit(Sample, 3, 1, 9, 13, "&Number Lines", "&Remove Line Numbers"))
    End Sub

    <Fact>
    Public Sub LastPositionReopensTheMenusDownToTheLastUsedPopup()
        Dim vbe = TestIde.Open(Sample)
        ' This first click comes before LastPopup is set here, and it must leave the Tools menu
        ' closed.
        Dim action As CommandBarButtonExecuteCommand = TestIde.Click(Menu("&Tools"), "&Last Position")
        Dim tools As CommandBarPopup = action.Parent
        Assert.False(tools.MenuItem.Owner.Visible)
        ' A licensed click in Options records that popup, and the menu's bar button is the one clicked.
        Dim options As CommandBarPopup = tools.Controls.First(Function(c) c.Caption = "&Options").Inherited
        AppToolbar.LastPopup = options
        ' The action button is set to a fresh control on a new command bar, standing for the bar
        ' button that was clicked.
        AppToolbar.ActionButton = vbe.CommandBars.Add().Controls.Add()
        ' With a popup recorded, the same action must open the Tools dropdown and, inside it,
        ' select the Options item with its own dropdown shown.
        action.Execute()
        Try
            Assert.True(tools.MenuItem.Owner.Visible AndAlso tools.MenuItem.DropDown.Visible)
            Assert.True(options.MenuItem.Selected AndAlso options.MenuItem.DropDown.Visible)
        Finally
            ' The dropdown is closed and the shared LastPopup cleared even if the asserts fail, so
            ' later tests start with menus shut and no popup recorded.
            CType(tools.MenuItem.Owner, ToolStripDropDown).Close()
            AppToolbar.LastPopup = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub PrintAsHtmlWritesTheCurrentProcedureAndTriesToOpenIt()
        Dim vbe = TestIde.Open(Sample)
        TestIde.Caret(vbe, 12, 5)
        ' The page is written first; only starting a program to show it throws, so the file can
        ' still be checked.
        Assert.IsType(Of Win32Exception)(Click("&Tools", "Print as &HTML"))
        Dim procedure = vbe.ActiveCodePane.CodeModule.Lines(11, 3)
        Assert.Equal("<html><head><title>Module1</title></head><body><pre><code>" & VB2HTML.ColorizeVB2(procedure) & "</code></pre></body></html>", File.ReadAllText(HtmlFile))
    End Sub

    <Fact>
    Public Sub PrintAsHtmlColoursWordsAndCommentsEscapesTagsAndKeepsEachLineInOrder()
        Edit("If a < b Then MsgBox ""Say """"If"""" now"" ' ask" & vbCrLf & "Rem note" & vbCrLf & "Len x" & vbCrLf & "Len""a"" & x' b", 1, 1, 4, 14, "Print as &HTML")
        ' Element 1 of the split is the text between the code tags, that is, the colourized
        ' procedure alone.
        Dim body = File.ReadAllText(HtmlFile).Split({"<code>", "</code>"}, StringSplitOptions.None)(1)
        ' Keywords become blue spans and comments green spans, and spaces become &nbsp;. The If
        ' inside the string stays plain, and every line ends with vbCrLf, the last included.
        Assert.Equal("<span style='color:blue'>If</span>&nbsp;a&nbsp;&lt;&nbsp;b&nbsp;<span style='color:blue'>Then</span>&nbsp;MsgBox&nbsp;""Say """"If"""" now""&nbsp;<span style='color:green'>' ask</span>" & vbCrLf &
                     "<span style='color:green'>Rem note</span>" & vbCrLf &
                     "<span style='color:black'>Len</span>&nbsp;x" & vbCrLf &
                     "<span style='color:black'>Len</span>""a""&nbsp;&&nbsp;x<span style='color:green'>' b</span>" & vbCrLf, body)
    End Sub

    <Fact>
    Public Sub PrintAsHtmlOfASelectionInsideOneLineTakesOnlyTheSelectedCharacters()
        Edit(Sample, 4, 5, 4, 13, "Print as &HTML")
        Assert.Contains("<code><span style='color:blue'>Dim</span>&nbsp;<span style='color:black'>item</span></code>", File.ReadAllText(HtmlFile))
    End Sub

    <Fact>
    Public Sub PreviewColoursNoCommentInsideAStringWithDoubledQuotes()
        ' The doubled quotes keep the string open, so the first apostrophe lies inside it. Only
        ' the one after the closing quote starts a comment.
        Dim box As New RichTextBox With {.Text = "MsgBox ""Say """"Hi"""" ' now"" ' ask"}
        VB2RTF.ColorizeWords(box)
        box.Select(box.Text.IndexOf("' now"), 1)
        Assert.Equal(Color.Black.ToArgb(), box.SelectionColor.ToArgb())
        box.Select(box.Text.IndexOf("' ask"), 1)
        Assert.Equal(Color.FromArgb(0, 127, 0).ToArgb(), box.SelectionColor.ToArgb())
    End Sub

    <Fact>
    Public Sub PreviewColoursABraceGroupEndingItsLineTheLineAfterABareRemAndAnOpenStringInABrace()
        ' Lines are split on a bare vbLf here. The brace group ends its line, and the Rem with
        ' nothing after it must not carry comment colour on to Dim.
        Dim box As New RichTextBox With {.Text = "x = {ab}" & vbLf & "Rem" & vbLf & "Dim y"}
        VB2RTF.ColorizeWords(box)
        box.Select(box.Text.IndexOf("{"), 1)
        Assert.Equal(Color.FromArgb(128, 0, 0).ToArgb(), box.SelectionColor.ToArgb())
        box.Select(box.Text.IndexOf("Dim"), 1)
        Assert.Equal(Color.Blue.ToArgb(), box.SelectionColor.ToArgb())
        box.Text = "x = {""a"""
        VB2RTF.ColorizeWords(box)
        ' A string still open inside a brace must be coloured without throwing or changing the
        ' text.
        Assert.Equal("x = {""a""", box.Text)
    End Sub

    <Fact>
    Public Sub TypeBuilderWritesBelowTheOptionsBesideATypeWhoseNameBeginsWithTheNewNameAndRefusesItAgain()
        Dim code = String.Join(vbCrLf, {"' Shapes", "Option Explicit", "Public Type PointEx", vbTab & "X As Long", "End Type"})
        Dim vbe = TestIde.Open(code)
        ' The caret is on the field of PointEx, a type whose name begins with the new name Point.
        TestIde.Caret(vbe, 4, 1)
        Dim typePoint As Action(Of Form) =
            Sub(f)
                Dim form As FormConstructor = f
                form.txtObjectName.Text = "Point"
                form.grdControls.Rows.Add("X", "Long")
                form.OK_Button.PerformClick()
            End Sub
        Answer(Sub() Click("&Tools", "&Type Builder..."), typePoint)
        ' The new type goes right after the Option Explicit line, above PointEx, with each field
        ' indented by a tab, rather than at the caret.
        Dim built = code.Replace("Explicit" & vbCrLf, "Explicit" & vbCrLf & "Public Type Point" & vbCrLf & vbTab & "X As Long" & vbCrLf & "End Type" & vbCrLf)
        Assert.Equal(built, TestIde.Text(vbe))
        ' The same name again is refused with a message, and the click throws nothing.
        Dim thrown As Exception = Nothing
        ' typePoint fills the dialog again. The message box refusing the duplicate name is the
        ' second dialog, which the second step closes, and the module is left unchanged.
        Answer(Sub() thrown = Click("&Tools", "&Type Builder..."), typePoint, Sub(message) message.Close())
        Assert.Null(thrown)
        Assert.Equal(built, TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub TypeBuilderWritesATypeOfTheFieldsLeftInTheGrid()
        Dim vbe = TestIde.Open(Sample)
        ' The caret is inside ShowMessage, yet the built type is still expected right after Option
        ' Explicit.
        TestIde.Caret(vbe, 12, 5)
        Answer(Sub() Click("&Tools", "&Type Builder..."),
               Sub(f)
                   Dim form As FormConstructor = f
                   Assert.Equal("Type Builder", form.Text)
                   form.txtObjectName.Text = "Point"
                   For Each name In {"X", "Y", "Z"}
                       form.grdControls.Rows.Add(name, "Long")
                   Next
                   ' A click on the delete button of the third row removes it.
                   Assert.IsType(Of DataGridViewImageButtonDeleteCell)(form.grdControls.Rows(2).Cells(4))
                   ' OnCellClick is protected, so it is invoked by reflection with column 4 and
                   ' row index 2. This removes the Z row before OK, leaving X and Y in the type.
                   GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.grdControls, {New DataGridViewCellEventArgs(4, 2)})
                   form.OK_Button.PerformClick()
               End Sub)
        Dim type = String.Join(vbCrLf, {"Public Type Point", vbTab & "X As Long", vbTab & "Y As Long", "End Type"})
        Assert.Equal(Sample.Replace("Option Explicit" & vbCrLf, "Option Explicit" & vbCrLf & type & vbCrLf), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub ClassBuilderAddsAClassWithAPropertyForEachField()
        Dim vbe = TestIde.OpenWithData(Sample)
        ' With this set, the new class is expected to start with Option Explicit.
        vbe.RequireVariableDeclaration = True
        ' An indented line of Module1: the new class's members still start at its left margin.
        TestIde.Caret(vbe, 12, 5)
        Answer(Sub() Click("&Tools", "Class &Builder..."),
               Sub(f)
                   Dim form As FormConstructor = f
                   form.txtObjectName.Text = "Person"
                   form.grdControls.Rows.Add("Name", "String")
                   form.grdControls.Rows.Add("Age", "Integer")
                   form.OK_Button.PerformClick()
               End Sub)
        ' After OK, the active code pane is expected to belong to the new component. Its name is
        ' the typed name prefixed with cls.
        Dim added = vbe.ActiveCodePane.CodeModule.Parent
        Assert.Equal({"clsPerson", "vbext_ct_ClassModule"}, {added.Name, added.Type.ToString()})
        ' Each field becomes a private member whose prefix follows its type, mstr for String and
        ' mint for Integer. Each also gets a Property Get and Let pair whose Let takes rData.
        Assert.Equal(String.Join(vbCrLf, {"Option Explicit", "Private mstrName As String", "Private mintAge As Integer",
            "Public Property Get Name() As String", vbTab & "Name = mstrName", "End Property",
            "Public Property Let Name(rData As String)", vbTab & "mstrName = rData", "End Property",
            "Public Property Get Age() As Integer", vbTab & "Age = mintAge", "End Property",
            "Public Property Let Age(rData As Integer)", vbTab & "mintAge = rData", "End Property"}), TestIde.Text(vbe))
    End Sub

    <Fact>
    Public Sub AboutShowsTheAssemblyInfoOfFenrodexUnderAHost()
        ' In a domain where the test runner's Main ran (given no test assembly, it says so), the
        ' runner is the entry assembly, as a .NET host is.
        Dim domain = AppDomain.CreateDomain("Host", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' Running the runner's Main inside the new domain makes the runner that domain's entry
            ' assembly. The -nologo argument only quiets its output.
            domain.ExecuteAssembly(Environment.GetCommandLineArgs()(0), {"-nologo"})
            ' ReadAbout runs inside the new domain and leaves its result in the domain's data,
            ' because DoCallBack returns nothing. The domain is unloaded in Finally, whatever
            ' happens.
            domain.DoCallBack(AddressOf ReadAbout)
            Assert.Equal({"About fenrodex", "Version 1.0.0.0", "Copyright © fenrodex"}, CType(domain.GetData("About"), String()))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>Clicks About in the domain it runs in and keeps the box's title, version and copyright
    ''' there.</summary>
    Private Shared Sub ReadAbout()
        ' The new domain has its own state, so the IDE is opened again there before the click.
        TestIde.Open(Sample)
        Answer(Sub() Click("&Tools", "&About..."),
               Sub(f)
                   Dim about As FormAbout = f
                   AppDomain.CurrentDomain.SetData("About", {about.Text, about.LabelVersion.Text, about.LabelCopyright.Text})
                   about.Button1.PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub AboutAndLicenseShowTheUnregisteredLicence()
        TestIde.Open(Sample)
        Dim hardwareId As String = Nothing
        Answer(Sub() Click("&Tools", "&About..."),
               Sub(f)
                   Dim about As FormAbout = f
                   Assert.Equal({"fenrodex", "NOT REGISTERED"}, {about.lvLicenseStatus.Items(0).Text, about.lvLicenseStatus.Items(0).SubItems(1).Text})
                   ' The clicks are queued with BeginInvoke so this step returns first. The
                   ' hardware ID message box they open then becomes the next dialog, which the
                   ' timer hands to the second step, and Button1 closes About once that box is
                   ' gone.
                   about.BeginInvoke(Sub()
                                         about.btnHardwareId.PerformClick()
                                         about.Button1.PerformClick()
                                     End Sub)
               End Sub,
               Sub(f)
                   ' Mono's message box keeps its text in a field.
                   hardwareId = f.Text & ": " & f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                   f.Close()
               End Sub)
        ' The box's caption is expected to be HardwareID and its text the ID the licensing code
        ' computes.
        Assert.Equal("HardwareID: " & Licensing.LicManager.GetHardwareId(), hardwareId)
        Answer(Sub() Click("&Tools", "L&icense..."),
               Sub(f)
                   Dim about As FormAbout = f
                   ' No second step is given, so Activate must open no further dialog; one left
                   ' open would run the timer into its timeout and fail the call.
                   about.btnActivate.PerformClick()
                   Assert.Equal("NOT REGISTERED", about.lvLicenseStatus.Items(0).SubItems(1).Text)
                   about.Button1.PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub ToolsMenuKeepsAllItsItemsOnAToolbarBuiltAgainAfterAnUnload()
        Dim vbe = TestIde.Open(Sample)
        Dim unloaded As New AppToolbar()
        ' A toolbar built and terminated first checks that an unload leaves nothing that trims the
        ' menu of the toolbar built after it.
        unloaded.Terminate()
        Dim toolbar As New AppToolbar()
        Try
            ' Executing the bar's Tools control builds the menu into the shared AppToolbar.Menu,
            ' whose items are read next.
            vbe.CommandBars("Code VB6").Controls("&Tools").Execute()
            Dim items = AppToolbar.Menu.MenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text)
            Assert.Equal({"&Comment Lines", "&Help Online"}, {items.First(), items.Last()})
            AppToolbar.Menu.MenuStrip.Close()
        Finally
            toolbar.Terminate()
        End Try
    End Sub

    ''' <summary>Builds the toolbar, opens a top-level menu from its button on the bar and, after a step
    ''' run once the menu is built, runs the action of its item with the given caption as Click does.
    ''' Returns what the action threw.</summary>
    Private Shared Function ToolbarClick(vbe As VBE, menuCaption As String, caption As String, before As Action) As Exception
        Dim toolbar As New AppToolbar()
        Try
            vbe.CommandBars("Code VB6").Controls(menuCaption).Execute()
            ' The strip is closed at once so no visible form remains while before runs and the
            ' item executes.
            AppToolbar.Menu.MenuStrip.Close()
            ' before runs only after the menu has been built. This lets a test undo what building
            ' it did, such as creating the fragments folder.
            before()
            TestIde.Execute(AppToolbar.Menu.Controls.First(Function(c) c.Caption = caption))
        Catch ex As Reflection.TargetInvocationException
            ' Only wrapped exceptions are returned. Any other exception escapes after Terminate in
            ' Finally.
            Return ex.InnerException
        Finally
            toolbar.Terminate()
        End Try
        Return Nothing
    End Function

    ''' <summary>Runs a test on the fragments folder set aside, and puts it back.</summary>
    Private Shared Sub WithoutFragmentsFolder(test As Action(Of String))
        ' The real folder is moved to a sibling named with .kept added, and the test gets the
        ' original path to work on.
        Dim folder = AppSettings.FragmentsFolder, kept = folder & ".kept"
        Directory.Move(folder, kept)
        Try
            test(folder)
        Finally
            ' Whatever the test left at the path is deleted recursively first, because moving the
            ' kept folder back fails while a directory of that name exists.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.Move(kept, folder)
        End Try
    End Sub

    <Fact>
    Public Sub ManageFragmentsAndOpenFragmentsFolderCreateTheFragmentsFolderAndTryToOpenIt()
        Dim vbe = TestIde.Open(Sample)
        WithoutFragmentsFolder(
            Sub(folder)
                For Each caption In {"&Manage Fragments", "Open Fragments &Folder"}
                    ' Building the menu makes the folder again; the item's click must make it.
                    Assert.IsType(Of Win32Exception)(ToolbarClick(vbe, "F&ragments", caption, Sub() Directory.Delete(folder)))
                    Assert.Empty(Directory.GetFileSystemEntries(folder))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenPreferencesFileCreatesAMissingFileAndTriesToOpenItInNotepad()
        TestIde.OpenWithData(Sample)
        ' The preferences are saved first and written back in Finally, so deleting the file here
        ' cannot lose them for other tests.
        Dim saved = File.ReadAllText(AppSettings.AppPreferencesFile)
        File.Delete(AppSettings.AppPreferencesFile)
        Try
            Assert.IsType(Of Win32Exception)(Click("&Tools", "Open &Preferences File"))
            ' The recreated file must be empty, and it must exist before the attempt to open it
            ' throws.
            Assert.Equal("", File.ReadAllText(AppSettings.AppPreferencesFile))
        Finally
            File.WriteAllText(AppSettings.AppPreferencesFile, saved)
        End Try
    End Sub

    <Fact>
    Public Sub AddFragmentCreatesTheFolderOfItsMenuAndStartsTheEditorBesideTheAddIn()
        Dim vbe = TestIde.Open(Sample)
        ' The editor is looked for in the add-in's own folder.
        Dim editor = Path.Combine(AppSettings.AppPath, "vbfragmenteditor.exe")
        WithoutFragmentsFolder(
            Sub(folder)
                ' With no editor file present, the click throws nothing and creates no folder.
                Assert.Null(ToolbarClick(vbe, "F&ragments", "&Add Fragment...", Sub() Directory.Delete(folder)))
                Assert.False(Directory.Exists(folder))
                ' An editor that cannot run.
                File.WriteAllText(editor, "")
                Try
                    Assert.IsType(Of Win32Exception)(ToolbarClick(vbe, "F&ragments", "&Add Fragment...", Sub() Directory.Delete(folder)))
                    Assert.Empty(Directory.GetFileSystemEntries(folder))
                Finally
                    File.Delete(editor)
                End Try
            End Sub)
    End Sub
End Class
