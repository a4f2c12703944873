Option Explicit On
Option Strict On

Imports System
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Module ConstantDeclarer
    ''' <summary>
    ''' Returns the current line rebuilt with a constant declaration inserted at the cursor or in
    ''' place of the selection. Returns Nothing without a module or current line, when the line
    ''' is neither new nor a constant declaration, or when nothing of a declaration precedes the cursor.
    ''' </summary>
    Friend Function DeclareConstant(TypeName As String, Optional button As CommandBarButton = Nothing) As String
        'if the current line is empty or an empty line then add normally
        'if there is cursor position then add in line at cursor position
        'if there is a selection then add in line replacing selection

        Dim results As String = Nothing

        'dont do anything if there is no module
        If Not CodeContext.HasCurrentModule Then
            Return Nothing
        End If

        If Not CurrentModule.HasCurrentLine Then Return Nothing


        Dim accessModifierList As New List(Of String)
        accessModifierList.Add("Const")
        accessModifierList.Add("Private")
        accessModifierList.Add("Public")
        accessModifierList.Add("Global")
        accessModifierList.Add("Private Const")
        accessModifierList.Add("Public Const")
        accessModifierList.Add("Global Const")
        Dim accessModifiers As List(Of String) = accessModifierList

        accessModifierList = New List(Of String)
        accessModifierList.Add("Private")
        accessModifierList.Add("Public")
        accessModifierList.Add("Global")
        Dim accessVariableModifiers As List(Of String) = accessModifierList


        Dim phrase As String = String.Empty


        Dim prefix As String = Helper.GetPrefix(TypeName)
        Dim constantPrefix As String = Helper.GetPrefix("Constant")
        Dim constKeyword As String = "Const "


        ' The <cursor> marker stays in the result. For example, TypeName "Long" ends in "<cursor>
        ' As Long = 0".
        Dim name As String = constantPrefix & prefix & "<cursor> As {0} = {1}"
        Dim value As String = String.Empty

        Select Case TypeName
            Case "String"
                ' Two quote characters form an empty string literal.
                value = """"""
            Case "Boolean"
                value = "True"
            Case "Date"
                value = "#12/31/2001#"
            Case Else
                value = "0"
        End Select

        name = String.Format(name, TypeName, value)

        'declarations
        Dim left As String = String.Empty
        Dim leftcontext As String = String.Empty
        Dim right As String = String.Empty

        If CodeContext.CurrentLine.HasCursorPosition Then
            ' Columns are 1-based and Substring is 0-based. For example, with the cursor at column
            ' 7 of "Const x", left is "Const " and right is "x".
            If CodeContext.CursorPosition.Position > 1 Then
                left = CodeContext.CurrentLine.Text.Substring(0, CodeContext.CursorPosition.Position - 1)
            End If

            If CodeContext.CursorPosition.Position <= CodeContext.CurrentLine.Text.Length Then
                right = CodeContext.CurrentLine.Text.Substring(CodeContext.CursorPosition.Position - 1)
            End If

        ElseIf CodeContext.CurrentLine.HasSelectedString Then
            If CodeContext.SelectedString.StartColumn > 1 Then
                left = CodeContext.CurrentLine.Text.Substring(0, CodeContext.SelectedString.StartColumn - 1)
            End If

            If CodeContext.SelectedString.EndColumn <= CodeContext.CurrentLine.Text.Length Then
                ' Text from the selection end onward is kept, so the selected text is replaced.
                right = CodeContext.CurrentLine.Text.Substring(CodeContext.SelectedString.EndColumn - 1)
            End If
        End If

        leftcontext = left.TrimEnd

        If CodeContext.CurrentLine.IsNewLine Then


            'adds the scope of the button if there is one
            If button IsNot Nothing Then
                phrase &= Helper.GetScope(button)

            End If

            phrase &= constKeyword & name

        ElseIf CodeContext.CurrentLine.IsConstantDeclarationLine AndAlso leftcontext.Length > 0 Then


            'if the left context already does not end in a comma, then add one
            If Not leftcontext.EndsWith(",") Then
                ' A bare modifier such as "Private" takes no comma, but "Const a = 1" does.
                If Not accessModifiers.Contains(leftcontext.Trim, StringComparer.OrdinalIgnoreCase) Then
                    phrase &= ","
                End If
            End If

            'capitalize the private keyword if not already
            If accessModifiers.Contains(leftcontext.Trim, StringComparer.OrdinalIgnoreCase) Then
                ' This case-sensitive check rewrites only when the casing differs. For example,
                ' "private const" becomes "Private Const".
                If Not accessModifiers.Contains(leftcontext.Trim) Then
                    left = left.Replace(leftcontext.Trim, Globalization.CultureInfo.CurrentUICulture.TextInfo.ToTitleCase(leftcontext.Trim))
                End If
            End If


            'if trim left context is public or private then add the const keyword
            If accessVariableModifiers.Contains(leftcontext.Trim, StringComparer.OrdinalIgnoreCase) Then

                ' "Public" becomes "Public Const" so that the inserted name follows a valid
                ' declaration.
                left = left.TrimEnd & " Const"
            End If


            'now add the suffix code

            phrase &= " " & name


            'if the is content to the right of the cursor added and first char is not a comma or a comment need to add one

            If right.Trim.Length > 0 AndAlso Not right.Trim.StartsWith(",") AndAlso Not right.Trim.StartsWith("'") Then
                phrase &= ","
            End If

            If right.Trim.Length > 0 AndAlso Not right.StartsWith(" ") Then
                phrase &= " "
            End If


        End If

        If phrase.Trim.Length > 0 Then

            ' The left part is trimmed so the comma attaches directly to the previous declaration.
            If phrase.StartsWith(",") Then

                'do not change the last characer of the str
                left = left.TrimEnd

            Else

                If left.Trim.Length > 0 AndAlso Not left.EndsWith(" ") Then


                    If Not phrase.StartsWith(" ") Then
                        left &= " "
                    End If

                End If

            End If

            results = String.Concat(left, phrase, right)

            'converts multiple spaces into singles
            Dim spacer As String = Space(results.Length - results.TrimStart.Length)

            ' Leading indentation is kept. Only runs of spaces after it collapse to one.
            results = spacer & Regex.Replace(results.Substring(spacer.Length), "[ ]{2,}", " ")


        End If

        Return results

    End Function

End Module
