' Formats an identifier for insertion into code according to where the cursor sits, using the
' shared state from CodeContext. A name containing a space gets square brackets as a candidate
' form, and the cursor context picks that form, the plain name, or either one wrapped in double
' quotes. Without a module, line or cursor position, or inside a string literal, the plain name
' comes back.
Option Strict Off
Option Explicit On
Imports fenrodex.CodeContext

'=======================================================

Module NameFormatter

    Public Function FormatName(ByVal strName As String, ByVal booUseBrackets As Boolean) As String

        Dim strOutputName As String

        If strName.Contains(" ") Then
            strOutputName = "[" & strName & "]"
        Else
            strOutputName = strName
        End If

        If HasCurrentModule Then
            If CurrentModule.HasCurrentLine Then
                If CurrentLine.HasCursorPosition Then
                    If Not CursorPosition.BetweenQuotes Then
                        Select Case CursorPosition.CursorPositionInProcedureLine
                            ' After an equals or Like operator the name becomes a quoted literal
                            ' and is never bracketed: Order Date yields "Order Date".
                            Case cpiplCursorPositionInProcedureLine.cpiplLOperatorEqual, _
                                 cpiplCursorPositionInProcedureLine.cpiplLOperatorLike
                                Return """" & strName & """"
                            Case cpiplCursorPositionInProcedureLine.cpiplLRinArgumentPosition
                                If booUseBrackets Then
                                    Return """" & strOutputName & """"
                                Else
                                    Return """" & strName & """"
                                End If
                            Case Else
                                If CursorPosition.PrecededBySpace Then
                                    Return strName
                                Else
                                    If strName.Contains(" ") Then
                                        ' Brackets are kept only when requested and the name
                                        ' follows a dot or exclamation mark, as in rs![Order
                                        ' Date].
                                        If booUseBrackets And (CursorPosition.PrecededByDot Or CursorPosition.PrecededByExclamation) Then
                                            Return strOutputName
                                        Else
                                            Return strName
                                        End If
                                    Else
                                        Return strName
                                    End If
                                End If
                        End Select
                    Else
                        Return strName
                    End If
                Else
                    Return strName
                End If
            Else
                Return strName
            End If
        Else
            Return strName
        End If

    End Function

End Module
'=======================================================
