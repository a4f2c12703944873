' Stand-in for Digitalis.GUI.Controls.InteractiveToolTip: shows a control in a borderless window
' beside another window for a given time.

Namespace Digitalis.GUI.Controls
    Public Class InteractiveToolTip
        Implements IDisposable

        Public Enum StemPosition
            TopLeft
            TopCentre
            TopRight
            BottomLeft
            BottomCentre
            BottomRight
        End Enum

        Public Event ToolTipShown As EventHandler
        Public Event ToolTipHidden As EventHandler
        Public Property UseAnimation As Boolean = True
        Public Property UseFading As Boolean = True

        Private ReadOnly _window As New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True, .StartPosition = FormStartPosition.Manual}
        Private ReadOnly _timer As New Timer
        Private _content As Control

        Public Sub New()
            AddHandler _timer.Tick, Sub() Hide()
        End Sub

        ''' <summary>Milliseconds until the shown tooltip hides itself; setting it restarts the count.</summary>
        Public Property Duration As Integer
            Get
                Return _timer.Interval
            End Get
            Set(value As Integer)
                _timer.Stop()
                _timer.Interval = Math.Max(1, value)
                If _window.Visible Then _timer.Start()
            End Set
        End Property

        ''' <summary>Shows content at location, which is relative to window.</summary>
        Public Sub Show(content As Control, window As Control, location As Point, stem As StemPosition, duration As Integer)
            If _content IsNot content Then
                _window.Controls.Clear()
                _content = content
                _window.Controls.Add(content)
            End If
            content.Location = Point.Empty
            _window.ClientSize = content.Size
            _window.Location = If(window Is Nothing, location, window.PointToScreen(location))
            _window.Show()
            Me.Duration = duration
            RaiseEvent ToolTipShown(Me, EventArgs.Empty)
        End Sub

        Public Sub Hide()
            _timer.Stop()
            If Not _window.Visible Then Return
            _window.Hide()
            ' The content leaves the hidden window, so that it is measured on its own until shown again.
            _window.Controls.Clear()
            _content = Nothing
            RaiseEvent ToolTipHidden(Me, EventArgs.Empty)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
            _window.Controls.Clear()
            _window.Dispose()
        End Sub
    End Class
End Namespace
