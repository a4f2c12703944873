' Works out where the program's installed and per-user files live, keeps a name/value preference
' store backed by a text file, and parses declaration text into Argument, Constant and Label
' objects. The path properties are recomputed on every read, and several of them create their
' folder as they go, so merely reading AppPreferencesFile makes the per-user data folder.
' Preferences.Initialize must run before GetPreferenceValue, which returns an empty string for any
' name it has not loaded. SetPreference rewrites the whole file whenever a value is added or
' changed. The Argument and Constant constructors strip their parts from the front of the text in
' a fixed order and report parse failures through Helper.ReportError instead of throwing.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Where fenrodex finds its files and pages. Installed data lies in AppPath, the user's copies in
''' AppDataFolder; the folders under the user's profile are created when missing.
''' </summary>
Public Class AppSettings
	Friend Const TabWidth As Integer = 4
	Friend Shared ReadOnly Property AppProduct As String = "fenrodex"
	Friend Const AppPage As String = "https://www.fenrodex.com/"
	Friend Const HelpPage As String = AppPage & "help/"
	Friend Const DownloadPage As String = AppPage & "download/"

	Friend Shared ReadOnly Property AppPath As String
		Get
			' The folder of the assembly that holds AppSettings, so it follows where the library
			' is installed and not the current working directory.
			Return Path.GetDirectoryName(GetType(AppSettings).Assembly.Location)
		End Get
	End Property

	Friend Shared ReadOnly Property AppDataFolder As String
		Get
			' Directory.CreateDirectory returns an existing folder without error, so every read
			' ensures the folder exists, and each file property built on it gets that side effect.
			Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppProduct)).FullName
		End Get
	End Property

	Friend Shared ReadOnly Property LocalAppDataFolder As String
		Get
			' Unlike AppDataFolder, this path is only combined, never created.
			Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), AppProduct)
		End Get
	End Property

	''' <summary>
	''' The update's fragment zip unpacks its "VB6 Code" folder into My Documents.
	''' </summary>
	Friend Shared ReadOnly Property FragmentsFolder As String
		Get
			' Created on each read, like AppDataFolder.
			Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "VB6 Code")).FullName
		End Get
	End Property

	''' <summary>
	''' Fragments that other fragments include, kept out of the menus.
	''' </summary>
	Friend Shared ReadOnly Property SharedHiddenFolder As String
		Get
			' Only the parent AppDataFolder is created here; the "Shared" subfolder itself is not.
			Return Path.Combine(AppDataFolder, "Shared")
		End Get
	End Property

	Friend Shared ReadOnly Property AppToolbarFile As String
		Get
			Return Path.Combine(AppPath, "toolbar.xml")
		End Get
	End Property

	Friend Shared ReadOnly Property AppPreferencesFile As String
		Get
			Return Path.Combine(AppDataFolder, "preferences.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property AppPrefixFile As String
		Get
			Return Path.Combine(AppDataFolder, "prefixes.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property AppDefaultInstancesFile As String
		Get
			Return Path.Combine(AppDataFolder, "defaultinstances.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property AppVariableNamesFile As String
		Get
			Return Path.Combine(AppDataFolder, "variablenames.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property LocalVersionFile As String
		Get
			Return Path.Combine(AppDataFolder, "version.txt")
		End Get
	End Property

	''' <summary>
	''' The update site is the UpdateSite setting; a relative one lies below AppPath.
	''' </summary>
	Friend Shared ReadOnly Property WebVersionFile As String
		Get
			Return UpdateSiteFile("version.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property WebVbaCodeZipFile As String
		Get
			Return UpdateSiteFile("vb6code.zip")
		End Get
	End Property

	Private Shared Function UpdateSiteFile(fileName As String) As String
		Return New Uri(New Uri(AppPath & Path.DirectorySeparatorChar), My.Settings.UpdateSite & fileName).AbsoluteUri
	End Function

	Friend Shared ReadOnly Property TraceFile As String
		Get
			Return Path.Combine(AppDataFolder, "trace.xml")
		End Get
	End Property

	''' <summary>
	''' Tracing is on while this file exists.
	''' </summary>
	Friend Shared ReadOnly Property TraceFileFlag As String
		Get
			Return Path.Combine(AppDataFolder, "trace.flag")
		End Get
	End Property

	Friend Shared ReadOnly Property DiagFile As String
		Get
			Return Path.Combine(AppDataFolder, "diag.txt")
		End Get
	End Property

	Friend Shared ReadOnly Property IsTraceMode As Boolean
		Get
			' The check runs on every read, so creating or deleting the flag file switches tracing
			' without a restart.
			Return File.Exists(TraceFileFlag)
		End Get
	End Property

	''' <summary>
	''' Diagnostics are on while diag.flag lies beside the diagnostics file.
	''' </summary>
	Friend Shared ReadOnly Property IsDiagMode As Boolean
		Get
			Return File.Exists(Path.Combine(AppDataFolder, "diag.flag"))
		End Get
	End Property
End Class

Public Class Preferences

	''' <summary>
	''' Shared and mutable. Initialize replaces it wholesale, and keys use the dictionary's default
	''' case-sensitive comparison.
	''' </summary>
	Friend Shared preferenceTable As New Dictionary(Of String, String)

	Friend Const ExplicitArguments As String = "ExplicitArguments"
	Friend Const DeclareVariables As String = "DeclareVariables"
	Friend Const UseDefaultInstanceWithSet As String = "UseDefaultInstanceWithSet"
	Friend Const VariablesSeparateLines As String = "VariablesSeparateLines"
	Friend Const UseShortSyntaxForItemInCollection As String = "UseShortSyntaxForItemInCollection"
	Friend Const AddFragmentTitle As String = "AddFragmentTitle"
	Friend Const IncludeOptionalArgumentsDefaults As String = "IncludeOptionalArgumentsDefaults"

	Friend Const ShowCodeExplorer As String = "ShowCodeExplorer"
	Friend Const ShowTooltipOnMouseHover As String = "ShowTooltipOnMouseHover"

	Friend Shared Sub SetPreference(preferenceName As String, preferenceValue As String)
		' The file is written only when a value is added or actually changed, so setting the same
		' value again causes no disk write.
		If preferenceTable.ContainsKey(preferenceName) = True Then
			'  check if the value has changed
			If preferenceTable(preferenceName) <> preferenceValue Then
				preferenceTable(preferenceName) = preferenceValue
				SaveChanges()
			End If
		Else
			' no such setting, add it
			preferenceTable.Add(preferenceName, preferenceValue)
			SaveChanges()
		End If

		If preferenceName = ShowCodeExplorer Then
			' Runs even when the value is unchanged. Only the exact string "-1" shows the window;
			' any other value hides it.
			Connect.CodeExplorerToolWindow.Visible = (preferenceValue = "-1")
		End If
	End Sub

	''' <summary>
	''' Read all preferences from file
	''' </summary>
	Friend Shared Sub Initialize()
		' The table is replaced only after the file opens, so a failed open leaves the previous
		' table in place.
		Using sr As New System.IO.StreamReader(AppSettings.AppPreferencesFile())
			preferenceTable = New Dictionary(Of String, String)
			While sr.Peek() <> -1
				Dim line As String = sr.ReadLine()
				' The split is at every "=", so "A=b=c" gives three pieces and the whole line is
				' skipped.
				Dim pair() As String = line.Split(New Char() {"="c})
				If pair.Length = 2 Then
					' Keys starting with ";" are treated as comment lines.
					If pair(0).Trim().StartsWith(";") = False Then
						Try
							' Add throws on a duplicate key, and the exception is swallowed, so
							' the first occurrence of a name wins.
							preferenceTable.Add(pair(0).Trim(), pair(1).Trim())
						Catch ex As System.Exception
							' ignore
						End Try
					End If
				End If
			End While
		End Using
	End Sub

	Private Shared Sub SaveChanges()
		' The file is overwritten from the table, so comment lines and any lines skipped while
		' loading are lost on the first save.
		Using sw As StreamWriter = New StreamWriter(AppSettings.AppPreferencesFile(), False)
			For Each item As KeyValuePair(Of String, String) In preferenceTable
				sw.WriteLine(item.Key & "=" & item.Value)
			Next
			sw.Flush()
		End Using
	End Sub

	Friend Shared Function GetPreferenceValue(preferenceName As String) As String
		' A missing name and a stored empty value both come back as "".
		Dim preferenceValue As String = ""

		If Preferences.preferenceTable.ContainsKey(preferenceName) Then
			preferenceValue = Preferences.preferenceTable(preferenceName)
		End If

		Return preferenceValue
	End Function
End Class

Friend Class Argument
	Public Const OptionalWord As String = "Optional"
	Public Const ByValWord As String = "ByVal"
	Public Const ByRefWord As String = "ByRef"
	Public Const ParamArrayWord As String = "ParamArray"

	Friend Property Name As String = String.Empty
	Friend Property Type As String = String.Empty
	Friend Property IsByVal As Boolean = False
	Friend Property IsArray As Boolean = False
	Friend Property IsParamArray As Boolean = False
	Friend Property IsOptional As Boolean = False
	Friend Property DefaultValue As Object = Nothing
	Friend Property Definition As String = String.Empty

	Friend Sub New()
	End Sub

	Friend ReadOnly Property TypeX As String
		Get
			' Array arguments get an "arr" prefix, e.g. "arrString".
			Return CStr(IIf(IsArray, "arr" & Type, Type))
		End Get
	End Property

	''' <summary>
	''' Parts are stripped from the front in order: Optional, ByVal or ByRef, ParamArray, name,
	''' "()", type, default. For example, "Optional ByVal x As Long = 5" gives IsOptional, IsByVal,
	''' Name "x", Type "Long" and DefaultValue "5".
	''' </summary>
	Friend Sub New(argumentString As String)
		Try
			If Not String.IsNullOrEmpty(argumentString) AndAlso argumentString.Trim().Length > 0 Then
				Definition = argumentString

				' StartsWith is case-sensitive, and Substring(length + 1) assumes exactly one
				' space follows the keyword.
				If argumentString.StartsWith(OptionalWord) Then
					IsOptional = True
					argumentString = argumentString.Substring(OptionalWord.Length + 1)
				End If

				' ByRef is only stripped; IsByVal stays False.
				If argumentString.StartsWith(ByValWord) Then
					IsByVal = True
					argumentString = argumentString.Substring(ByValWord.Length + 1)
				ElseIf argumentString.StartsWith(ByRefWord) Then
					argumentString = argumentString.Substring(ByRefWord.Length + 1)
				End If

				If argumentString.StartsWith(ParamArrayWord) Then
					IsParamArray = True
					argumentString = argumentString.Substring(ParamArrayWord.Length + 1)
				End If

				' The first run of word characters is the name. Matches(...)(0) throws when there
				' is none, and the Catch below reports it.
				Name = Regex.Matches(argumentString, "\w+")(0).Value
				argumentString = argumentString.Substring(Name.Length)


				' "(" right after the name marks an array, and everything up to the first ")" is
				' dropped, so "a() As String" leaves " As String".
				If Not String.IsNullOrEmpty(argumentString) AndAlso argumentString.StartsWith("(") Then
					IsArray = True
					argumentString = argumentString.Substring(argumentString.IndexOf(")") + 1)
				End If

				If Not String.IsNullOrEmpty(argumentString) Then
					' The lookbehind needs " As " with a space on each side; the type is the
					' following run of non-space characters.
					Dim regTypes As New Regex("(?<= As )\S+")
					Dim matches As MatchCollection = regTypes.Matches(argumentString)
					If matches.Count > 0 Then
						Type = matches(0).Value
						argumentString = argumentString.Substring(argumentString.IndexOf(Type) + Type.Length)
					End If
				End If

				' A default is taken only for Optional arguments. It stays a trimmed String stored
				' in the Object property, and it remains Nothing when no "=" follows.
				If IsOptional AndAlso Not String.IsNullOrEmpty(argumentString) AndAlso argumentString.Contains("=") Then
					' Everything after the first "=" is taken, so an "=" inside the value stays.
					DefaultValue = argumentString.Split(New [Char]() {"="c}, 2)(1).Trim()
				End If

			End If
		Catch ex As Exception
			' Fields assigned before the failure keep their values, so a partly filled object
			' still results.
			Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
		End Try
	End Sub
End Class


Class Constant
	Friend Property Name As String = String.Empty
	Friend Property Type As String = String.Empty
	Friend Property Value As String = String.Empty
	Friend Property Definition As String = String.Empty
	Friend Property Line As Integer = -1

	Friend Sub New()
	End Sub

	''' <param name="constantString">The definition of the constant</param>
	Friend Sub New(constantString As String, lineNumber As Integer)
		Try
			Definition = constantString
			Line = lineNumber

			' The first word becomes the name, so the text must start at the name without "Const".
			' For example, "MAX As Integer = 10" gives Name "MAX", the remainder " As Integer =
			' 10", Type "Integer" and Value "10".
			Name = System.Text.RegularExpressions.Regex.Match(constantString, "\w+").Value

			' Not trimmed: the type pattern needs the space before "As".
			constantString = constantString.Substring(Name.Length)
			Dim regTypes As New System.Text.RegularExpressions.Regex("(?<= As )\S+")
			Dim matches As System.Text.RegularExpressions.MatchCollection = regTypes.Matches(constantString)
			If matches.Count > 0 Then
				' Type stays empty when there is no " As ".
				Type = matches(0).Value
			End If

			' Split at the first "=" only, so an "=" inside the value stays. If there is no "=",
			' index 1 throws and the error is reported.
			Value = constantString.Split(New [Char]() {"="c}, 2)(1).Trim()
		Catch ex As Exception
			Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
		End Try
	End Sub
End Class

Public Class Label
	Friend Property Name As String
	Friend Property HasReturn As Boolean
	Friend Property Definition As String = String.Empty
	Friend Property Line As Integer = -1

	Friend Sub New()
	End Sub

	Friend Sub New(labelString As String, lineNumber As Integer)
		Definition = labelString
		Line = lineNumber
		' The whole given text becomes the name unchanged, and HasReturn is left at False.
		Me.Name = labelString
	End Sub
End Class
