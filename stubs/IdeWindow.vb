' Stand-in for the VB6 IDE's main window (part of the VBIDE stand-in): the visible command bars as rows of buttons, the active code pane as a text box, and the tool windows docked on the left.
Option Strict Off

Namespace VBIDE
    ''' <summary>The main window of a VBE. Command bars have no events, so a timer re-reads them; the text box and
    ''' the active code pane follow each other (text and selection), and a tool window's hosted control is shown
    ''' while its Window is visible. A mouse-down in a tool window or in the text box makes that window (or the code
    ''' pane's) the VBE's active window.</summary>
    Public Class IdeWindow
        Inherits Form
        Private ReadOnly _vbe As VBE
        Private ReadOnly _box As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
            .AcceptsTab = True, .HideSelection = False, .Font = New Font(FontFamily.GenericMonospace, 10)}
        Private ReadOnly _left As New TableLayoutPanel With {.Dock = DockStyle.Left, .Width = 300, .ColumnCount = 1, .Visible = False}
        Private ReadOnly _splitter As New Splitter With {.Dock = DockStyle.Left, .Visible = False}
        Private ReadOnly _timer As New Timer With {.Interval = 500}
        Private ReadOnly _strips As New List(Of ToolStrip)
        Private ReadOnly _pages As New Dictionary(Of Window, GroupBox)
        Private _barsShown As String
        Private _pane As CodePane
        Private _syncing As Boolean
        Private _lastSelection As Point

        Public Sub New(vbe As VBE)
            _vbe = vbe
            Size = New Size(1100, 750)
            Controls.AddRange({_box, _splitter, _left})
            AddHandler _vbe.ActiveCodePaneChanged, AddressOf PaneChanged
            AddHandler _box.TextChanged, AddressOf BoxTextChanged
            AddHandler _box.KeyUp, Sub() PushSelection()
            AddHandler _box.MouseUp, Sub() PushSelection()
            AddHandler _box.MouseDown, Sub() If _pane IsNot Nothing Then _pane.Window.SetFocus()
            AddHandler _timer.Tick, AddressOf Tick
            ShowPane(_vbe.ActiveCodePane)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Tick(Nothing, EventArgs.Empty)
            _timer.Start()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            _vbe.MainWindow.Visible = Visible
        End Sub

        ' The add-in still owns its tool window controls when it is told to unload: they leave before the form is disposed.
        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            _timer.Stop()
            RemoveHandler _vbe.ActiveCodePaneChanged, AddressOf PaneChanged
            ShowPane(Nothing)
            For Each page In _pages.Values
                page.Controls.Clear()
            Next
            _vbe.MainWindow.Visible = False
            MyBase.OnFormClosed(e)
        End Sub

        ' Handlers of the VBE's events may be called from another thread; the form may already be gone.
        Private Sub OnUi(a As Action)
            If IsDisposed OrElse Disposing Then Exit Sub
            If InvokeRequired Then BeginInvoke(a) Else a()
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs)
            Dim bars = _vbe.CommandBars.Cast(Of Office.CommandBar)().Where(Function(b) b.Visible AndAlso b.Position <> Office.MsoBarPosition.msoBarPopup).ToList()
            Dim shown = String.Join("|", bars.Select(Function(b) b.Name & ":" & String.Join(";", b.Controls.Cast(Of Office.CommandBarControl)().Where(Function(c) c.Visible).Select(
                Function(c) Runtime.CompilerServices.RuntimeHelpers.GetHashCode(c) & c.Caption & c.Enabled & c.BeginGroup & c.TooltipText))))
            If shown <> _barsShown Then ShowBars(bars)
            _barsShown = shown
            PlaceButtons()
            FindToolWindows()
            PushSelection()
            Text = _vbe.MainWindow.Caption & If(_pane Is Nothing, "", " - " & _pane.Window.Caption)
        End Sub

        Private Sub ShowBars(bars As List(Of Office.CommandBar))
            For Each s In _strips
                Controls.Remove(s)
                s.Dispose()
            Next
            _strips.Clear()
            For Each bar In bars
                Dim strip As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
                strip.Items.Add(New ToolStripLabel(bar.Name) With {.ForeColor = SystemColors.GrayText})
                For Each c As Office.CommandBarControl In bar.Controls
                    If Not c.Visible Then Continue For
                    If c.BeginGroup Then strip.Items.Add(New ToolStripSeparator())
                    Dim b As New ToolStripButton(c.Caption) With {.Enabled = c.Enabled, .ToolTipText = c.TooltipText, .Tag = c}
                    AddHandler b.Click, AddressOf BarButtonClick
                    strip.Items.Add(b)
                Next
                _strips.Add(strip)
            Next
            ' A control sent to the back is docked first: the first bar ends up on top.
            For i = _strips.Count - 1 To 0 Step -1
                Controls.Add(_strips(i))
                _strips(i).SendToBack()
            Next
        End Sub

        ' Each Office control knows its place on the screen, so that the add-in can open its menu under it.
        Private Sub PlaceButtons()
            For Each s In _strips
                For Each item As ToolStripItem In s.Items
                    Dim c = TryCast(item.Tag, Office.CommandBarControl)
                    If c Is Nothing Then Continue For
                    Dim p = s.PointToScreen(item.Bounds.Location)
                    c.Left = p.X : c.Top = p.Y : c.Width = item.Width : c.Height = item.Height
                Next
            Next
            Dim w = _vbe.MainWindow
            w.Left = Left : w.Top = Top : w.Width = Width : w.Height = Height
        End Sub

        Private Sub BarButtonClick(sender As Object, e As EventArgs)
            Dim c = CType(CType(sender, ToolStripItem).Tag, Office.CommandBarControl)
            PushSelection()
            PlaceButtons()
            c.Execute()
            If TypeOf c Is Office.CommandBarPopup Then CType(c, Office.CommandBarPopup).CommandBar.ShowPopup(c.Left, c.Top + c.Height)
        End Sub

        Private Sub FindToolWindows()
            For Each w As Window In _vbe.Windows
                If _pages.ContainsKey(w) OrElse Not TypeOf w.HostedObject Is Control Then Continue For
                Dim page As New GroupBox With {.Text = w.Caption, .Dock = DockStyle.Fill}
                Dim c = CType(w.HostedObject, Control)
                c.Dock = DockStyle.Fill
                page.Controls.Add(c)
                ActivateOnMouseDown(c, w)
                _pages.Add(w, page)
                AddHandler w.VisibleChanged, Sub() OnUi(AddressOf ShowToolWindows)
            Next
            ShowToolWindows()
        End Sub

        ' A mouse-down in a tool window's control, or in any control inside it, makes that window the active one.
        Private Sub ActivateOnMouseDown(c As Control, w As Window)
            AddHandler c.MouseDown, Sub() w.SetFocus()
            For Each child As Control In c.Controls
                ActivateOnMouseDown(child, w)
            Next
        End Sub

        ' The visible tool windows, one above the other, each with an equal share of the height.
        Private Sub ShowToolWindows()
            Dim shown = _pages.Where(Function(kv) kv.Key.Visible).Select(Function(kv) CType(kv.Value, Control)).ToList()
            If shown.SequenceEqual(_left.Controls.Cast(Of Control)()) Then Exit Sub
            _left.Controls.Clear()
            _left.RowStyles.Clear()
            _left.RowCount = Math.Max(shown.Count, 1)
            For Each page In shown
                _left.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / shown.Count))
                _left.Controls.Add(page)
            Next
            _left.Visible = shown.Count > 0
            _splitter.Visible = _left.Visible
        End Sub

        Private Sub PaneChanged(sender As Object, e As EventArgs)
            OnUi(Sub() ShowPane(_vbe.ActiveCodePane))
        End Sub

        Private Sub ShowPane(pane As CodePane)
            If _pane IsNot Nothing Then
                RemoveHandler _pane.CodeModule.Changed, AddressOf ModuleChanged
                RemoveHandler _pane.SelectionChanged, AddressOf PaneSelectionChanged
            End If
            _pane = pane
            If pane IsNot Nothing Then
                AddHandler pane.CodeModule.Changed, AddressOf ModuleChanged
                AddHandler pane.SelectionChanged, AddressOf PaneSelectionChanged
            End If
            _box.ReadOnly = pane Is Nothing
            ShowCode()
        End Sub

        Private Sub ModuleChanged(sender As Object, e As EventArgs)
            If Not _syncing Then OnUi(AddressOf ShowCode)
        End Sub

        Private Sub PaneSelectionChanged(sender As Object, e As EventArgs)
            If Not _syncing Then OnUi(AddressOf ShowSelection)
        End Sub

        ' Module -> box: the text, then the pane's selection.
        Private Sub ShowCode()
            Dim code = If(_pane Is Nothing, "", _pane.CodeModule.Lines(1, _pane.CodeModule.CountOfLines))
            _syncing = True
            If _box.Text <> code Then _box.Text = code
            _syncing = False
            ShowSelection()
        End Sub

        Private Sub ShowSelection()
            If _pane Is Nothing Then Exit Sub
            Dim sl, sc, el, ec As Integer
            _pane.GetSelection(sl, sc, el, ec)
            Dim first = ToIndex(sl, sc), last = ToIndex(el, ec)
            _syncing = True
            _box.Select(Math.Min(first, last), Math.Abs(last - first))
            _box.ScrollToCaret()
            _lastSelection = New Point(_box.SelectionStart, _box.SelectionLength)
            _syncing = False
        End Sub

        ' Box -> module: the user's edit replaces the module's lines.
        Private Sub BoxTextChanged(sender As Object, e As EventArgs)
            If _syncing OrElse _pane Is Nothing Then Exit Sub
            _syncing = True
            _pane.CodeModule.Load(If(_box.Text = "", New List(Of String), _VBComponents.SplitLines(_box.Text)))
            _syncing = False
            PushSelection()
        End Sub

        ' Box -> pane: the caret or selection, when it moved.
        Private Sub PushSelection()
            If _syncing OrElse _pane Is Nothing Then Exit Sub
            Dim now As New Point(_box.SelectionStart, _box.SelectionLength)
            If now = _lastSelection Then Exit Sub
            _lastSelection = now
            Dim first = ToLineColumn(now.X), last = ToLineColumn(now.X + now.Y)
            _syncing = True
            _pane.SetSelection(first.Y, first.X, last.Y, last.X)
            _syncing = False
        End Sub

        ' A character index of the box as a 1-based column (X) and line (Y).
        Private Function ToLineColumn(index As Integer) As Point
            Dim text = _box.Text, line = 1, start = 0
            For i = 0 To Math.Min(index, text.Length) - 1
                If text(i) = vbLf Then
                    line += 1
                    start = i + 1
                End If
            Next
            Return New Point(index - start + 1, line)
        End Function

        ' A 1-based line and column as a character index of the box, kept within the line.
        Private Function ToIndex(line As Integer, column As Integer) As Integer
            Dim text = _box.Text, start = 0
            For l = 2 To line
                Dim n = text.IndexOf(vbLf, start)
                If n < 0 Then Return text.Length
                start = n + 1
            Next
            Dim lineEnd = text.IndexOf(vbLf, start)
            If lineEnd < 0 Then lineEnd = text.Length
            If lineEnd > start AndAlso text(lineEnd - 1) = vbCr Then lineEnd -= 1
            Return Math.Min(start + Math.Max(column, 1) - 1, lineEnd)
        End Function
    End Class
End Namespace
