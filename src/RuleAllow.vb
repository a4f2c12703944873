' Works out which insert and declare commands the add-in allows at the current editor position,
' storing each answer in a module-level Boolean property. Initialize first clears every flag. In
' the Immediate window it enables only InsertCodeLine. Otherwise it copies facts about the active
' module, the current line and the cursor from CodeContext and AppToolbar, and derives each
' permission from them. The flags keep their values until the next Initialize, so it must run
' before any caller reads them for a new position.
Imports fenrodex.CodeContext.CodeContext

Module RuleAllow
    Friend Sub Initialize()

        ' Every flag is reset first because later branches assign only some of them; without this,
        ' values from an earlier position would leak into cases such as having no module or no
        ' current line.
        HasCurrentModule = False
        HasCurrentLine = False
        HasLastPositionInMenu = False
        CurrentLineHasOnlySpaces = False
        CurrentLineIsEmpty = False
        CurrentLineIsNewLine = False
        CurrentLineIsComment = False
        CurrentLineHasSingleWord_ScopeConst = False
        CurrentLineHasSingleWord_ScopeVar = False
        CurrentLineHasSingleWord_ScopeProcedure = False
        CurrentLineIsVariableDeclarationLine = False
        CurrentLineIsConstantDeclarationLine = False
        CurrentLineIsInProcedure = False
        CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipNA
        CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimNA

        CallProcedure = False
        CallProcedureSub = False
        CallProcedureFunction = False
        DeclareProcedure = False
        DeclareProperty = False
        DeclareVariable = False
        DeclareConstant = False
        DeclareScope = False
        InsertFragment = False
        InsertCodeBlock = False
        InsertCodeLine = False
        InsertExitDo = False
        InsertExitFor = False
        InsertExitProc = False
        InsertFor = False
        InsertWith = False
        InsertGet = False
        InsertSet = False

        InNormalModule = False
        InClassModule = False
        ArgumentsInProcedure = False

        DeclareOptional = False

        ' In the Immediate window only InsertCodeLine is allowed; every other flag, including
        ' HasCurrentModule, stays False.
        If CodeContext.ActiveWindow.Type = vbext_WindowType.vbext_wt_Immediate Then
            InsertCodeLine = True
            Return
        End If

        ' This depends only on the toolbar's last popup, so it is set even when no module is
        ' active.
        HasLastPositionInMenu = AppToolbar.LastPopup IsNot Nothing

        'General rules ...
        HasCurrentModule = CodeContext.HasCurrentModule
        InClassModule = CodeContext.InClassModule
        InNormalModule = CodeContext.InNormalModule

        ' Without an active module, every line- and cursor-dependent flag keeps its reset value of
        ' False.
        If HasCurrentModule Then
            HasCurrentLine = CurrentModule.HasCurrentLine
            If HasCurrentLine Then
                CurrentLineHasOnlySpaces = CodeContext.CurrentLine.HasOnlySpaces
                CurrentLineIsEmpty = CodeContext.CurrentLine.HasOnlySpaces
                CurrentLineIsNewLine = CodeContext.CurrentLine.IsNewLine
                CurrentLineIsComment = CodeContext.CurrentLine.IsComment
                CurrentLineHasSingleWord_ScopeConst = CodeContext.CurrentLine.HasSingleWord_ScopeConst
                CurrentLineHasSingleWord_ScopeVar = CodeContext.CurrentLine.HasSingleWord_ScopeVar
                CurrentLineHasSingleWord_ScopeProcedure = CodeContext.CurrentLine.HasSingleWord_ScopeProcedure
                CurrentLineIsVariableDeclarationLine = CodeContext.CurrentLine.IsVariableDeclarationLine
                CurrentLineIsConstantDeclarationLine = CodeContext.CurrentLine.IsConstantDeclarationLine
                ' Being inside a procedure is judged from the line's position in the module, not
                ' from the cursor's position within the procedure.
                CurrentLineIsInProcedure = (CodeContext.CurrentLine.PositionInModule = cpimCursorPositionInModule.cpimInsideProcedure)

                CursorPositionInProcedure = CodeContext.CursorPosition.CursorPositionInProcedure
                Dim CursorPositionInProcedureLine As cpiplCursorPositionInProcedureLine = CodeContext.CursorPosition.CursorPositionInProcedureLine


                CursorPositionInModule = CodeContext.CurrentLine.PositionInModule

                ' Not (Not A OrElse B) equals A AndAlso Not B: a scope keyword is offered only on
                ' a blank line outside any procedure.
                DeclareScope = Not (Not CurrentLineHasOnlySpaces OrElse CurrentLineIsInProcedure)

                ' A constant is allowed on an existing Const line, or on a new line or a lone
                ' scope word in the declaration section, between the declarations and the first
                ' procedure, or inside a procedure.
                DeclareConstant = (CurrentLineIsConstantDeclarationLine OrElse
                                   ((CurrentLineIsNewLine OrElse CurrentLineHasSingleWord_ScopeConst) AndAlso
                                    (CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimModuleDeclarationSection OrElse
                                     CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure OrElse
                                     CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimInsideProcedure))
                )

                ' Same rule as for constants, plus anywhere the cursor is inside a procedure's
                ' declaration part.
                DeclareVariable = (CurrentLineIsVariableDeclarationLine OrElse
                                   CursorPositionInProcedure = cpipCursorPositionInProcedure.cpipInsideDeclaration OrElse
                                   ((CurrentLineIsNewLine OrElse CurrentLineHasSingleWord_ScopeVar) AndAlso
                                    (CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimModuleDeclarationSection OrElse
                                     CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure OrElse
                                     CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimInsideProcedure))
                )

                ' A procedure may be inserted only on a blank line or a lone scope word, either
                ' between procedures, before the first procedure, or in the declaration section
                ' when the cursor is at its last line.
                DeclareProcedure = ((CurrentLineHasOnlySpaces OrElse CurrentLineHasSingleWord_ScopeProcedure) AndAlso
                                    (CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimBetweenProcedures OrElse
                                     CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure OrElse
                                     (CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimModuleDeclarationSection AndAlso CodeContext.CurrentLine.CursorPositionLastModuleDeclarationLine)
                                    )
                )
                ' Properties follow exactly the procedure rule.
                DeclareProperty = DeclareProcedure

                ' Any cursor position in a procedure body allows calling a function or inserting a
                ' Get.
                CallProcedureFunction = (CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipInsideBody)
                InsertGet = CallProcedureFunction
                ' A Sub call is allowed on a new line in a body, or whenever a previous menu click
                ' recorded a called procedure, regardless of where the cursor is.
                CallProcedureSub = (((CurrentLineIsNewLine AndAlso
                                      CursorPositionInProcedure = cpipCursorPositionInProcedure.cpipInsideBody) OrElse
                                     AppToolbar.LastMenuClickCalledProcedure IsNot Nothing
                                    ))
                CallProcedure = CallProcedureSub

                InsertSet = (CurrentLineIsNewLine And CursorPositionInProcedure = cpipCursorPositionInProcedure.cpipInsideBody)
                ' Within this branch a fragment can always be inserted.
                InsertFragment = HasCurrentModule

                ' Block constructs (With, For) need a blank line in a body, while single lines
                ' (Exit Do, Exit For, Exit Proc) only need the cursor in a body.
                InsertCodeBlock = (CurrentLineHasOnlySpaces And CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipInsideBody)

                InsertCodeLine = (CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipInsideBody)
                InsertExitDo = InsertCodeLine
                InsertExitFor = InsertCodeLine
                InsertExitProc = InsertCodeLine
                InsertWith = InsertCodeBlock
                InsertFor = InsertCodeBlock

                ' Argument help applies only after a recorded procedure call whose name appears in
                ' the current line text (a case-sensitive substring match), inside a body and not
                ' on a new line.
                ArgumentsInProcedure = ((AppToolbar.LastMenuClickCalledProcedure IsNot Nothing AndAlso
                                         Not CurrentLineIsNewLine AndAlso
                                         CursorPositionInProcedure = CodeContext.cpipCursorPositionInProcedure.cpipInsideBody AndAlso
                                         CodeContext.CurrentLine.Text.Contains(AppToolbar.LastMenuClickCalledProcedure.Name)
                                        ))

                ' Optional is offered only within a procedure's declaration part, on a line that
                ' already has content.
                DeclareOptional = (Not CurrentLineIsNewLine AndAlso CursorPositionInProcedure = cpipCursorPositionInProcedure.cpipInsideDeclaration)

            Else
                ' Without a current line, only the comment flag is derived, and only from a
                ' selection.
                If CurrentModule.HasSelectedLines Then
                    'Only if it has selected lines we will have a current line (the selection)
                    CurrentLineIsComment = CodeContext.SelectedLines.HasCommentLine
                End If
            End If


        End If
    End Sub

