' Holds the state of the active code pane in module-level properties and rebuilds it on every
' Refresh. Refresh picks the active pane only when the VBE's active window is a code window. It
' stores that pane, copies the whole module text and the selection into CurrentModule, derives
' CursorState, and then initialises the other context parts in a fixed order. CurrentCodeModule,
' InNormalModule and InClassModule are all read through the stored pane. HasCurrentModule is
' cleared at the start of each Refresh and worked out again on its next read from
' CurrentModule.Text.
Namespace CodeContext
''' <summary>
''' Provides context information for the next line of code to be inserted.
''' </summary>
''' <remarks></remarks>
Module CodeContext
#Region " Const "

	''' <summary>
	''' Rule names are kept as string constants, and most values repeat the constant's name without
	''' the Rule prefix.
	''' </summary>
	Friend Const RuleNotAllowPublicInClassModule As String = "NotAllowPublicInClassModule"

	Friend Const RuleAllowScopeDeclaration As String = "AllowScopeDeclaration"
	Friend Const RuleCurrentLineIsEmpty As String = "CurrentLineIsEmpty"
	Friend Const RuleCurrentLineIsInProcedure As String = "CurrentLineIsInProcedure"
	Friend Const RuleCurrentLineIsComment As String = "CurrentLineIsComment"
	Friend Const RuleCursorState As String = "CursorState"
	Friend Const RuleCurrentLineIsNewLine As String = "CurrentLineIsNewLine"
	Friend Const RuleCurrentLineIsVariableDeclarationLine As String = "CurrentLineIsVariableDeclarationLine"
	Friend Const RuleCursorPositionInProcedureDeclaration As String = "CursorPositionInProcedureDeclaration"
	Friend Const RuleHasLastPositionInMenu As String = "HasLastPositionInMenu"
	Friend Const RuleHasCurrentModule As String = "HasCurrentModule"
	Friend Const RuleCursorPositionInModule As String = "CursorPositionInModule"
	Friend Const RuleCursorPositionInModuleDeclarationSection As String = "CursorPositionInModuleDeclarationSection"
	Friend Const RuleCursorPositionInProcedure As String = "CursorPositionInProcedure"
	Friend Const RuleCursorPositionInProcedureLine As String = "CursorPositionInProcedureLine"
	Friend Const RulePreference As String = "Preference"
	Friend Const RuleAllowInsertFragment As String = "AllowInsertFragment"
	Friend Const RuleAllowInsertCodeBlock As String = "AllowInsertCodeBlock"
	Friend Const RuleAllowInsertCodeLine As String = "AllowInsertCodeLine"
	Friend Const RuleAllowInsertCollectionPatternMultiLine As String = "InsertCollectionPatternMultiLine"
	Friend Const RuleAllowInsertFor As String = "AllowInsertFor"
	Friend Const RuleAllowInsertExit As String = "AllowInsertExit"
	Friend Const RuleAllowInsertExitProc As String = "AllowInsertExitProc"
	Friend Const RuleAllowInsertExitDo As String = "AllowInsertExitDo"
	Friend Const RuleAllowInsertExitFor As String = "AllowInsertExitFor"
	Friend Const RuleAllowInsertWith As String = "AllowInsertWith"
	Friend Const RuleAllowDeclareConstant As String = "AllowDeclareConstant"
	Friend Const RuleAllowDeclareProcedure As String = "AllowDeclareProcedure"
	Friend Const RuleAllowDeclareFunction As String = "AllowDeclareFunction"
	Friend Const RuleAllowDeclareProperty As String = "AllowDeclareProperty"
	Friend Const RuleAllowDeclareVariable As String = "AllowDeclareVariable"
	Friend Const RuleAllowInsertName As String = "AllowInsertName"
	Friend Const RuleAllowInsertIfThen As String = "AllowInsertIfThen"
	Friend Const RuleAllowInsertElse As String = "AllowInsertElse"
	Friend Const RuleAllowInsertElseIf As String = "AllowInsertElseIf"
	Friend Const RuleAllowInsertGet As String = "AllowInsertGet"
	Friend Const RuleAllowInsertSet As String = "AllowInsertSet"
	Friend Const RuleAllowCallProcedure As String = "AllowCallProcedure"
	Friend Const RuleAllowCallProcedureSub As String = "AllowCallProcedureSub"
	Friend Const RuleAllowCallProcedureFunction As String = "AllowCallProcedureFunction"
	Friend Const RuleInNormalModule As String = "InNormalModule"
	Friend Const RuleInClassModule As String = "InClassModule"
	Friend Const RuleAllowArgumentsInProcedure As String = "AllowArgumentsInProcedure"
	Friend Const RuleAllowOptionalVariable As String = "AllowOptionalVariable"

