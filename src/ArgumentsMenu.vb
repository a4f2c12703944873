' Shows a context menu at the text caret that lists the arguments of the chosen procedure, one
' CommandBarButtonInsertArgument per item. Show fills and opens the strip, and closing it disposes
' the buttons and raises Closed.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Public Class ArgumentsMenu

#Region "Declarations"
    Private WithEvents _argumentsMenuStrip As New ContextMenuStrip
    Private _buttons As New List(Of CommandBarButtonInsertArgument)
    Friend Event Closed As EventHandler
    Friend Property Procedure As Procedure = Nothing

    <DllImport("user32.dll")> _
    Private Shared Function GetCaretPos(ByRef lpPoint As Point) As Integer
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function ClientToScreen(ByVal hWnd As IntPtr, ByRef lpPoint As Point) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Shared Function GetFocus() As IntPtr
    End Function

#End Region

#Region "Subs and Functions"

    Friend Sub Show()
        If Procedure IsNot Nothing Then
            If Procedure.Arguments.Count > 0 Then
                ' The menu opens only when the cursor is inside a procedure and the current line
                ' already contains the procedure's name; otherwise nothing is shown and no message
                ' appears.
                If CodeContext.CurrentLine.PositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimInsideProcedure _
                AndAlso CodeContext.CurrentLine.Text.Contains(Procedure.Name) = True Then
                    ' The stored preference string -1 turns on explicit arguments. In that case
                    ' only optional arguments are listed, and if none is optional no items are
                    ' added.
                    Dim explicitArguments As Boolean = (Preferences.preferenceTable.ContainsKey("ExplicitArguments") AndAlso Preferences.preferenceTable("ExplicitArguments") = "-1")

                    For Each arg As Argument In Me.Procedure.Arguments
                        If (explicitArguments = False) OrElse (arg.IsOptional = True) Then
                            Dim aib As New CommandBarButtonInsertArgument
                            With aib
                                .Caption = arg.Name
                                .MenuItem = New System.Windows.Forms.ToolStripMenuItem
                                .MenuItem.Text = aib.Caption
                                .MenuItem.AutoToolTip = False
                                _argumentsMenuStrip.Items.Add(.MenuItem)
                                ' Each button is kept in _buttons so the Closed handler can
                                ' dispose it.
                                .AddHandlers()
                                _buttons.Add(aib)
                            End With
                        End If

                    Next

                    ' Focusing the code pane first makes GetFocus and GetCaretPos refer to the
                    ' code window.
                    CodeContext.CodeContext.CurrentCodePane.Window.SetFocus()
                    Dim pnt As New Point
                    GetCaretPos(pnt)
                    ' GetCaretPos gives client coordinates of the focused window and
                    ' ClientToScreen turns them into screen coordinates. Show then adds 14 pixels
                    ' so the menu opens below the caret line.
                    ClientToScreen(GetFocus, pnt)
                    With _argumentsMenuStrip
                        .ShowCheckMargin = False
                        .ShowImageMargin = False
                        .Show(pnt.X, pnt.Y + 14)
                    End With
                End If
            Else
                MsgBox("This procedure has no arguments", MsgBoxStyle.Information)
            End If
        Else
            MsgBox("There is currently no last selected procedure to give arguments for", MsgBoxStyle.Information)
        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Closing disposes the buttons and drops the strip, so each instance can be shown only once.
    ''' The strip itself is disposed once the clicked item has run.
    ''' </summary>
    Private Sub _argumentsMenuStrip_Closed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles _argumentsMenuStrip.Closed
        For Each btn As CommandBarButtonInsertArgument In _buttons
            btn.Dispose()
        Next
        ' A local reference is needed because the field is cleared next, and BeginInvoke defers
        ' the disposal until the current message has been handled.
        Dim strip As ContextMenuStrip = _argumentsMenuStrip
        strip.BeginInvoke(New MethodInvoker(AddressOf strip.Dispose))
        _argumentsMenuStrip = Nothing
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

#End Region


End Class
