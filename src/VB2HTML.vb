''' <summary>
''' Turns Visual Basic source text into an HTML fragment in which comments are green and words from
''' two keyword lists are black or blue. ColorizeVB2 first calls InitColorize to fill the two
''' module-level lists and escapes angle brackets. It then walks the text one character at a time,
''' gathering letters, underscores and # into a word until some other character ends it, and looks
''' that word up in both lists. String literals, apostrophe comments and Rem lines are copied
''' through as whole runs. A copy of the word logic after the loop flushes a word that runs to the
''' end of the text.
''' </summary>
Module VB2HTML

    Dim gsBlackKeywords As String
    Dim gsBlueKeyWords As String

    Public Function ColorizeVB2(ByRef InpText As String) As String

        Dim sPart As String
        Dim sBuffer As String
        Dim lCol As Integer
        Dim sKey As String

        InitColorize()

        'V4
        '
        'Nach Chr(13)
        '  Fällige Wörter und Kommentare checken
        '
        sBuffer = InpText
        ' Escaping happens before the scan, so every position below refers to the escaped text.
        ' The letters of "&lt;" and "&gt;" later form the words lt and gt, which are in neither
        ' list and pass through unchanged.
        sBuffer = Replace(sBuffer, "<", "&lt;")
        sBuffer = Replace(sBuffer, ">", "&gt;")

        Dim lPos As Integer
        Dim sWord As String = ""
        Dim sHtml As String = ""
        Dim lWordStart As Integer
        Dim i As Integer
        Dim lLen_ As Integer
        Dim ck As Integer
        Dim sChar As String
        Dim bWasKeyWord As Boolean
        Dim l As Integer
        Dim x As Integer
        For i = 1 To Len(sBuffer)
            sChar = Mid(sBuffer, i, 1)
            ' A quote or apostrophe right after a word ends that word first, as any delimiter
            ' does (Case Else), and is then read again.
            If sWord <> "" AndAlso (sChar = """" Or sChar = "'") Then sChar = ""
            Select Case sChar
                ' Digits are not word characters, so in Str2 the word Str is looked up alone and 2
                ' is copied as a delimiter. Including # lets #If and #Const match their entries.
                Case "A" To "Z", "a" To "z", "_", "#"
                    If sWord = "" Then lWordStart = i
                    sWord = sWord & Mid(sBuffer, i, 1)
                Case """"   'Beginn Markieren
                    'ok, dann wollen wir mal eine suchen
                    l = 1
                    ' Walks to the closing quote, counting characters in l and leaving i on that
                    ' quote. For "ab" starting at i = 5, three passes leave i = 8 and l = 4, so
                    ' the copy below takes Mid(sBuffer, 5, 4): the literal with both quotes, with
                    ' no colour.
                    For x = 1 To 9999999
                        If Mid(sBuffer, i + 1, 1) = """" Then
                            l = l + 1
                            i = i + 1
                            Exit For
                        End If
                        l = l + 1
                        i = i + 1
                    Next

                    sHtml = sHtml & Mid(sBuffer, i - l + 1, l)
                Case "'"   'Kommentar Markieren

                    ' lPos is the zero-based start. The scan stops on the CR of a CRLF, or at the
                    ' end of the text, where Mid returns an empty string. For a four-character
                    ' comment at i = 10, i stops at 14 on the CR.
                    lPos = i - 1   'Beginn merken
                    l = 0
                    For x = 1 To 9999999
                        If Mid(sBuffer, i, 2) = vbCrLf Or _
                           Mid(sBuffer, i, 2) = "" Then Exit For
                        l = l + 1
                        i = i + 1
                    Next
                    lLen_ = l

                    'Mark this part as Comment
                    lCol = RGB(0, 127, 0)
                    sHtml = sHtml & "<span style='color:green'>" & Mid(sBuffer, lPos + 1, lLen_) & "</span>"
                    ' The comment scan left i on the CR, so this CRLF stands in for it. The LF
                    ' read next falls into the vbLf case and adds nothing.
                    sHtml = sHtml & vbCrLf

                Case Else
                    bWasKeyWord = False
                    sPart = Mid(sBuffer, i, 1)
                    If Len(sWord) Then

                        ' fertig - abchecken
                        lPos = lWordStart - 1
                        lLen_ = Len(sWord)
                        '
                        ck = InStr(1, gsBlackKeywords, "*" & sWord & "*", CompareMethod.Text)
                        If ck Then
                            lCol = RGB(0, 0, 0)
                            sKey = Mid(gsBlackKeywords, ck + 1, Len(sWord))
                            sHtml = sHtml & "<span style='color:black'>" & sWord & "</span>"
                            bWasKeyWord = True
                        End If
                        '
                        ck = InStr(1, gsBlueKeyWords, "*" & sWord & "*", CompareMethod.Text)
                        If ck Then
                            lCol = RGB(0, 0, 127)
                            sKey = Mid(gsBlueKeyWords, ck + 1, Len(sWord))
                            sHtml = sHtml & "<span style='color:blue'>" & sWord & "</span>"
                            bWasKeyWord = True
                        End If
                        '
                        If UCase(sWord) = "REM" Then
                            'haben 'ne rem, dann bis Chr(13)
                            lPos = i - 4
                            ' i sits on the delimiter after the word, so i - 4 is the zero-based
                            ' start of R. lLen_ starts at 3 for the word itself and grows until a
                            ' CRLF begins at i. For Rem x followed by CRLF at position 1,
                            ' Mid(sBuffer, 1, 5) is emitted and i stops on the CR.
                            lLen_ = 3
                            For x = 1 To 9999999
                                If Mid(sBuffer, i, 2) = vbCrLf Then Exit For
                                lLen_ = lLen_ + 1
                                i = i + 1
                            Next
                            ' sPart is read again, so the CR where the Rem scan stopped goes to
                            ' the switch below and becomes the line break.
                            sPart = Mid(sBuffer, i, 1)
                            lCol = RGB(0, 127, 0)
                            sHtml = sHtml & "<span style='color:green'>" & Mid(sBuffer, lPos + 1, lLen_) & "</span>"
                            bWasKeyWord = True
                        End If
                        '
                        If bWasKeyWord = False Then
                            sHtml = sHtml & sWord
                        End If
                    End If 'Len(sWord)
                    '
                    Select Case sPart
                        ' A CR becomes CRLF and the LF after it is dropped. As a result, CRLF and
                        ' lone CR endings both come out as CRLF, and a lone LF produces nothing.
                        Case vbCr
                            sHtml = sHtml & vbCrLf
                        Case vbLf
                            sPart = sPart
                        ' Spaces become &nbsp; so that runs of blanks survive HTML whitespace
                        ' collapsing.
                        Case " "
                            sHtml = sHtml & "&nbsp;"
                        Case """", "'"
                            ' Steps back so the quote or apostrophe is read again. Because sWord
                            ' is cleared just below, the reread reaches the string or comment
                            ' branch instead of coming back here.
                            i = i - 1
                        Case Else
                            sHtml = sHtml & sPart
                    End Select
                    sWord = ""
            End Select
        Next i

        'Den Reststring auch noch
        bWasKeyWord = False
        ' After the loop, i is past the end of the text, so sPart is empty. Only a word that ran
        ' to the very end remains to be flushed.
        sPart = Mid(sBuffer, i, 1)
        If Len(sWord) Then

            ' fertig - abchecken
            lPos = lWordStart - 1
            lLen_ = Len(sWord)
            '
            ck = InStr(1, gsBlackKeywords, "*" & sWord & "*", CompareMethod.Text)
            If ck Then
                lCol = RGB(0, 0, 0)
                sKey = Mid(gsBlackKeywords, ck + 1, Len(sWord))
                sHtml = sHtml & "<span style='color:black'>" & sWord & "</span>"
                bWasKeyWord = True
            End If
            '
            ck = InStr(1, gsBlueKeyWords, "*" & sWord & "*", CompareMethod.Text)
            If ck Then
                lCol = RGB(0, 0, 127)
                sKey = Mid(gsBlueKeyWords, ck + 1, Len(sWord))
                sHtml = sHtml & "<span style='color:blue'>" & sWord & "</span>"
                bWasKeyWord = True
            End If
            '
            If UCase(sWord) = "REM" Then
                'haben 'ne rem, dann bis Chr(13)
                lPos = i - 4
                lLen_ = 3
                For x = 1 To 9999999
                    If Mid(sBuffer, i, 2) = vbCrLf Then Exit For
                    lLen_ = lLen_ + 1
                    i = i + 1
                Next

                lCol = RGB(0, 127, 0)
                sHtml = sHtml & "<span style='color:green'>" & Mid(sBuffer, lPos + 1, lLen_) & "</span>"
                bWasKeyWord = True
            End If
            '
            If bWasKeyWord = False Then
                sHtml = sHtml & sWord
            End If
        End If  'Len(sWord)
        Select Case sPart
            Case vbCr
            Case vbLf
                sPart = sPart
            Case " "
                sHtml = sHtml & "&nbsp;"
            Case Else
                sHtml = sHtml & sPart
        End Select
        sWord = ""
        '
        lPos = 0

        ColorizeVB2 = sHtml
    End Function
    ''' <summary>
    ''' Runs on every ColorizeVB2 call. Repeated entries such as Int or Then do no harm, because
    ''' InStr stops at the first match.
    ''' </summary>
    Public Sub InitColorize()
        gsBlackKeywords = "*Abs*Add*AddItem*AppActivate*Array*Asc*Atn*Beep*Begin*BeginProperty*ChDir*ChDrive*Choose*Chr*Clear*Collection*Command*Cos*CreateObject*CurDir*DateAdd*DateDiff*DatePart*DateSerial*DateValue*Day*DDB*DeleteSetting*Dir*DoEvents*EndProperty*Environ*EOF*Err*Exp*FileAttr*FileCopy*FileDateTime*FileLen*Fix*Format*FV*GetAllSettings*GetAttr*GetObject*GetSetting*Hex*Hide*Hour*InputBox*InStr*Int*Int*IPmt*IRR*IsArray*IsDate*IsEmpty*IsError*IsMissing*IsNull*IsNumeric*IsObject*Item*Kill*LCase*Left*Len*Load*Loc*LOF*Log*LTrim*Me*Mid*Minute*MIRR*MkDir*Month*Now*NPer*NPV*Oct*Pmt*PPmt*PV*QBColor*Raise*Randomize*Rate*Remove*RemoveItem*Reset*RGB*Right*RmDir*Rnd*RTrim*SaveSetting*Second*SendKeys*SetAttr*Sgn*Shell*Sin*Sin*SLN*Space*Sqr*Str*StrComp*StrConv*Switch*SYD*Tan*Text*Time*Time*Timer*TimeSerial*TimeValue*Trim*TypeName*UCase*Unload*Val*VarType*WeekDay*Width*Year*"
        gsBlueKeyWords = "*#Const*#Else*#ElseIf*#End If*#If*Alias*Alias*And*As*Base*Binary*Boolean*Byte*ByVal*Call*Case*CBool*CByte*CCur*CDate*CDbl*CDec*CInt*CLng*Close*Compare*Const*CSng*CStr*Currency*CVar*CVErr*Decimal*Declare*DefBool*DefByte*DefCur*DefDate*DefDbl*DefDec*DefInt*DefLng*DefObj*DefSng*DefStr*DefVar*Dim*Do*Double*Each*Else*ElseIf*End*Enum*Eqv*Erase*Error*Exit*Explicit*False*For*Function*Get*Global*GoSub*GoTo*If*Imp*In*Input*Input*Integer*Is*LBound*Let*Lib*Like*Line*Lock*Long*Loop*LSet*Name*New*Next*Not*Object*On*Open*Option*Or*Output*Print*Private*Property*Public*Put*Random*Read*ReDim*Resume*Return*RSet*Seek*Select*Set*Single*Spc*Static*String*Stop*Sub*Tab*Then*Then*True*Type*UBound*Unlock*Variant*Wend*While*With*Xor*Nothing*To*"
    End Sub

End Module
