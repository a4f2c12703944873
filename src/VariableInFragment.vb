''' <summary>
''' Holds one tag parsed from a code fragment, such as "&lt;Type:Role&gt;" or "&lt;TypeArray&gt;".
''' It keeps the tag's type, its role, an array flag and the variable Name that later replaces the
''' tag. Id keys tags for de-duplication. TypeX groups tags by type and array flag, whatever their
''' role. Tag rebuilds the marker text so that it can be found and replaced.
''' </summary>
Class VariableInFragment
	Friend Property _Type As String = String.Empty
	Friend Property _Role As String = String.Empty
    Friend Property _IsArray As Boolean = False
    Friend Property Name As String = String.Empty

	Public ReadOnly Property IsArray As Boolean
		Get
			Return _IsArray
		End Get
	End Property

	Public ReadOnly Property Type As String
		Get
			Return _Type
		End Get
	End Property

	Public ReadOnly Property Role As String
		Get
			Return _Role
		End Get
	End Property

	Public ReadOnly Property Id As String
		Get
			' For example, an array of type "Form" with role "main" gives "arrFormmain", and a
			' plain "Integer" with no role gives "Integer".
			Return IIf(_IsArray, "arr", "") + Me.Type + Me.Role
		End Get
	End Property

	Friend ReadOnly Property TypeX As String
		Get
			Return IIf(IsArray, "arr" + Me.Type, Me.Type)
		End Get
	End Property

	Public ReadOnly Property Tag As String
		Get
			Dim IfArray As String = IIf(_IsArray, "Array", "")
			If String.IsNullOrEmpty(_Role) Then
				Return "<" + _Type + IfArray + ">"
			Else
				' Type "Form" with array set and role "main" gives "<FormArray:main>".
				Return "<" + _Type + IfArray + ":" + _Role + ">"
			End If
		End Get
	End Property

	Friend Sub New(ByVal Type As String, Optional ByVal IsArray As Boolean = False)
		Me.New("", Type, IsArray)
	End Sub

	Friend Sub New(ByVal Role As String, ByVal Type As String, Optional ByVal IsArray As Boolean = False)
		_Role = Role
		_Type = Type
		_IsArray = IsArray
	End Sub

	Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim argm As VariableInFragment
		argm = TryCast(obj, VariableInFragment)
		If argm Is Nothing Then Return False
		Return Me.Name.Equals(argm.Name) And Me.Type.Equals(argm.Type) And Me.Role.Equals(argm.Role) And Me.Id.Equals(argm.Id)
	End Function

End Class
