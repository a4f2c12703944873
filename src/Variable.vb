' Holds one variable's name, type, array flag, bounds and source position. The line-number
' constructor parses a declaration fragment into these fields, while Clone and Equals copy and
' compare all seven properties.
Imports System.Text.RegularExpressions

Friend Class Variable
    Implements ICloneable

    Friend Property Name As String = String.Empty
    Friend Property Type As String = String.Empty
    Friend Property IsArray As Boolean
    Friend Property IsStatic As Boolean
    Friend Property Bounds As String = String.Empty
    Friend Property Definition As String = String.Empty
    ''' <summary>
    ''' Stays -1 unless the parsing constructor supplies a line number.
    ''' </summary>
    Friend Property Line As Integer = -1

    Friend Sub New()

    End Sub
    Friend Sub New(ByVal Name As String, ByVal Type As String)
        Me.Name = Name
        Me.Type = Type
    End Sub

    Friend Sub New(ByVal Name As String, ByVal Type As String, ByVal IsArray As Boolean)
        Me.Name = Name
        Me.Type = Type
        Me.IsArray = IsArray
    End Sub
    Friend Sub New(ByVal variableString As String, ByVal lineNumber As Integer, Optional ByVal isStatic As Boolean = False)
        Try
            Me.Definition = variableString
            Me.Line = lineNumber
            Me.IsStatic = isStatic
            ' Name is the first run of word characters, and the trimmed rest is parsed in steps
            ' that exit once nothing remains. Example: "arr(1 To 3) As Long" gives Name arr,
            ' Bounds "1 To 3" and Type Long.
            Me.Name = System.Text.RegularExpressions.Regex.Match(variableString, "\w+").Value
            variableString = variableString.Substring(Me.Name.Length).Trim
            If String.IsNullOrEmpty(variableString) Then
                Exit Sub
            End If
            ' Is there a typechar - !=Single, #=Double, $=String, %=Integer, &=Long, @=Currency 
            '   or can even be declared how many characters ?
            Dim TypeChars() As String = {"!", "#", "$", "%", "&", "@"}
            ' A type suffix sets Type through TypeFromSign; an As clause later in the text would
            ' override it.
            If TypeChars.Any(Function(x) variableString.StartsWith(x)) Then
                Me.Type = Helper.TypeFromSign(variableString.Substring(0, 1))
                variableString = variableString.Substring(1)
            End If
            If String.IsNullOrEmpty(variableString) Then
                Exit Sub
            End If
            ' Array?
            If variableString.StartsWith("(") Then
                Me.IsArray = True
                Dim closeBracketLoc As Integer = variableString.IndexOf(")")
                ' Bounds is the text between "(" and the first ")".
                Me.Bounds = variableString.Substring(1, (variableString.IndexOf(")") - 1))
                variableString = variableString.Substring(closeBracketLoc + 1)
            End If

            If String.IsNullOrEmpty(variableString) Then
                Exit Sub
            End If
            ' As Type?
            Dim regEx As Regex = New Regex("(?<=As\s(New\s)?)(?!New\s)\S+")
            Dim matches As MatchCollection = regEx.Matches(variableString)
            If matches.Count > 0 Then
                Me.Type = matches(0).Value
            End If

        Catch ex As Exception
            ' On failure the error is reported, and the object keeps the fields set before the
            ' exception.
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

    End Sub
#Region "Cloneable"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim result As New Variable()
        With result
            .Name = Me.Name
            .Type = Me.Type
            .IsArray = Me.IsArray
            .IsStatic = Me.IsStatic
            .Bounds = Me.Bounds
            .Definition = Me.Definition
            .Line = Me.Line
        End With
        Return result
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim objVariable As Variable = TryCast(obj, Variable)
        If objVariable Is Nothing Then
            Return False
        End If
        ' String.Equals is ordinal and case-sensitive, so names differing only in case are
        ' unequal.
        Return (Me.Name.Equals(objVariable.Name) And
                Me.Type.Equals(objVariable.Type) And
                Me.IsArray.Equals(objVariable.IsArray) And
                Me.IsStatic.Equals(objVariable.IsStatic) And
                Me.Bounds.Equals(objVariable.Bounds) And
                Me.Definition.Equals(objVariable.Definition) And
                Me.Line.Equals(objVariable.Line))
    End Function
#End Region

End Class
