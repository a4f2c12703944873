''' <summary>
''' A button cell that paints an image for its state instead of a text button. Derived cells set
''' the images in LoadImages.
''' </summary>
Public MustInherit Class DataGridViewImageButtonCell
    Inherits DataGridViewButtonCell

    ''' <summary>
    ''' Each image stays Nothing unless a derived cell's LoadImages sets it, and Paint then draws no
    ''' image for the states that use it.
    ''' </summary>
    Protected _buttonImageNormal As Image
    Protected _buttonImageDisabled As Image
    Protected _buttonImageHot As Image
    Private _enabled As Boolean = True
    ''' <summary>
    ''' Paint reads this state, and both Enabled and ButtonState write it, so setting Enabled to
    ''' True returns the cell to Normal even from Hot or Pressed.
    ''' </summary>
    Private _buttonState As VisualStyles.PushButtonState = VisualStyles.PushButtonState.Normal

    Sub New()
        ' LoadImages is overridable and runs inside the base constructor, so a derived override
        ' runs before the derived constructor's body and its field initializers.
        LoadImages()
    End Sub

    Public Overridable Sub LoadImages()
    End Sub

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            _buttonState = If(value, VisualStyles.PushButtonState.Normal, VisualStyles.PushButtonState.Disabled)
            ' A cell in no grid, such as a template or a fresh clone, has nothing to repaint.
            If DataGridView IsNot Nothing Then DataGridView.InvalidateCell(Me)
        End Set
    End Property

    Public Property ButtonState As VisualStyles.PushButtonState
        Get
            Return _buttonState
        End Get
        Set(value As VisualStyles.PushButtonState)
            ' Only a real change repaints the cell, so setting the same state again costs nothing.
            If _buttonState <> value Then
                _buttonState = value
                If DataGridView IsNot Nothing Then DataGridView.InvalidateCell(Me)
            End If
        End Set
    End Property

    Public Overrides Function Clone() As Object
        Dim cell As DataGridViewImageButtonCell = CType(MyBase.Clone(), DataGridViewImageButtonCell)
        ' Setting Enabled also puts the clone's state to Normal or Disabled, so a Hot or Pressed
        ' state of this cell does not reach the clone.
        cell.Enabled = Enabled
        Return cell
    End Function

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, elementState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        ' Only background and border come from the base painting, so no text button is drawn and
        ' the image takes its place.
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
        Dim image As Image
        Select Case _buttonState
            Case VisualStyles.PushButtonState.Disabled : image = _buttonImageDisabled
            ' Hot and Pressed share one image, and Normal and every other state use the normal
            ' image.
            Case VisualStyles.PushButtonState.Hot, VisualStyles.PushButtonState.Pressed : image = _buttonImageHot
            Case Else : image = _buttonImageNormal
        End Select
        If image IsNot Nothing Then
            ' The image is centred by integer division: a 16-pixel image in a 50-pixel cell starts
            ' at X + (50 - 16) \ 2 = X + 17, and an image larger than the cell gets a negative
            ' offset and overhangs both sides evenly.
            graphics.DrawImage(image, cellBounds.X + (cellBounds.Width - image.Width) \ 2, cellBounds.Y + (cellBounds.Height - image.Height) \ 2, image.Width, image.Height)
        End If
    End Sub
End Class
