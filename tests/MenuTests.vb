''' <summary>
''' The toolbar menus on the sample project (stubs/sample): each test loads fenrodex as the IDE does
''' after start-up, opens menus by clicking the Office buttons of the "Code VB6" bar, and unloads it.
''' </summary>
Public Class MenuTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
    ''' test starts with its own IDE and add-in.
    ''' </summary>
    Private ReadOnly _vbe As New VBE()
    ''' <summary>
    ''' This field is not ReadOnly because MenusFillAgainWhenTheAddInIsLoadedAnew swaps in a new
    ''' Connect, and Dispose disconnects whichever instance is current.
    ''' </summary>
    Private _addIn As IDTExtensibility = New Connect()
    Private ReadOnly _module1 As VBComponent
    Private ReadOnly _class1 As VBComponent
    ''' <summary>
    ''' Holds the menu strip that Item opened last, so the next Item call and Dispose can close it
    ''' before another menu opens.
    ''' </summary>
    Private _strip As ContextMenuStrip

    Public Sub New()
        ' Points the update site at a random temp path that does not exist, so nothing the load
        ' might look for there is found.
        fenrodex.My.MySettings.Default("UpdateSite") = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        ' Climbs four folders up from the application path to reach stubs/sample, which ties the
        ' test to the build output layout.
        Dim sample = Path.Combine(AppSettings.AppPath, "..", "..", "..", "..", "stubs", "sample")
        Dim project = _vbe.VBProjects.Add()
        _module1 = project.VBComponents.Import(Path.Combine(sample, "Module1.bas"))
        _class1 = project.VBComponents.Import(Path.Combine(sample, "Class1.cls"))
        _module1.Activate()
        ' A call clicked in an earlier test would enable the Call rules everywhere.
        AppToolbar.LastMenuClickCalledProcedure = Nothing
        ' AfterStartup mode builds the toolbar, including the "Code VB6" command bar whose buttons
        ' Item executes.
        _addIn.OnConnection(_vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)
        ' The project's procedures and the tooltip indexes are read in the background at load.
        Dim tooltipFiles = Directory.GetFiles(AppSettings.AppDataFolder, "tooltipsandhelp*.txt").Length
        ' If loading takes longer than WaitFor's limit, the constructor still returns, and the
        ' tests then fail at their assertions instead.
        WaitFor(Function() AppToolbar.ProjectPublicProcedures.Count > 0 AndAlso AppToolbar.BackgroundWorkersCounter = 0 AndAlso
                    AppToolbar.ToolTipsIndexes IsNot Nothing AndAlso AppToolbar.ToolTipsIndexes.Count = tooltipFiles)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the open menu before unloading the add-in, in the mode the IDE uses when it
        ' exits.
        If _strip IsNot Nothing Then _strip.Close()
        _addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_HostShutdown, Nothing)
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim limit = Date.Now.AddSeconds(10)
        ' Polls every 50 ms for up to 10 seconds and returns without an error on timeout, so
        ' callers must assert the outcome themselves.
        While Not condition() AndAlso Date.Now < limit
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Private Sub Caret(component As VBComponent, line As Integer, column As Integer)
        ' Activating the component first makes ActiveCodePane its pane; the empty selection then
        ' puts the caret at that line and column.
        component.Activate()
        _vbe.ActiveCodePane.SetSelection(line, column, line, column)
    End Sub

    ''' <summary>
    ''' Clicks the Office button of the path's top-level menu, then opens the popups on the path
    ''' ("&amp;Tools/&amp;Options/Code E&amp;xplorer") and returns its last item.
    ''' </summary>
    Private Function Item(path As String) As ToolStripMenuItem
        ' For example, "&Tools/&Options/Code E&xplorer" gives three captions: the first names the
        ' command bar button, and the others are matched against item Text with their ampersands.
        Dim captions = path.Split("/"c)
        ' Closing the previous strip first keeps only one menu open between calls.
        If _strip IsNot Nothing Then _strip.Close()
        _vbe.CommandBars("Code VB6").Controls(captions(0)).Execute()
        _strip = AppToolbar.Menu.MenuStrip
        Dim found As ToolStripMenuItem = Nothing
        Dim items As ToolStripItemCollection = _strip.Items
        ' With a single caption the loop body never runs, and Nothing is returned.
        For Each caption In captions.Skip(1)
            If found IsNot Nothing Then
                ' Opening each popup before searching its items lets popups that fill on opening
                ' add their items first.
                found.ShowDropDown()
                items = found.DropDownItems
            End If
            ' First throws when no item has exactly this text, so a mistyped caption fails the
            ' test here.
            found = items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = caption)
        Next
        Return found
    End Function

    Private Function State(path As String) As String
        Dim found = Item(path)
        ' Hidden wins over disabled: an unavailable item reads "hidden" whatever its Enabled
        ' value.
        Return If(Not found.Available, "hidden", If(found.Enabled, "on", "off"))
    End Function

    ''' <summary>The captions of a popup's items once opened, a separator as "-".</summary>
    Private Shared Function Texts(popup As ToolStripMenuItem) As String
        ' Unavailable items are dropped from the list; for example, Sub, a separator and Function
        ' give "Sub,-,Function".
        popup.ShowDropDown()
        Return String.Join(",", popup.DropDownItems.Cast(Of ToolStripItem).Where(Function(i) i.Available).Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text)))
    End Function

    ''' <summary>Raises a protected event method (OnMouseHover, OnPreviewKeyDown) as Windows Forms does.</summary>
    Private Shared Sub Raise(target As Object, method As String, e As EventArgs)
        ' NonPublic with Instance reaches protected methods on the runtime type, so the item's
        ' handlers run as they would for a real event.
        target.GetType().InvokeMember(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod, Nothing, target, {e})
    End Sub

    <Fact>
    Public Sub MenusShowAndEnableTheItemsThatFitTheCaretPlace()
        Dim paths = {"&Variable/&Dim", "&Variable/&Private", "&Procedure/&New", "&Procedure/&New/Propert&y", "&Procedure/&Call",
                     "&Insert/&Loops", "&Insert/&Form", "F&ragments/&Error Handling", "&Tools/&Comment Lines"}
        ' A procedure body line, a variable declaration and a blank line between class procedures.
        Dim places = {Tuple.Create(_module1, 16, "off hidden off hidden on on on on on"),
                      Tuple.Create(_module1, 5, "on hidden off hidden off hidden off off on"),
                      Tuple.Create(_class1, 10, "off off on on off hidden off off on")}
        For Each place In places
            ' Every place uses column 5.
            Caret(place.Item1, place.Item2, 5)
            Assert.Equal(place.Item3, String.Join(" ", paths.Select(Function(p) State(p))))
        Next
    End Sub

    <Fact>
    Public Sub SubmenusOfEveryKindFill()
        _module1.CodeModule.InsertLines(16, "Again:")
        Caret(_module1, 17, 5)
        Assert.Equal("&Sub,&Function", Texts(Item("&Procedure/&New")))
        Dim form = Texts(Item("&Insert/&Form"))
        ' The test only checks the start because the list goes on after the For Each entry.
        Assert.StartsWith("&Show,Show &Modal,&Hide,M&ove,&TextWidth,&Unload,-,&Properties,-,For &Each Control in Form,", form)
        Assert.Equal("&Caption,&Visible,&hWnd", Texts(Item("&Insert/&Form/&Properties")))
        Assert.Equal("&String,B&yte,&Boolean,&Integer,&Long,Sin&gle,&Double,&Currency,Da&te,&Variant,&Object,Collectio&n,-,&Form,Cont&rol",
                     Texts(Item("&Variable/&Dim")))
        Assert.Equal("MsgBox &vbOKCancel,MsgBox &vbOKOnly,MsgBox &vbYesNo,MsgBox &vbYesNoCancel", Texts(Item("&Insert/&MsgBox")))
        Assert.Equal("&Again", Texts(Item("&Insert/&GoTo")))
        Assert.Equal("&Class1", Texts(Item("&Insert/&Name/&Class")))
    End Sub

    <Fact>
    Public Sub MenusFillAgainWhenTheAddInIsLoadedAnew()
        ' The add-in is unloaded as a user would do it and then connected again on the same IDE,
        ' so the menus must be built afresh.
        _addIn.OnDisconnection(vbext_DisconnectMode.vbext_dm_UserClosed, Nothing)
        _addIn = New Connect()
        _addIn.OnConnection(_vbe, vbext_ConnectMode.vbext_cm_AfterStartup, New AddIn(), Nothing)
        Caret(_class1, 10, 1)
        ' Between class procedures, Property joins Sub and Function.
        Assert.Equal("&Sub,&Function,Propert&y", Texts(Item("&Procedure/&New")))
    End Sub

    <Fact>
    Public Sub CallMenuListsTheActiveModuleThenThePublicProceduresOfTheOthers()
        Caret(_module1, 16, 5)
        Assert.Equal("Greeting,Main,ShowMessage", Texts(Item("&Procedure/&Call")))
        ' Right after the switch, before the next background refresh, the module left is listed.
        Caret(_class1, 17, 5)
        Assert.Equal("Increment,-,Main", Texts(Item("&Procedure/&Call")))
    End Sub

    <Fact>
    Public Sub FragmentFoldersFillTheirPopupAlikeAtEachOpening()
        Dim folder = Path.Combine(AppSettings.FragmentsFolder, "Comments")
        Directory.CreateDirectory(Path.Combine(folder, "More"))
        Try
            ' The folder holds a fragment file, a subfolder with a fragment of its own, and a .bas
            ' file with three procedures.
            File.WriteAllText(Path.Combine(folder, "Header.vb6"), "' <modulename>")
            File.WriteAllText(Path.Combine(folder, "More", "Deep.vb6"), "' deep")
            File.WriteAllLines(Path.Combine(folder, "Util.bas"), {"Public Function Twice(ByVal n As Long) As Long", "End Function",
                               "Private Sub Hidden()", "End Sub", "Sub Plain(ByVal text As String)", "End Sub"})
            Caret(_module1, 16, 5)
            ' Folders come before fragment files, and a separator precedes the .bas procedures.
            ' Private Hidden is left out, and Plain precedes Twice although the file declares
            ' Twice first.
            Assert.Equal("More,Header,-,Plain,Twice", Texts(Item("F&ragments/&Comments")))
            ' A second opening gives the same list, so refilling does not duplicate the items.
            Assert.Equal("More,Header,-,Plain,Twice", Texts(Item("F&ragments/&Comments")))
            Assert.Equal("Deep", Texts(Item("F&ragments/&Comments/More")))
        Finally
            ' Removes the folder and everything in it, so later tests do not see these entries.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RulesHidePublicConstantsInClassesAndShowReferenceItemsWithTheirReference()
        Caret(_module1, 3, 1)
        ' In a standard module the Public constant items are available.
        Assert.Equal("on", State("&Variable/&Constant/P&ublic/&String"))
        Caret(_class1, 3, 1)
        ' In a class the same item is hidden.
        Assert.Equal("hidden", State("&Variable/&Constant/P&ublic/&String"))
        Assert.Equal("hidden", State("F&ragments/&Files/&FileSystemObject"))
        ' A rule that names no rule asks for the reference of that name.
        _vbe.ActiveVBProject.References.AddFromFile(Path.Combine(Path.GetTempPath(), "Scripting.dll"))
        ' Once the project has this reference, the item turns from hidden to on.
        Assert.Equal("on", State("F&ragments/&Files/&FileSystemObject"))
    End Sub

    <Fact>
    Public Sub ClickOnAnItemIsRefusedByTheLicenceWithItsMessage()
        Caret(_module1, 16, 5)
        Dim before = TestIde.Text(_vbe)
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks through the message loop, so it can fire while the click is
        ' still showing its message; each open LicMessage is recorded and closed.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each message In Application.OpenForms.OfType(Of LicMessage).ToList()
                                           shown.Add(message.Text)
                                           message.Close()
                                       Next
                                   End Sub
            timer.Start()
            Item("&Procedure/E&xit Procedure").PerformClick()
        End Using
        ' Exactly one message was shown.
        Assert.Equal({"Not licensed"}, shown)
        ' The code is unchanged, so the refused action inserted nothing.
        Assert.Equal(before, TestIde.Text(_vbe))
        Assert.Null(AppToolbar.LastPopup)
    End Sub

    <Fact>
    Public Sub CheckboxFlipsItsPreferenceAndShowsOrHidesTheExplorer()
        Dim explorer = Item("&Tools/&Options/Code E&xplorer")
        ' Two clicks bring the checkbox back to its first state, so the preference file ends as it
        ' began.
        For Each flip As Integer In {1, 2}
            Dim was = explorer.Checked
            explorer.PerformClick()
            Assert.NotEqual(was, explorer.Checked)
            Assert.Equal(explorer.Checked, Connect.CodeExplorerToolWindow.Visible)
            ' The preference is written as -1 for checked and 0 for unchecked; unchecked, then
            ' clicked, gives "ShowCodeExplorer=-1".
            Assert.Contains("ShowCodeExplorer=" & If(explorer.Checked, "-1", "0"), File.ReadAllLines(AppSettings.AppPreferencesFile))
        Next
    End Sub

    <Fact>
    Public Sub HoverAndF1ShowTheTooltipWithHelpAndCode()
        Caret(_module1, 16, 5)
        Dim exitFor = Item("&Insert/&Loops/Exit F&or")
        Dim tip = AppToolbar.Menu.ExToolTip
        Raise(exitFor, "OnMouseHover", EventArgs.Empty)
        Assert.True(tip.Visible)
        Assert.Equal("Leave the For loop", tip.Content.LinkLabelTitle.Text)
        Assert.Equal("Exit For", tip.Content.rtb.Text)
        Dim size = tip.Content.Size
        tip.Hide()
        Raise(exitFor, "OnMouseHover", EventArgs.Empty)
        ' A second hover must not resize the content, so showing the tooltip again does not grow
        ' it.
        Assert.Equal(size, tip.Content.Size)
        tip.Hide()
        ' F1 reaches the menu through its owner's PreviewKeyDown, with the item selected so the
        ' handler knows which item's help to show.
        exitFor.Select()
        Raise(exitFor.Owner, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.F1))
        Assert.True(tip.Visible)
        Assert.Equal("https://www.fenrodex.com/help/loops", tip.HelpUrl)
    End Sub

    <Fact>
    Public Sub HoverOverAnItemWithHelpButNoTextShowsTheHelpLink()
        Dim loops = Path.Combine(AppSettings.AppDataFolder, "tooltipsandhelpLoops.txt")
        Dim lines = File.ReadAllLines(loops)
        Try
            ' Rewrites the Exit Do line so that it keeps a help link but has nothing after the
            ' last "|".
            File.WriteAllLines(loops, lines.Select(Function(l) If(l.StartsWith("Exit Do|"), "Exit Do|https://www.fenrodex.com/help/loops|", l)))
            Caret(_module1, 16, 5)
            Raise(Item("&Insert/&Loops/Exit &Do"), "OnMouseHover", EventArgs.Empty)
            Dim tip = AppToolbar.Menu.ExToolTip
            Assert.True(tip.Content.LinkLabelHelp.Visible)
            Assert.Equal("Help", tip.Content.LinkLabelHelp.Text)
        Finally
            ' Restores the original lines even if an assertion fails.
            File.WriteAllLines(loops, lines)
        End Try
    End Sub

    <Fact>
    Public Sub ListWithARuleBeforeItsActionFillsAndAnItemWithNoActionHoversWithNoTooltip()
        Caret(_module1, 16, 5)
        ' Opening a menu first sets AppToolbar.Menu, which the hand-built popup below hangs under.
        Item("&Insert/&Loops")
        Dim popup = CType(New CommandBarControl(Xml.Linq.XElement.Parse("<CommandBarPopup Caption=""&amp;Types""><CommandBarButtonList List=""VbaTypes""><EnabledIfs><EnabledIf>AllowDeclareVariable</EnabledIf></EnabledIfs>" &
                                                                        "<DeclareVariable Type="""" /></CommandBarButtonList><CommandBarButton Caption=""&amp;Note"" BeginGroup=""True"" /></CommandBarPopup>"), AppToolbar.Menu).Inherited, CommandBarPopup)
        ' The VbaTypes list stops at Variant, unlike the Dim list, and BeginGroup puts a separator
        ' before Note.
        Assert.Equal("&String,B&yte,&Boolean,&Integer,&Long,Sin&gle,&Double,&Currency,Da&te,&Variant,-,&Note", Texts(popup.MenuItem))
        ' Note has no action, so hovering it must leave the tooltip hidden.
        Raise(popup.MenuItem.DropDownItems.OfType(Of ToolStripMenuItem).Last(), "OnMouseHover", EventArgs.Empty)
        Assert.False(AppToolbar.Menu.ExToolTip.Visible)
    End Sub

    <Fact>
    Public Sub HoverWithTheCaretOnAProcedureNameShowsTheDeclarationTooltipWithNoCode()
        Caret(_module1, 9, 13)
        For Each itemPath In {"&Variable/&Dim/&String", "&Variable/&Dim/&Boolean", "&Variable/&Array/&Dynamic/&String", "&Variable/&Constant/&String"}
            Raise(Item(itemPath), "OnMouseHover", EventArgs.Empty)
            Dim tip = AppToolbar.Menu.ExToolTip
            Assert.Equal("", tip.Code)
            ' Only the Dim items have tooltip lines (tooltipsandhelpDim.txt).
            Assert.Equal(itemPath.Contains("&Dim"), tip.Visible)
            tip.Hide()
        Next
    End Sub

    <Fact>
    Public Sub PropertyPopupTooltipReadsTheSourceOfItsCalls()
        Caret(_module1, 16, 5)
        Raise(Item("&Insert/&Loops/Exit F&or"), "OnMouseHover", EventArgs.Empty)
        Raise(Item("&Insert/&Form/&Properties/&Caption"), "OnMouseHover", EventArgs.Empty)
        ' The Exit For hover comes first, so this checks that the Caption hover replaced the
        ' earlier tooltip.
        Assert.Equal("Text of the title bar", AppToolbar.Menu.ExToolTip.Text)
    End Sub

    <Fact>
    Public Sub LastPositionButtonReopensTheMenuAtTheLastPopup()
        ' Opening Tools/Options keeps a handle on the Options item, whose drop-down must show
        ' again afterwards.
        Dim options = Item("&Tools/&Options")
        Dim tools = AppToolbar.Menu
        ' A licensed click records its popup; the licence stand-in refuses every click.
        AppToolbar.LastPopup = CType(tools.Controls.First(Function(c) c.Caption = "&Options").Inherited, CommandBarPopup)
        ' The menu is closed so that the button below has to reopen it.
        _strip.Close()
        _vbe.CommandBars("Code VB6").Controls("Last Pos&ition").Execute()
        Assert.True(tools.MenuStrip.Visible)
        ' The Last Position button reopens both the Tools menu and the Options popup recorded in
        ' LastPopup.
        Assert.True(options.DropDown.Visible)
        tools.MenuStrip.Close()
    End Sub
End Class
