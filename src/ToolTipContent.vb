Imports System.Drawing
Imports System.Linq
Imports System.IO
Imports System.Windows.Forms
Imports Digitalis.GUI.Controls

''' <summary>
''' Holds one tooltip's data, lays out a ToolTipContentControl and shows it through an
''' InteractiveToolTip. After Close, Keys and Content are Nothing and it cannot be shown again.
''' </summary>
Friend Class ToolTipContent
#Region "Constants"
    Private Const HelpLinkLabelText As String = "Help"
    Private Const TitleFontSize As Single = 10.0F
#End Region

#Region "Local variables"
    Private _interactiveToolTip As InteractiveToolTip = Nothing
#End Region

#Region "Properties"
    Friend Property Content As ToolTipContentControl = Nothing
    Friend Property Source As String = ""
    Friend Property Code As String = ""
    Friend Property HelpUrl As String = ""
    Friend Property Text As String = ""
    ''' <summary>
    ''' Order matters: GetData uses the first key found for Source.
    ''' </summary>
    Friend Property Keys As New List(Of String)
    Friend Property DurationTime As Integer = 5000
    Friend Property Visible As Boolean = False
#End Region

#Region "Constructor"
    Public Sub New()
        _interactiveToolTip = New InteractiveToolTip()
        _interactiveToolTip.UseAnimation = False
        _interactiveToolTip.UseFading = False

        Content = New ToolTipContentControl("content")

        ' Un bug determina que, a veces (botón suspender en IDslex por ejemplo) el texto de la tooltip
        ' sólo aparece cuando el cursor sale del botón y vuelve a entrar, sin embargo el evento MouseEnter salta
        ' cuando se sobrevuela el botón y además, según el control de tooltip Digitalis, la tooltip es
        ' siempre visible. El texto aparece cuando se cambia la fuente de content.rtb. Con esta modificación del
        ' tipo de fuente se consigue que el texto aparezca siempre. Con otras fuentes también funciona.
        Content.LinkLabelTitle.Font = New Font("Tahoma", TitleFontSize, FontStyle.Regular, GraphicsUnit.Point, CType(204, Byte))
        Content.BackColor = Color.Transparent

        AddHandler Content.LinkLabelHelp.LinkClicked, AddressOf LinkClicked
        AddHandler Content.LinkLabelTitle.LinkClicked, AddressOf LinkClicked

        AddHandler _interactiveToolTip.ToolTipHidden, AddressOf InteractiveToolTipHidden
        AddHandler _interactiveToolTip.ToolTipShown, AddressOf InteractiveToolTipShown


    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads HelpUrl and Text from one line of tooltipsandhelp{Source}.txt, split on "|": field 1
    ''' is the URL, field 2 the text. Both end up empty when no key matches.
    ''' </summary>
    Friend Sub GetData()
        Dim helpToolTipText As String = ""
        Dim helpToolTipUrl As String = ""

        Dim lineIndex As Integer = 0
        If AppToolbar.ToolTipsIndexes.ContainsKey(Source) Then
            Dim indexes As Dictionary(Of String, Integer) = AppToolbar.ToolTipsIndexes(Source)
            If Not indexes Is Nothing Then
                For Each key As String In Keys
                    If indexes.ContainsKey(key) Then
                        lineIndex = indexes(key)
                        Exit For
                    End If
                Next
            End If
        End If

        If lineIndex > 0 Then
            Dim fileName As String = Path.Combine(AppSettings.AppDataFolder(), String.Format("tooltipsandhelp{0}.txt", Source))
            If File.Exists(fileName) Then
                ' Indexes are 1-based: index 3 skips two lines and reads the third.
                Dim line As String = File.ReadLines(fileName).Skip(lineIndex - 1).Take(1).First
                Dim parts() As String
                Dim separator() As Char = {"|"c}
                parts = line.Split(separator)
                If parts.Length >= 2 Then
                    helpToolTipUrl = parts(1)
                End If
                ' Text is taken only with exactly three fields; with more, only the URL is kept.
                If parts.Length = 3 Then
                    helpToolTipText = parts(2)
                End If
            End If
        End If
        Me.HelpUrl = helpToolTipUrl
        Me.Text = helpToolTipText

    End Sub

    ''' <summary>
    ''' A URL alone does not count as data, though Show would still display it as a Help link.
    ''' </summary>
    Friend Function HasData() As Boolean
        Return Not ((String.IsNullOrEmpty(Code)) AndAlso (String.IsNullOrEmpty(Text)))
    End Function

    Friend Sub Show(menuItem As ToolStripMenuItem, textValue As String, url As String, codeValue As String)
        Me.Text = textValue
        Me.HelpUrl = url
        Me.Code = codeValue
        Show(menuItem)
    End Sub

    Friend Sub Show(menuItem As ToolStripMenuItem)
        If (String.IsNullOrEmpty(Code)) AndAlso (String.IsNullOrEmpty(Text)) AndAlso (String.IsNullOrEmpty(HelpUrl)) Then
            Return
        End If

        ' menuItem sólo es distinto de null cuando está desplegado el menú que contine al elemento
        ' Si menuItem es Nothing es porque el menú no estça desplegado
        If (menuItem Is Nothing) Then
            Return
        End If

        ' Centre of the item's bottom edge, in the owning strip's coordinates: Bounds (10, 40,
        ' 120, 22) give (70, 62).
        Dim location As New Point(menuItem.Bounds.Left + (menuItem.Bounds.Width / 2), menuItem.Bounds.Top + menuItem.Bounds.Height)

        ' With text, the title itself is the link and Help is hidden; without it, the Help link
        ' carries the URL.
        If (String.IsNullOrEmpty(Text)) Then
            Me.Content.LinkLabelTitle.Visible = False
            Me.Content.LinkLabelHelp.Visible = Not (String.IsNullOrEmpty(HelpUrl))
        Else
            Me.Content.LinkLabelTitle.Visible = True
            Me.Content.LinkLabelTitle.Text = Text
            ' Se ajusta el tamaño del LinkLabelTitle a su contenido y se ajusta sus atributos para 
            ' Recordar que el ajuste del tamaño debe ser posterior al del texto del control
            ' Luego se ajusta el tamaño de Content. Debe hacerse después de haberle asignado un 
            ' texto a la propiedad Content.LinkLabelTitle 
            ' NO Se puede ajustar el ancho en función del texto, porque cuando la llamada a la asignación
            ' del texto al control la etiqueta es invisible, lo que hace que las dimensiones de la etiqueta
            ' sean 0 hasta que se hace visible. Nuestra intención es poder calcular el ancho del texto y 
            ' asignar ese valor a la propiedad Width antes de poner el control en visible.
            Dim titleWidth As Integer = GetFullTextSize(Me.Content.LinkLabelTitle).Width
            ' Long titles wrap in a 550 px label, about 13 px high per 501 px of text: titleWidth = 1200
            ' gives 13 * (3 + 2/3) = 47.67, stored as 48. Short ones get 10% slack: 200 gives 220.
            If (titleWidth > 500) Then
                Me.Content.LinkLabelTitle.Width = 550
                Me.Content.LinkLabelTitle.Height = 13 * ((Math.Ceiling((titleWidth + 1) / 501)) + (2 / 3))
            Else
                Me.Content.LinkLabelTitle.Width = titleWidth * 1.1
                Me.Content.LinkLabelTitle.Height = 20
            End If

            If String.IsNullOrEmpty(HelpUrl) Then
                Me.Content.LinkLabelTitle.LinkArea = New LinkArea(0, 0)
            Else
                Me.Content.LinkLabelTitle.LinkArea = New LinkArea(0, Text.Length)
            End If

            Me.Content.LinkLabelHelp.Visible = False

        End If

        If (String.IsNullOrEmpty(Code)) Then
            Me.Content.rtb.Visible = False
        Else
            Me.Content.rtb.Visible = True
            Me.Content.rtb.Text = Code
            Dim codeWidth As Integer = GetFullTextSize(Me.Content.rtb).Width

            ' When the title is shown, rtb and title end up the same width, set by the wider one
            ' and capped at 550.
            If Me.Content.LinkLabelTitle.Visible Then
                If codeWidth > Me.Content.LinkLabelTitle.Width Then
                    If codeWidth > 500 Then
                        Me.Content.rtb.Width = 550
                    Else
                        Me.Content.rtb.Width = codeWidth * 1.1
                    End If
                    ' Ajustamos la LinkLabelTitle para desplegar la descripción en una sola linea
                    Me.Content.LinkLabelTitle.Width = Me.Content.rtb.Width
                Else
                    Me.Content.rtb.Width = Me.Content.LinkLabelTitle.Width
                End If
            Else
                If codeWidth > 500 Then
                    Me.Content.rtb.Width = 550
                Else
                    Me.Content.rtb.Width = codeWidth * 1.1
                End If
            End If

            ' La altura es el número de líneas por la altura de una línea en pixels más el margen vertical del control
            With Me.Content.rtb
                ' GetLineFromCharIndex at the end of the text gives the zero-based last line:
                ' three lines, Font.Height 13 and Margin.Vertical 6 give 3 * 13 + 6 = 45.
                .Height = ((.GetLineFromCharIndex(.Text.Length) + 1) * .Font.Height) + .Margin.Vertical
            End With

        End If


        Me.Content.Height = IIf(Me.Content.LinkLabelTitle.Visible, Me.Content.LinkLabelTitle.Height, 4) + IIf(Me.Content.rtb.Visible, Me.Content.rtb.Height, 0) + IIf(Me.Content.LinkLabelHelp.Visible, Me.Content.LinkLabelHelp.Height, 0)

        ' The title's Left is added on both sides, 6 px with the designer's 3. With only Help
        ' shown, rtb's current width is used.
        Me.Content.Width = IIf(Me.Content.LinkLabelTitle.Visible, Me.Content.LinkLabelTitle.Width, Me.Content.rtb.Width) + (2 * Me.Content.LinkLabelTitle.Left)
        If Me.Content.LinkLabelTitle.Visible Then
            If Me.Content.rtb.Visible Then
                Me.Content.rtb.Top = Me.Content.LinkLabelTitle.Top + Me.Content.LinkLabelTitle.Height
                Me.Content.LinkLabelHelp.Top = Me.Content.rtb.Top + Me.Content.rtb.Height
            Else
                Me.Content.LinkLabelHelp.Top = Me.Content.LinkLabelTitle.Top + Me.Content.LinkLabelTitle.Height
            End If
        Else
            If Me.Content.rtb.Visible Then
                Me.Content.rtb.Top = Me.Content.LinkLabelTitle.Top + 6
                Me.Content.LinkLabelHelp.Top = Me.Content.rtb.Top + Me.Content.rtb.Height
            Else
                Me.Content.LinkLabelHelp.Top = Me.Content.LinkLabelTitle.Top
            End If

        End If

        _interactiveToolTip.Show(Me.Content, menuItem.GetCurrentParent, location, InteractiveToolTip.StemPosition.BottomLeft, Me.DurationTime)

        ' Colorear
        If Me.Content.rtb.Visible Then
            ' Colouring works on the text already in rtb, so it must follow the assignment of
            ' Code.
            VB2RTF.ColorizeWords(Me.Content.rtb)
        End If

    End Sub

    Friend Overloads Sub Hide()
        If Me.Content IsNot Nothing Then
            Me.Content.rtb.Text = ""
            Me.Content.LinkLabelTitle.Text = ""
            Me.Content.LinkLabelHelp.Text = HelpLinkLabelText
        End If
        If _interactiveToolTip IsNot Nothing Then
            _interactiveToolTip.Hide()
        End If
    End Sub

    ''' <summary>
    ''' False hides nothing now; Duration is set to 300 and the tooltip is left to end by itself.
    ''' </summary>
    Friend Overloads Sub Hide(immediatelly As Boolean)
        If (immediatelly) Then
            Me.Hide()
        Else
            _interactiveToolTip.Duration = 300
        End If
    End Sub

    Friend Overloads Sub Close()
        Me.Keys.Clear()
        Me.Keys = Nothing
        If (Not Me.Content Is Nothing) Then
            RemoveHandler Me.Content.LinkLabelTitle.LinkClicked, AddressOf LinkClicked
            RemoveHandler Me.Content.LinkLabelHelp.LinkClicked, AddressOf LinkClicked

            RemoveHandler _interactiveToolTip.ToolTipHidden, AddressOf InteractiveToolTipHidden
            RemoveHandler _interactiveToolTip.ToolTipShown, AddressOf InteractiveToolTipShown
            Me.Content.Dispose()
            Me.Content = Nothing
        End If

        If _interactiveToolTip IsNot Nothing Then
            _interactiveToolTip.Dispose()
            _interactiveToolTip = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared by both links; opens HelpUrl with the shell's default handler, then hides. Does
    ''' nothing when HelpUrl is empty.
    ''' </summary>
    Friend Sub LinkClicked(sender As Object, e As EventArgs)
        If Not (String.IsNullOrEmpty(Me.HelpUrl)) Then
            Process.Start(Me.HelpUrl)
            Me.Hide()
        End If
    End Sub

    Friend Sub InteractiveToolTipHidden(sender As Object, e As EventArgs)
        Me.Visible = False
    End Sub

    Friend Sub InteractiveToolTipShown(sender As Object, e As EventArgs)
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Measures ctl.Text in ctl.Font; withMargin adds the Margin, so LinkLabelTitle's 6 px per side
    ''' adds 12 to each dimension.
    ''' </summary>
    Private Function GetFullTextSize(ctl As Control, Optional withMargin As Boolean = True) As Size
        Using g As Graphics = ctl.CreateGraphics()
            ' Asignamos el ancho the the string
            Dim requiredWidth As Integer = g.MeasureString(ctl.Text, ctl.Font).ToSize().Width
            ' Asignamos la altura al string
            Dim requiredHeigth As Integer = g.MeasureString(ctl.Text, ctl.Font).ToSize().Height
            ' Si withMargin es true a la anchura y la altura del área de texto se le añade el margen
            ' del control
            If (withMargin) Then
                requiredWidth += ctl.Margin.Left + ctl.Margin.Right
                requiredHeigth += ctl.Margin.Top + ctl.Margin.Bottom
            End If
            ' Devolvemos el tamaño del área de texto
            Return New Size(requiredWidth, requiredHeigth)
        End Using
    End Function

#End Region
End Class