#Region "Rules for which procedure to allow"
    ''' <summary>
    ''' These properties are assigned in Initialize; readers see the snapshot from its last run.
    ''' </summary>
    Friend Property HasCurrentModule As Boolean    'No Module active
    Friend Property HasCurrentLine As Boolean    'No Current line in active module (not decided possible to do something)
    Friend Property HasLastPositionInMenu As Boolean    'No Last good position

    Friend Property CurrentLineHasOnlySpaces As Boolean
    Friend Property CurrentLineIsEmpty As Boolean
    Friend Property CurrentLineIsNewLine As Boolean
    Friend Property CurrentLineIsComment As Boolean

    Friend Property CurrentLineHasSingleWord_ScopeConst As Boolean
    Friend Property CurrentLineHasSingleWord_ScopeVar As Boolean
    Friend Property CurrentLineHasSingleWord_ScopeProcedure As Boolean

    Friend Property CurrentLineIsVariableDeclarationLine As Boolean
    Friend Property CurrentLineIsInProcedure As Boolean
    Friend Property CurrentLineIsConstantDeclarationLine As Boolean

    ''' <summary>
    ''' Both positions hold their NA value after a reset and whenever there is no current line.
    ''' </summary>
    Friend Property CursorPositionInProcedure As CodeContext.cpipCursorPositionInProcedure
    Friend Property CursorPositionInModule As CodeContext.cpimCursorPositionInModule

    Friend Property CallProcedure As Boolean
    Friend Property CallProcedureSub As Boolean
    Friend Property CallProcedureFunction As Boolean
    Friend Property DeclareProcedure As Boolean
    Friend Property DeclareProperty As Boolean
    Friend Property DeclareVariable As Boolean
    Friend Property DeclareConstant As Boolean
    Friend Property DeclareScope As Boolean
    Friend Property InsertFragment As Boolean
    Friend Property InsertCodeBlock As Boolean
    Friend Property InsertCodeLine As Boolean
    Friend Property InsertExitDo As Boolean
    Friend Property InsertExitFor As Boolean
    Friend Property InsertExitProc As Boolean
    Friend Property InsertFor As Boolean
    Friend Property InsertWith As Boolean
    Friend Property InsertGet As Boolean
    Friend Property InsertSet As Boolean

    Friend Property InNormalModule As Boolean
    Friend Property InClassModule As Boolean

    Friend Property ArgumentsInProcedure As Boolean
    Friend Property DeclareOptional As Boolean


#End Region

End Module
