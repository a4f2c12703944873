' Base class for controls described by command bar XML. The constructor reads a CommandBarPopup or
' CommandBarButton element's attributes into the shared properties and picks an icon. It then
' builds the concrete control (a CommandBarButtonMenu for popups, a CommandBarButtonMSO for
' buttons), calls that control's Parse with the same element so the Office control gets added, and
' keeps it in Inherited. SetImage puts an image on an Office button by way of the clipboard.
' Dispose works from Inherited down through the child Controls.
Imports fenrodex.IconHandling
Imports System.Drawing
Public Class CommandBarControlMSO
    Implements IDisposable

    ''' <summary>
    ''' These values equal the Office MsoControlType and MsoButtonStyle numbers, so Style can be
    ''' assigned directly to an Office button.
    ''' </summary>
    Friend Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum
    Friend Enum MsoButtonStyle
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum
    Friend Const CommandBarPopupTypeName As String = "CommandBarPopup"
    Friend Const CommandBarButtonTypeName As String = "CommandBarButton"
    ''' <summary>
    ''' Set only when the parent has its own TraceElement; it then holds this control's node, with
    ''' caption and creation time, under the parent's trace.
    ''' </summary>
    Friend Property TraceElement() As XElement = Nothing

    Friend Overridable Property Inherited() As Object
    Friend Property Parent As Object = Nothing
    Friend Property HelpUrl As String = AppSettings.HelpPage
    Friend Property BeginGroup() As Boolean = False
    Friend Property Caption() As String = ""
    Friend Property ToolTipText() As String = ""
    ''' <summary>
    ''' Because popup is the default, an element whose name matches neither constant is built as a
    ''' CommandBarButtonMenu.
    ''' </summary>
    Friend Property Type() As MsoControlType = MsoControlType.msoControlPopup
    Friend Property Style() As MsoButtonStyle = MsoButtonStyle.msoButtonCaption
    ''' <summary>
    ''' The concrete classes treat any value below 1 the same way, as Count + 1.
    ''' </summary>
    Friend Property Index() As Integer = 0 '0=Auto increment
    Friend Property VisibleIf() As List(Of String) = New List(Of String)
    Friend Property EnabledIf() As List(Of String) = New List(Of String)
    Friend Property EnabledIfBool As Boolean
    Friend Property VisibleIfBool As Boolean
    Friend Property Controls As List(Of CommandBarControl) = New List(Of CommandBarControl)
    Friend Property Image As Drawing.Image = Nothing

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal element As XElement, parent As CommandBar)
        Select Case element.Name
            Case CommandBarPopupTypeName
                Me.Type = MsoControlType.msoControlPopup
            Case CommandBarButtonTypeName
                Me.Type = MsoControlType.msoControlButton
        End Select
        Me.Parent = parent
        If Not element.Attribute("Caption") Is Nothing Then
            Me.Caption = element.Attribute("Caption").Value
        End If
        ' Tracing failures are swallowed so they never stop a control from being built.
        Try
            If Not parent.TraceElement Is Nothing Then
                Me.TraceElement = New XElement("node",
                    New XAttribute("Caption", Me.Caption),
                    New XAttribute("Time", DateTime.Now.ToString("HH:mm:ss.fff")))
                parent.TraceElement.Add(TraceElement)
            End If
        Catch ex As Exception
        End Try

        If Not element.Attribute("BeginGroup") Is Nothing Then
            ' Only the text True gives True; any other value, such as 1, gives False.
            Me.BeginGroup = (element.Attribute("BeginGroup").Value = "True")
        End If
        If Not element.Attribute("ToolTipText") Is Nothing Then
            Me.ToolTipText = element.Attribute("ToolTipText").Value
        End If
        If Not element.Attribute("Style") Is Nothing Then
            Try
                ' Style text that is not a number falls back to caption only. A number outside the
                ' enum, such as 7, is kept as it is.
                Me.Style = CInt(element.Attribute("Style").Value)
            Catch ex As Exception
                Me.Style = MsoButtonStyle.msoButtonCaption
            End Try
        End If
        If Not element.Attribute("Help") Is Nothing Then
            Me.HelpUrl = element.Attribute("Help").Value
        End If
        If Not element.Attribute("Style") Is Nothing Then
            Try
                Me.Style = CInt(element.Attribute("Style").Value)
            Catch ex As Exception
                Me.Style = MsoButtonStyle.msoButtonCaption
            End Try
        End If
        If Not element.Attribute("IconFile") Is Nothing Then
            ' Every control asks IconSelector for an image, passing Nothing as the file name when
            ' there is no IconFile.
            Me.Image = IconSelector.Icon(element.Attribute("IconFile").Value, Me.Caption)
        Else
            Me.Image = IconSelector.Icon(Nothing, Me.Caption)
        End If
        ' The concrete control is constructed from this object only after every attribute above
        ' has been set.
        If Me.Type = MsoControlType.msoControlPopup Then
            Dim b As CommandBarButtonMenu = Construct(Of CommandBarControlMSO, CommandBarButtonMenu)(Me)
            b.Parse(element)
            Me.Inherited = b
        ElseIf Me.Type = MsoControlType.msoControlButton AndAlso
                        element.Name = CommandBarButtonTypeName Then
            Dim b As CommandBarButtonMSO = Construct(Of CommandBarControlMSO, CommandBarButtonMSO)(Me)
            b.Parse(element)
            Me.Inherited = b
        End If

    End Sub

    ''' <summary>
    ''' PasteFace takes the button face from the clipboard, so a Bitmap copy is placed there first;
    ''' any earlier clipboard content is replaced. Failures are reported, and the button keeps its
    ''' face.
    ''' </summary>
    Friend Shared Sub SetImage(button As Office.CommandBarButton, image As System.Drawing.Image)
        Try
            Using copy As New Bitmap(image)
                Windows.Forms.Clipboard.SetImage(copy)
                button.PasteFace()
            End Using
        Catch ex As Exception
            ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

    End Sub


    Private Shared Function GetIconFromBitmap(ByVal image As Image) As Icon
        Using bitmap As New Bitmap(image)
            Dim iconHandle As IntPtr = bitmap.GetHicon()
            Return Icon.FromHandle(iconHandle)
        End Using
    End Function

    Private disposed As Boolean = False
    ''' <summary>
    ''' Disposes the concrete control held in Inherited, then the children. The image belongs to
    ''' the icon cache, which hands it out again on the next load, so it is only released. Each
    ''' object is released only once.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If Not Me.Inherited Is Nothing Then
                    If TypeOf Me.Inherited Is CommandBarButtonMenu Then
                        ' Only the two known concrete types are disposed; any other object in
                        ' Inherited is simply released.
                        CType(Me.Inherited, CommandBarButtonMenu).Dispose()
                    ElseIf TypeOf Me.Inherited Is CommandBarButtonMSO Then
                        CType(Me.Inherited, CommandBarButtonMSO).Dispose()
                    End If
                End If
                If Not Me.Controls Is Nothing Then
                    For Each item In Me.Controls
                        item.Dispose()
                    Next
                    Me.Controls.Clear()
                    Me.Controls = Nothing
                End If
                Me.Image = Nothing
                Me.Inherited = Nothing
                Me.Parent = Nothing
            End If
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' Public entry point: it runs the managed cleanup and then skips finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
