' Lets the user define a named object and a list of fields (name, data type, control type,
' required) in a grid, then returns them to the caller via the dialog result, ObjectName and
' BuilderItems. The constructors set up the grid and start a timer, and the grid events keep the
' delete buttons and default cell values in step as rows are edited. A Builder instance, when
' passed, sets the captions and hides the control-type and required columns for TypeBuilder and
' ClassBuilder. OK fills BuilderItems from the grid rows; Cancel, or the timer seeing the main
' window hidden, closes with Cancel.
Option Explicit On

Imports System.Windows.Forms.VisualStyles

Public Class FormConstructor
    Const HelpUrl As String = "http://docs.example/help/userformbuilder.htm"

    Private WithEvents _timer As New Timer
    ''' <summary>
    ''' Filled only by OK_Button_Click, one item per grid row that has a name, in grid order.
    ''' </summary>
    Friend BuilderItems As New List(Of BuilderItem)
    Friend ObjectName As String = Nothing
    ''' <summary>
    ''' Untyped, so InitGrid can test it with TypeOf; it stays Nothing when the parameterless
    ''' constructor is used.
    ''' </summary>
    Friend Builder = Nothing
    ''' <summary>
    ''' Members are used directly as cell indexes, so their order must match the grid's column
    ''' order; InitGrid appends the delete column last, matching ColumnDelete.
    ''' </summary>
    Private Enum Columns
        ColumnName
        ColumnDataType
        ColumnControlType
        ColumnRequired
        ColumnDelete
    End Enum
    ''' <summary>
    ''' With no builder, InitGrid returns after setting the defaults, so all columns stay visible.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitGrid()
        ButtonSelectNames.Visible = False

        ' Polls every 500 ms so the dialog closes itself when the main window is hidden.
        _timer.Interval = 500
        _timer.Start()
    End Sub

    Public Sub New(builder As Object)
        InitializeComponent()
        ' Must be set before InitGrid, which reads Builder to decide which columns to hide.
        Me.Builder = builder
        ' A caption of "Class" gives the title "Class Builder" and the text "Class &Name".
        Dim caption = DirectCast(me.builder, Builder).Caption
        Me.Text = caption & " Builder"
        txtName.Text = caption & " &Name"
        InitGrid()
        ButtonSelectNames.Visible = False

        _timer.Interval = 500
        _timer.Start()
    End Sub

    Private Sub InitGrid()
        Try
            Dim deleteColumn As New DataGridViewImageButtonDeleteColumn
            deleteColumn.Name = "DeleteButton"
            deleteColumn.HeaderText = ""
            grdControls.Columns.Add(deleteColumn)
            ' Data types offered in the data-type combo column.
            cboDataType.DataSource = New List(Of String) From {
                "String",
                "Byte",
                "Boolean",
                "Integer",
                "Long",
                "Single",
                "Double",
                "Currency",
                "Date",
                "Decimal",
                "Variant"
            }
            ' Gives the first row the same defaults that grdControls_UserAddedRow gives each row
            ' the user adds.
            grdControls.Rows(0).Cells(Columns.ColumnDataType).Value = "String"
            grdControls.Rows(0).Cells(Columns.ColumnControlType).Value = "TextBox"
            grdControls.Rows(0).Cells(Columns.ColumnRequired).Value = True
            ' The first true case wins; Nothing returns early and leaves every column visible.
            Select Case True
                Case Builder Is Nothing
                    Return
                Case TypeOf Builder Is TypeBuilder
                    grdControls.Columns(Columns.ColumnControlType).Visible = False
                    grdControls.Columns(Columns.ColumnRequired).Visible = False
                    GroupBoxFields.Text = "Fields"
                Case TypeOf Builder Is ClassBuilder
                    grdControls.Columns(Columns.ColumnControlType).Visible = False
                    grdControls.Columns(Columns.ColumnRequired).Visible = False
                    GroupBoxFields.Text = "Fields"
            End Select
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Try
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ObjectName = txtObjectName.Text
            For Each gridRow As DataGridViewRow In grdControls.Rows
                ' Rows with no name, such as the empty row for adding new entries, are skipped.
                If gridRow.Cells(Columns.ColumnName).Value IsNot Nothing Then
                    BuilderItems.Add(New BuilderItem(CStr(gridRow.Cells(Columns.ColumnName).Value), CStr(gridRow.Cells(Columns.ColumnDataType).Value), CStr(gridRow.Cells(Columns.ColumnControlType).Value), CBool(gridRow.Cells(Columns.ColumnRequired).Value)))
                End If
            Next

        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtObjectName_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtObjectName.TextChanged
        OK_Button.Enabled = Not String.IsNullOrEmpty(txtObjectName.Text)
    End Sub

    Private Sub grdControls_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdControls.CellClick
        Try
            With grdControls
                ' The last row is excluded: with rows 0 to 2, a click on the delete cell of row 2
                ' removes nothing.
                If e.ColumnIndex = Columns.ColumnDelete And .Rows.Count > 0 And e.RowIndex <> .Rows.Count - 1 Then
                    .Rows.RemoveAt(e.RowIndex)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These four handlers drive the delete button's pressed, hot and normal look through
    ''' SetGridButtonState.
    ''' </summary>
    Private Sub grdControls_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdControls.CellMouseDown
        SetGridButtonState(sender, e.RowIndex, e.ColumnIndex, System.Windows.Forms.VisualStyles.PushButtonState.Pressed)
    End Sub

    Private Sub grdControls_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdControls.CellMouseEnter
        SetGridButtonState(sender, e.RowIndex, e.ColumnIndex, System.Windows.Forms.VisualStyles.PushButtonState.Hot)
    End Sub

    Private Sub grdControls_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdControls.CellMouseLeave
        SetGridButtonState(sender, e.RowIndex, e.ColumnIndex, System.Windows.Forms.VisualStyles.PushButtonState.Normal)
    End Sub

    Private Sub grdControls_CellMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdControls.CellMouseUp
        SetGridButtonState(sender, e.RowIndex, e.ColumnIndex, System.Windows.Forms.VisualStyles.PushButtonState.Normal)
    End Sub

    Private Sub grdControls_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdControls.CellValueChanged
        ' Once a name is entered, the row's delete button becomes enabled and is drawn in its
        ' normal state; Invalidate repaints the grid so the change shows.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = Columns.ColumnName Then

            If grdControls.Rows(e.RowIndex).Cells(e.ColumnIndex).Value Is Nothing Then
            Else
                DirectCast(grdControls.Rows(e.RowIndex).Cells(Columns.ColumnDelete), DataGridViewImageButtonDeleteCell).Enabled = True
                DirectCast(grdControls.Rows(e.RowIndex).Cells(Columns.ColumnDelete), DataGridViewImageButtonDeleteCell).ButtonState = System.Windows.Forms.VisualStyles.PushButtonState.Normal
            End If
            grdControls.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The grid reuses one editing control across cells, so the handler is removed before it is
    ''' added again, which keeps it attached only once.
    ''' </summary>
    Private Sub grdControls_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles grdControls.EditingControlShowing
        If TypeOf e.Control Is DataGridViewComboBoxEditingControl AndAlso grdControls.CurrentCell.ColumnIndex = Columns.ColumnDataType Then

            Dim cb As ComboBox = TryCast(e.Control, ComboBox)
            If cb IsNot Nothing Then
                RemoveHandler cb.SelectedIndexChanged, AddressOf DataType_SelectedIndexChanged
                AddHandler cb.SelectedIndexChanged, AddressOf DataType_SelectedIndexChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the control type from the chosen data type: Boolean gives CheckBox, and any other type
    ''' gives TextBox. The row is taken from CurrentRow because the combo is the current cell's
    ''' editor.
    ''' </summary>
    Private Sub DataType_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        Dim rowIndex As Integer = grdControls.CurrentRow.Index
        If combo.Text = "Boolean" Then
            grdControls.Rows(rowIndex).Cells(Columns.ColumnControlType).Value = "CheckBox"
        Else
            grdControls.Rows(rowIndex).Cells(Columns.ColumnControlType).Value = "TextBox"
        End If
    End Sub
    Private Sub grdControls_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles grdControls.UserAddedRow
        e.Row.Cells(Columns.ColumnDataType).Value = "String"
        e.Row.Cells(Columns.ColumnControlType).Value = "TextBox"
        e.Row.Cells(Columns.ColumnRequired).Value = True
    End Sub

    ''' <summary>
    ''' A row or column index of -1 means a header cell and is ignored. The column type must be
    ''' exactly DataGridViewImageButtonDeleteColumn, and disabled cells keep their state.
    ''' </summary>
    Private Sub SetGridButtonState(ByVal dgv As System.Windows.Forms.DataGridView, ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal pushButtonState As System.Windows.Forms.VisualStyles.PushButtonState)

        If ((rowIndex > -1 AndAlso columnIndex > -1) AndAlso (grdControls.Columns(columnIndex).GetType().Equals(GetType(DataGridViewImageButtonDeleteColumn)))) Then
            Dim dgvcell As DataGridViewImageButtonCell = CType(dgv.Rows(rowIndex).Cells(columnIndex), DataGridViewImageButtonCell)
            If dgvcell.Enabled Then
                dgvcell.ButtonState = pushButtonState
            End If
        End If
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        ' Stops the timer first so this does not run again while the form is closing.
        If Connect.CurrentVBE.MainWindow.Visible = False Then
            _timer.Stop()
            DialogResult = Windows.Forms.DialogResult.Cancel
            Close()
        End If
    End Sub

    Private Sub FormConstructor_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The timer was created with New in a field, so it is disposed together with the form.
        _timer.Dispose()
    End Sub

    Private Sub Help_Button_Click(sender As Object, e As EventArgs) Handles Help_Button.Click
        Process.Start(HelpUrl)
    End Sub

    Private Sub ButtonSelectNames_Click(sender As Object, e As EventArgs) Handles ButtonSelectNames.Click

    End Sub
End Class
