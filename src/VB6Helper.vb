Module VB6Helper

    ''' <summary>
    ''' Test whether typename is a class or object type.
    ''' </summary>
    Friend Function IsObjectType(typename As String) As Boolean

        'Definitely not an object:
        If (String.IsNullOrEmpty(typename)) Then
            Return False
        Else
            If (IsVbaType(typename)) Then
                'Definitely not an object:
                Return False
            Else
                If (IsEnum(typename)) Then
                    'Definitely not an object:
                    Return False
                Else
                    If (IsSpecialType(typename)) Then
                        'Definitely not an object:
                        Return False
                    Else

                        ' This is a case-sensitive substring test, so any name containing
                        ' "Array" anywhere counts as not an object.
                        If (typename.Contains("Array")) Then
                            'Definitely not an object:
                            Return False
                        End If
                    End If

                End If

            End If

        End If
        ' Any name not ruled out above counts as an object, including unknown or misspelt
        ' names.
        Return True
    End Function

    Friend Function IsSpecialType(typename As String) As Boolean
        Return Helper.ArgumentTypeWithoutDeclaringVariable.Contains(typename)
    End Function

    '''<summary>
    ''' Returns true if the typename is a VBA type
    ''' </summary>
    Friend Function IsVbaType(typename As String) As Boolean
        Dim vbatypes As New List(Of String)(
            {
                "String", "Byte", "Boolean", "Integer",
                "Long", "Single", "Double", "Currency", "Date", "Decimal", "LongLong", "LongPtr", "Variant"
            })
        ' The match is exact and case-sensitive, so "string" returns False.
        Return vbatypes.Contains(typename)
    End Function

    Friend Function IsEnum(typename As String) As Boolean
        Dim posDot As Integer
        Dim typenameWithoutScope As String
        Dim rawPrefix2 As String
        Dim rawPrefix3 As String
        Dim type2 As String
        Dim type3 As String
        posDot = InStr(typename, ".")
        ' Only the part after the first dot is kept: "Office.MsoTriState" gives "msotristate"
        ' and "A.B.C" gives "b.c". A leading dot (posDot = 1) is kept.
        If (posDot > 1) Then
            'there might be a mix between library and enum
            typenameWithoutScope = LCase(Right(typename, Len(typename) - posDot))
        Else
            typenameWithoutScope = LCase(typename)
        End If


        ' The name of the type is often very similar
        ' to the name of the enum (common pattern 'TypeAbc_EnumXyz'?)
        ' Our stategy is as follow:
        ' Just look for relational names. We assume a mix between
        ' enum and type is rather improbable.
        ' e.g. if typename is 'mso...' -> mso enum -> true
        ' e.g. if typename is 'vb...' -> vb name schema -> true
        type3 = Left(typenameWithoutScope, 3)
        type2 = Left(type3, 2)
        ' rawPrefix3 and rawPrefix2 come from the name as passed, before the scope is removed and before
        ' lower-casing.
        rawPrefix3 = Left(typename, 3)
        rawPrefix2 = Left(rawPrefix3, 2)

        ' Every prefix branch returns at once. The exact names further down are reached only
        ' by names without an "mso", "vb", "xl", "ad" or "ac" prefix.
        Select Case type3
            Case "mso"
                'an office constant?
                If (InStr(typenameWithoutScope, "msoenvelope") > 0) Then
                    'these are never Constants
                    Return False
                Else
                    Return True  'there are a few object in this list e.g. msoContentControl
                End If
        End Select

        Select Case type2

            Case "vb"
                'No need to check VB class because we always write it VB.App, VB.Global...
                Return True

            Case "xl"
                'an excel constant?
                Return True

            Case "ad"
                ' StrComp without a compare argument follows Option Compare. With binary
                ' comparison, only a name written with a lower-case "ad" qualifies, so
                ' "adLockType" gives True and "Address" gives False.
                If (StrComp(rawPrefix2, "ad") = 0) Then
                    'adCommands, adLockTypes, adConnectOptions, adEditModes, adCursorOptions
                    Return True
                Else
                    Return False
                End If

            Case "ac"
                'alternative may be accessobject
                If (InStr(typenameWithoutScope, "accessobject") <> 0) Then
                    Return False
                Else
                    Return True
                End If
        End Select

        ' Compared in lower case with the scope removed, so "VB.FormShowConstants" matches
        ' "formshowconstants".
        Select Case typenameWithoutScope
            Case "ole_tristate", "loadpictureconstants"
                'not parameter -> Enum
                Return True

            Case "backstagegroupstyle", "certificatedetail", "certificateverificationresults", _
                "contentverificationresults", "mailformat", "ribboncontrolsize", "signaturedetail", _
                "signaturelineimage", "signatureproviderdetail", "signaturetype"
                Return True

            Case "formshowconstants"
                'Can't be parameter
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Keeps letters, digits and underscores and drops everything else. Null or empty input
    ''' gives "". For "1a-b_2", the result is "ab_2".
    ''' </summary>
    Friend Function NormalizeVBAName(variableName As String, Optional maxLength As Integer = 255) As String

        Dim normalized As String = ""
        Dim i As Integer

        If (Not String.IsNullOrEmpty(variableName)) Then
            ' Position 0 is kept only if it is a letter, but later digits and underscores are
            ' kept. So "_1x" becomes "1x", which starts with a digit.
            If (Char.IsLetter(variableName, 0)) Then
                normalized &= variableName.Substring(0, 1)
            End If

            For i = 1 To variableName.Length - 1

                If Char.IsLetterOrDigit(variableName, i) OrElse variableName.Substring(i, 1) = "_" Then
                    normalized &= variableName.Substring(i, 1)
                End If
            Next
            ' maxLength must not be negative, or Substring throws.
            If (normalized.Length > maxLength) Then
                'Will create non unique name
                normalized = normalized.Substring(0, maxLength)
            End If
        End If
        Return normalized
    End Function
End Module