#End Region

#Region " Enumerations "

	Friend Enum oaOfficeApplication
		oaExcel = 1
		oaAccess = 2
		oaWord = 3
		oaVisio = 4
		oaPowerPoint = 5
		oaPublisher = 6
		oaFrontPage = 7
		oaOutlook = 8
		oaMSProject = 9
		oaExpressionWeb = 10
		oaSharePointDesigner = 11
		oaAutoCAD = 12
	End Enum

	Friend Enum bicBuiltInClass
		bicNone = -1
		bicForm = 1
		bicReport = 2
		bicUserForm = 3
		bicThisWorkbook = 4
		bicThisDocument = 5
		bicThisOutlookSession = 6
	End Enum

	Friend Enum ptProcedureType
		ptUndefined = -1
		ptFunction = 0
		ptSub = 1
		ptProperty = 2
	End Enum

	Friend Enum cpimCursorPositionInModule
		'Identified by position of Cursor:
		'Corresponds to Code Writing Rule "AllowInsertProcedureDeclaration":
		cpimNA = 0
		'Corresponds to Code Writing Rule "AllowDeclareVariable":
		cpimModuleDeclarationSection = 1
		'Corresponds to Code Writing Rule "AllowInsertProcedure":
		cpimBetweenModuleDeclarationAndFirstProcedure = 2
		'Corresponds to Code Writing Rule "AllowInsertProcedure":
		cpimBetweenProcedures = 3
		'Corresponds to Code Writing Rule "CursorPositionInProcedure"
		cpimInsideProcedure = 4
	End Enum

	Friend Enum cpimdsCursorPositionInModuleDeclarationSection
		cpimdsNA = 0
		cpimdsModuleInsideDeclaration = 1
		cpimdsModuleBetweenDeclarations = 2
	End Enum

	Friend Enum cpipCursorPositionInProcedure
		'Identified by position of Cursor:
		'Procedure is not well formatted or not an entire procedure
		cpipNA = 0
		'Corresponds to Code Writing Rule "AllowSimpleDeclarationVariable":
		cpipInsideDeclaration = 1
		'When cursor is in body, it is interested to identify the line
		'Corresponds to Code Writing Rule "AllowInsertCodeLine":
		cpipInsideBody = 2
	End Enum

	''' <summary>
	''' Values here are not contiguous: 1, 2 and 12 are not assigned.
	''' </summary>
	Friend Enum cpiplCursorPositionInProcedureLine
		'First Group: Left Expression, then Right Expression is operated
		cpiplNA = 0
		cpiplLOperatorEqual = 3
		cpiplLROperatorRelational = 4
		cpiplLROperatorArithmetic = 5
		cpiplLROperatorConcatenation = 6
		cpiplLOperatorLike = 7
		cpiplLOperatorIs = 8
		'Second Group:
		'Expects Left Expression, then Operator then Right Expression
		cpiplLROperatorLogical = 9
		'Third Group:
		'Expects Boolean Expression
		cpiplExpectsBooleanExpression = 10
		'Fourth Group:
		'Inside procedure line other
		cpiplInsideProcedureOther = 11
		cpiplLOperatorAssign = 13
		' Fith Group
		cpiplAfterThen = 14
		' Sixth Group
		cpiplLRinArgumentPosition = 15
		' Seventh Group
		cpiplHasOnlySpaces = 16
	End Enum

	Friend Enum csCursorState
		csNotDefined = -1
		csPosition = 0
		csSelectionString = 1
		csSelectionLines = 2
	End Enum

	Friend Enum bitBits
		bit32 = 32
		bit64 = 64
	End Enum

	Friend Enum pProduct
		'Product Enum should be according to .DLL Titles
		fenrodex = 0
	End Enum

#End Region

#Region " Properties "

	''' <summary>
	''' Bits starts at 32, and no code in this module changes it.
	''' </summary>
	Friend Property Bits As bitBits = bitBits.bit32

	''' <summary>
	''' CursorState is set only by GetCursorState, and a selection that GetCursorState does not
	''' classify leaves the previous value in place.
	''' </summary>
	Friend Property CursorState As csCursorState

    Private _hasCurrentModule As Boolean = False
	''' <summary>
	''' Once True, the flag stays True until it is set again. While False, each read checks whether
	''' CurrentModule.Text is Nothing.
	''' </summary>
	Friend Property HasCurrentModule As Boolean
        Get
            If Not _hasCurrentModule Then _hasCurrentModule = (CurrentModule.Text IsNot Nothing)
            Return _hasCurrentModule
        End Get
        Set(value As Boolean)
            _hasCurrentModule = value
        End Set
    End Property

	Friend ReadOnly Property CurrentCodePane As VBIDE.CodePane
		Get
			Return _currentPane
		End Get
	End Property
	Private _currentPane As VBIDE.CodePane = Nothing

	''' <summary>
	''' Returns Nothing when no pane is stored.
	''' </summary>
	Friend ReadOnly Property CurrentCodeModule As VBIDE.CodeModule
		Get
			Dim cm As VBIDE.CodeModule = Nothing
			If _currentPane IsNot Nothing Then cm = _currentPane.CodeModule
			Return cm
		End Get
	End Property

	Friend ReadOnly Property InNormalModule As Boolean
		Get
            Return CurrentCodeModule IsNot Nothing AndAlso CurrentCodeModule.Parent.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule
		End Get
    End Property

	''' <summary>
	''' Any component type other than a standard module counts as a class module, so InNormalModule
	''' and InClassModule are both False only when there is no pane.
	''' </summary>
	Friend ReadOnly Property InClassModule As Boolean
		Get
            Return CurrentCodeModule IsNot Nothing AndAlso Not CurrentCodeModule.Parent.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule
		End Get
    End Property

	''' <summary>
	''' Compares each reference's Name with the = operator, and returns False when there is no
	''' active project or no reference matches.
	''' </summary>
	Friend Function ReferenceExists(referenceName As String) As Boolean
		If Connect.CurrentVBE.ActiveVBProject IsNot Nothing Then
            For Each reference As VBIDE.Reference In Connect.CurrentVBE.ActiveVBProject.References
                If reference.Name = referenceName Then Return True
            Next
        End If
    End Function

#End Region

#Region " Methods "

	''' <summary>
	''' ActiveCodeWindowPane returns a CodePane, so this calls the pane overload, which is given
	''' Nothing when no code window is active.
	''' </summary>
	Public Sub Refresh()
		Initialize(ActiveCodeWindowPane)
	End Sub

    ''' <summary>
    ''' Builds the context from the given text and selection instead of from a pane. _currentPane
    ''' keeps whatever pane was stored before.
    ''' </summary>
    Friend Sub Initialize(textOfModule As String, selection As CurrentModule.Selection)
        CurrentModule.Initialize(textOfModule, selection)
        Initialize()
    End Sub
    Friend Sub Initialize(activeCodePane As VBIDE.CodePane)
        InitCurrentModule(activeCodePane)
        Initialize()
    End Sub

    ''' <summary>
    ''' GetCursorState runs first and reads the selection already stored in CurrentModule.
    ''' </summary>
    Private Sub Initialize()
        GetCursorState()
        ActiveWindow.Initialize()
        SelectedLines.Initialize()
        CurrentLine.Initialize()
        SelectedString.Initialize()
        CursorPosition.Initialize()
        RuleAllow.Initialize()
        ButtonClicked.Initialize()
    End Sub

    Private Function ActiveCodeWindowPane() As VBIDE.CodePane
		' Clearing the flag makes the HasCurrentModule getter work it out again after
		' CurrentModule has been reinitialised.
		HasCurrentModule = False
        If Connect.CurrentVBE.ActiveCodePane Is Nothing Then Return Nothing
        If Connect.CurrentVBE.ActiveVBProject Is Nothing Then Return Nothing
        If Connect.CurrentVBE.ActiveWindow Is Nothing Then Return Nothing
        ' An active pane alone is not enough; the active window itself must be a code window.
        If Connect.CurrentVBE.ActiveWindow.Type <> VBIDE.vbext_WindowType.vbext_wt_CodeWindow Then Return Nothing
		Return Connect.CurrentVBE.ActiveCodePane
	End Function


	''' <summary>
	''' Example: a selection from (4,2) to (4,2) is csPosition, (4,2) to (4,9) is csSelectionString,
	''' and (4,9) to (6,1) is csSelectionLines. A start column after the end column on one line
	''' matches none of these, and then CursorState, like when there is no module, keeps its old
	''' value.
	''' </summary>
	Private Sub GetCursorState()
		If HasCurrentModule Then
            If CurrentModule.SelectedArea.StartLine = CurrentModule.SelectedArea.EndLine Then
                If CurrentModule.SelectedArea.StartColumn = CurrentModule.SelectedArea.EndColumn Then
                    CursorState = csCursorState.csPosition
                    Exit Sub
                End If
            End If
			If (CurrentModule.SelectedArea.StartLine = CurrentModule.SelectedArea.EndLine) And (CurrentModule.SelectedArea.StartColumn < CurrentModule.SelectedArea.EndColumn) Then
				CursorState = csCursorState.csSelectionString
			ElseIf CurrentModule.SelectedArea.StartLine < CurrentModule.SelectedArea.EndLine Then 
                CursorState = csCursorState.csSelectionLines
            End If
		End If
	End Sub

    ''' <summary>
    ''' Without a pane, the text stays Nothing, which leaves HasCurrentModule False, and the
    ''' selection keeps its default values.
    ''' </summary>
    Private Sub InitCurrentModule(currentPane As VBIDE.CodePane)
        Dim selection As CurrentModule.Selection
        Dim textOfModule As String = Nothing
        _currentPane = currentPane
        If currentPane IsNot Nothing Then
            currentPane.GetSelection(selection.StartLine, selection.StartColumn, selection.EndLine, selection.EndColumn)
            ' The module text is read before RefreshCodePane moves the caret.
            If currentPane.CodeModule.CountOfLines > 0 Then
                textOfModule = currentPane.CodeModule.Lines(1, currentPane.CodeModule.CountOfLines)
                RefreshCodePane(currentPane, selection)
            Else
                textOfModule = ""
            End If
        End If
        CurrentModule.Initialize(textOfModule, selection)
    End Sub

    Private Sub RefreshCodePane(activePane As VBIDE.CodePane, selection As CurrentModule.Selection)
        With selection
            If (.StartLine = .EndLine) AndAlso (.StartColumn = .EndColumn) Then
                If .StartLine > 1 Then
                    activePane.SetSelection(.StartLine - 1, 1, .StartLine - 1, 1)
                Else
                    If activePane.CodeModule.CountOfLines > 1 Then activePane.SetSelection(.StartLine + 1, 1, .StartLine + 1, 1)
                End If
                activePane.SetSelection(.StartLine, .StartColumn, .EndLine, .EndColumn)
            End If
        End With
    End Sub
#End Region

End Module
End Namespace
