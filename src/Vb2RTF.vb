''' <summary>
''' Colours Visual Basic code in place inside a RichTextBox: comments and Rem lines green, brace
''' runs on one line dark red, and words from two keyword lists black or blue. ColorizeWords fills
''' the lists through InitColorize and resets the whole text to black. It then scans a copy of the
''' text one character at a time and selects ranges in the control to recolour them. Offsets in the
''' copy and in the control must stay aligned, so any text written back keeps its original length.
''' SelStyle separately turns one font style on or off over the current selection while keeping each
''' character's other styles.
''' </summary>
Module VB2RTF

    Dim msBlackKeywords As String
    Dim msBlueKeyWords As String
    Public Sub ColorizeWords(ByVal rtf As System.Windows.Forms.RichTextBox)
        '
        Dim lSel As Integer
        Dim l As Integer
        Dim lWordStart As Integer
        Dim sWord As String = ""
        Dim x As Integer
        Dim k As Integer
        Dim i As Integer
        Dim ck As Integer
        Dim sChar As String
        Dim sBuffer As String
        '
        InitColorize()
        '
        'V4
        '
        'Nach Chr(13)
        '  Fällige Wörter und Kommentare checken
        '
        sBuffer = rtf.Text
        ' The extra space makes a word at the very end still be followed by a delimiter, so it is
        ' flushed inside the loop.
        sBuffer = sBuffer & " "
        ' lSel - i bounds every inner scan, so none runs past the padded copy.
        lSel = Len(sBuffer)

        With rtf

            ' Everything is set black first, so colours from an earlier run do not survive.
            .SelectionStart = 0
            .SelectionLength = Len(.Text)
            .SelectionColor = Color.Black
            .SelectionLength = 0
            For i = 1 To Len(sBuffer)

                sChar = Mid(sBuffer, i, 1)
                Select Case sChar
                    Case "A" To "Z", "a" To "z", "_"
                        If sWord = "" Then lWordStart = i
                        sWord &= Mid(sBuffer, i, 1)
                    Case """"   'String überspringen
                        l = 1
                        ' Moves i onto the closing quote, so words, apostrophes and braces inside
                        ' a literal are never coloured.
                        For x = 1 To (lSel - i)
                            If Mid(sBuffer, i + 1, 1) = """" Then
                                i = i + 1
                                l = l + 2
                                Exit For
                            End If
                            l = l + 1
                            i = i + 1
                        Next

                    Case "'"   'Kommentar Markieren
                        .SelectionStart = i - 1  'Beginn merken

                        l = 0
                        ' Each pass extends the selection by one and stops when the character at i
                        ' is a CR or the next one is an LF. For an apostrophe at i = 1 followed by
                        ' ab and CRLF, l ends at 4 and includes the CR. With LF-only breaks, l
                        ' ends at 3 and i stays on b.
                        For x = 1 To (lSel - i)
                            l += 1
                            If sBuffer.Substring(i - 1, 1) = vbCr Then Exit For
                            If sBuffer.Substring(i, 1) = vbLf Then Exit For
                            i = i + 1
                        Next

                        .SelectionLength = l
                        'Mark this part as Comment
                        .SelectionColor = Color.FromArgb(0, 127, 0)

                    Case "{"   'Geschweifte Klammern markieren

                        .SelectionStart = i - 1  'Beginn merken

                        l = 1
                        ' The run includes both braces, and quoted text inside is skipped, so a }
                        ' inside a literal does not close it. For {a} at i = 1, l is 3 when the }
                        ' is met.
                        For x = 1 To (lSel - i)
                            If Mid(sBuffer, i, 1) = vbCr OrElse Mid(sBuffer, i, 1) = vbLf Then
                                ' When no quote was skipped, this returns i to the brace. For {ab
                                ' followed by a CR at i = 5, x is 4 on the CR, giving i = 8 - 4 +
                                ' 1 = 5. The rest of the line is then scanned normally and nothing
                                ' turns red.
                                i = i - x + 1 'muss bis i erhalten bleiben
                                Exit For
                            End If

                            If Mid(sBuffer, i, 1) = """" Then 'String mit {'s
                                For k = 1 To (lSel - i)
                                    If Mid(sBuffer, i + 1, 1) = """" Then
                                        l = l + 2
                                        i = i + 2

                                        Exit For
                                    End If
                                    l = l + 1
                                    i = i + 1
                                Next
                            Else
                                If Mid(sBuffer, i, 1) = "}" Then
                                    .SelectionLength = l
                                    .SelectionColor = Color.FromArgb(128, 0, 0)
                                    Exit For
                                End If
                                l = l + 1
                                i = i + 1
                            End If
                        Next
                    Case Else
                        'Ein Trenner geht weiter, welches Wort?
                        If Len(sWord) Then

                            ' lWordStart is 1-based, while the control's positions are 0-based.
                            .SelectionStart = lWordStart - 1
                            .SelectionLength = Len(sWord)

                            ck = InStr(1, msBlackKeywords, "*" & sWord & "*")

                            If ck Then
                                .SelectionColor = Color.FromArgb(0, 0, 0)
                                ' The list's spelling has the same length as the word, so writing
                                ' it back keeps the copy's offsets matching the control.
                                .SelectedText = Mid(msBlackKeywords, ck + 1, Len(sWord))
                            End If

                            ck = InStr(1, msBlueKeyWords, "*" & sWord & "*")

                            If ck Then
                                .SelectionColor = Color.Blue
                                .SelectedText = Mid(msBlueKeyWords, ck + 1, Len(sWord))
                            End If

                            If UCase(sWord) = "REM" Then
                                'haben 'ne rem, dann bis vbCr
                                .SelectionStart = i - 4
                                ' i sits on the delimiter after "REM", so i - 4 is the
                                ' zero-based start of the word. The selection then grows until
                                ' a CR or LF at i or an LF at i + 1.
                                .SelectionLength = 3

                                ' For REM x followed by an LF at position 1, i is 4 on entry. Two
                                ' passes give a length of 5 and stop with the LF next.
                                For x = 1 To (lSel - i)
                                    .SelectionLength = .SelectionLength + 1
                                    If sBuffer.Substring(i - 1, 1) = vbCr OrElse sBuffer.Substring(i - 1, 1) = vbLf Then Exit For
                                    If sBuffer.Substring(i, 1) = vbLf Then Exit For
                                    i = i + 1
                                Next
                                .SelectionColor = Color.FromArgb(0, 127, 0)
                                ' Lower-casing keeps the length, so later offsets stay aligned.
                                .SelectedText = LCase(.SelectedText)
                            End If

                        End If
                        sWord = ""
                End Select
            Next i
            ' Puts the selection start back at the beginning of the text.
            .SelectionStart = 0
        End With
    End Sub

    ''' <summary>
    ''' Fills this module's own fields with the same two lists that VB2HTML's InitColorize uses.
    ''' </summary>
    Private Sub InitColorize()
        msBlackKeywords = "*Abs*Add*AddItem*AppActivate*Array*Asc*Atn*Beep*Begin*BeginProperty*ChDir*ChDrive*Choose*Chr*Clear*Collection*Command*Cos*CreateObject*CurDir*DateAdd*DateDiff*DatePart*DateSerial*DateValue*Day*DDB*DeleteSetting*Dir*DoEvents*EndProperty*Environ*EOF*Err*Exp*FileAttr*FileCopy*FileDateTime*FileLen*Fix*Format*FV*GetAllSettings*GetAttr*GetObject*GetSetting*Hex*Hide*Hour*InputBox*InStr*Int*Int*IPmt*IRR*IsArray*IsDate*IsEmpty*IsError*IsMissing*IsNull*IsNumeric*IsObject*Item*Kill*LCase*Left*Len*Load*Loc*LOF*Log*LTrim*Me*Mid*Minute*MIRR*MkDir*Month*Now*NPer*NPV*Oct*Pmt*PPmt*PV*QBColor*Raise*Randomize*Rate*Remove*RemoveItem*Reset*RGB*Right*RmDir*Rnd*RTrim*SaveSetting*Second*SendKeys*SetAttr*Sgn*Shell*Sin*Sin*SLN*Space*Sqr*Str*StrComp*StrConv*Switch*SYD*Tan*Text*Time*Time*Timer*TimeSerial*TimeValue*Trim*TypeName*UCase*Unload*Val*VarType*WeekDay*Width*Year*"
        msBlueKeyWords = "*#Const*#Else*#ElseIf*#End If*#If*Alias*Alias*And*As*Base*Binary*Boolean*Byte*ByVal*Call*Case*CBool*CByte*CCur*CDate*CDbl*CDec*CInt*CLng*Close*Compare*Const*CSng*CStr*Currency*CVar*CVErr*Decimal*Declare*DefBool*DefByte*DefCur*DefDate*DefDbl*DefDec*DefInt*DefLng*DefObj*DefSng*DefStr*DefVar*Dim*Do*Double*Each*Else*ElseIf*End*Enum*Eqv*Erase*Error*Exit*Explicit*False*For*Function*Get*Global*GoSub*GoTo*If*Imp*In*Input*Input*Integer*Is*LBound*Let*Lib*Like*Line*Lock*Long*Loop*LSet*Name*New*Next*Not*Object*On*Open*Option*Or*Output*Print*Private*Property*Public*Put*Random*Read*ReDim*Resume*Return*RSet*Seek*Select*Set*Single*Spc*Static*String*Stop*Sub*Tab*Then*Then*True*Type*UBound*Unlock*Variant*Wend*While*With*Xor*Nothing*To*"
    End Sub

    ''' <summary>
    ''' Works one character at a time because each single-character selection has exactly one font.
    ''' This keeps any bold, italic, strikeout or underline already on that character. _style is set
    ''' when value is True and cleared otherwise, and the original selection is restored at the end.
    ''' </summary>
    Private Sub SelStyle(ByVal _style As FontStyle, ByVal value As Boolean, ByVal rtb As RichTextBox)
        With rtb
            Dim pos As Integer = .SelectionStart
            Dim length As Integer = .SelectionLength
            For i As Integer = 0 To length - 1
                .[Select](pos + i, 1)
                Dim newStyle As FontStyle = (If(value, _style, FontStyle.Regular))
                If .SelectionFont.Italic And Not (FontStyle.Italic = _style) Then
                    newStyle = newStyle Or FontStyle.Italic
                End If
                If .SelectionFont.Strikeout And Not (FontStyle.Strikeout = _style) Then
                    newStyle = newStyle Or FontStyle.Strikeout
                End If
                If .SelectionFont.Bold And Not (FontStyle.Bold = _style) Then
                    newStyle = newStyle Or FontStyle.Bold
                End If
                If .SelectionFont.Underline And Not (FontStyle.Underline = _style) Then
                    newStyle = newStyle Or FontStyle.Underline
                End If
                .SelectionFont = New Font(.SelectionFont.FontFamily, .SelectionFont.Size, newStyle)
            Next
            .[Select](pos, length)
        End With
    End Sub
End Module
