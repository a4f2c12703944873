Option Strict On
Option Explicit On

Imports System.Xml.Linq

''' <summary>
''' Popup listing project procedures as call commands. Its children are built by ParseProject, not
''' read from XML.
''' </summary>
Public Class CommandBarPopupProject : Inherits CommandBarPopup
    Private procedures As New Generic.List(Of XElement)
    Private _listedModule As VBIDE.VBComponent = Nothing

    Public Overrides Sub Parse(element As XElement, Optional withControls As Boolean = True)

        ' Only the first instance parses and registers itself. While CurrentProjectPopup is set,
        ' later instances skip even the base parse.
        If element IsNot Nothing AndAlso AppToolbar.CurrentProjectPopup Is Nothing Then

            MyBase.Parse(element, False)   'dont parse the child controls

            AppToolbar.CurrentProjectPopup = Me   'so can change the tag as needed when changing tabs

            'set to current project
            Me.ReflectedObject = roReflectedObject.roCurrentProject

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the procedure list. After a project change or a switch of the active module every
    ''' control is removed and rebuilt. Otherwise only the active-module entries are replaced.
    ''' </summary>
    Public Sub ParseProject()


        If AppToolbar.CurrentProject IsNot Nothing Then

            ' The public entries leave out the active module's procedures, so another active
            ' module rebuilds them as a project change does.
            Dim rebuild As Boolean = VB6Project.Changed OrElse (Connect.CurrentVBE.ActiveCodePane IsNot Nothing AndAlso Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent IsNot _listedModule)

            'add the controls to the menu
            If rebuild Then 'only parse the project if there has been a change
                'remove the old ones
                If Me.Controls IsNot Nothing AndAlso Me.Controls.Count > 0 Then

                    Try

                        ' Leaves early on termination, keeping the remaining controls.
                        While Me.Controls.Count > 0
                            If AppToolbar.Terminated Then Exit Sub

                            SyncLock Me.Controls(0)
                                Me.Controls(0).Dispose()
                                Me.Controls.Remove(Me.Controls(0))
                            End SyncLock
                        End While
                    Catch ex As Exception
                        'possible exception if a control was removed by another thread
                    End Try


                    Me.Controls = New Generic.List(Of CommandBarControl)
                End If

                Me.MenuItem.DropDownItems.Clear()

            Else

                'remove the ones not needing repeating
                If Me.Controls IsNot Nothing AndAlso Me.Controls.Count > 0 Then
                    ' Relies on active-module entries sitting at the front, because they are
                    ' inserted at index 0. The loop stops at the first other entry.
                    Do While Me.Controls(0).IsInActiveModule
                        'Exit the application loop if the handlers have been terminated
                        If AppToolbar.Terminated Then Exit Sub

                        Me.MenuItem.DropDownItems.Remove(Me.Controls(0).MenuItem)
                        Me.Controls(0).Dispose()
                        Me.Controls.Remove(Me.Controls(0))
                        ' Needed because Controls(0) on an empty list would throw.
                        If Me.Controls.Count = 0 Then Exit Do
                    Loop
                End If


            End If


            'add controls based on module contents
            Dim procedures As New Generic.List(Of Procedure)
            If Connect.CurrentVBE.ActiveCodePane IsNot Nothing Then

                Dim [module] As VBIDE.VBComponent = Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent
                _listedModule = [module]

                ' Sorted descending because each entry is inserted at index 0, which reverses the
                ' order. For example Zeta then Alpha ends as Alpha, Zeta.
                If [module] IsNot Nothing Then procedures = (New VB6Module([module])).Procedures.OrderByDescending(Function(x) x.Name).ToList

                ParseProcedures(procedures, True)
            End If

            'add all public procedures not defined in the current module
            If rebuild Then

                Try

                    ' Locked while the shared list is enumerated.
                    SyncLock AppToolbar.ProjectPublicProcedures
                        ParseProcedures(AppToolbar.ProjectPublicProcedures.Where(Function(p) Not procedures.Any(Function(a) a.Name = p.Name)).ToList)
                    End SyncLock

                Catch ex As Exception
                    Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
                End Try

            End If

            ' Cleared only after both passes. Until the project changes again, later calls refresh
            ' just the active-module entries.
            VB6Project.Changed = False

        End If
    End Sub


    Private Sub ParseProcedures(procedures As Generic.List(Of Procedure), Optional inActiveModule As Boolean = False)
        ' iCount counts only vbext_pk_Proc procedures, so the separator goes on the first one
        ' listed.
        Dim iCount As Integer = 0   'used to only add separator for first item
        Dim controlElement As XElement
        Dim callProcedureElement As XElement
        Dim argumentsElement As XElement
        Dim cbcontrol As CommandBarControl
        Dim order As Integer

        For Each proc As Procedure In procedures

            If AppToolbar.Terminated Then Exit Sub

            If proc.ProcKind = VBIDE.vbext_ProcKind.vbext_pk_Proc Then
                'add the popup command
                'add the control element
                controlElement = New XElement(CommandBarButtonTypeName _
                                              , New XAttribute("Caption", proc.Name), New XAttribute("Style", "2"))

                'only add the separator for the first item in the modules
                If iCount = 0 AndAlso Not inActiveModule Then
                    ' A separator appears only before the first public-procedure entry, dividing
                    ' that list from the active-module entries. Active-module entries never get
                    ' one.
                    controlElement.Add(New XAttribute("BeginGroup", "True"))
                Else
                    controlElement.Add(New XAttribute("BeginGroup", "False"))
                End If

                iCount += 1   'increment counter

                'add the CallProcedure element
                callProcedureElement = New XElement("CallProcedure" _
                                                     , New XAttribute("Name", proc.Name) _
                                                     , New XAttribute("Source", "Project") _
                                                     , New XAttribute("Kind", proc.KindName) _
                                                     , New XAttribute("ReturnType", proc.ReturnType))

                argumentsElement = New XElement("Arguments")   'collection of arguments of the procedure
                For Each a As Argument In proc.Arguments
                    If AppToolbar.Terminated Then Exit Sub
                    ' Arguments with an empty name are skipped.
                    If a.Name.Length > 0 Then
                        argumentsElement.Add(Helper.CreateArgumentElement(a))
                    End If
                Next

                callProcedureElement.Add(argumentsElement)   'add the argument collection to the CallProcedure element
                controlElement.Add(callProcedureElement)   'add the CallProcedure element to the control element
                'add the controls to the menu
                order = -1
                If inActiveModule Then order = 0

                cbcontrol = New CommandBarControl(controlElement, Me, order)   'create a new commandbarcontrol
                cbcontrol.IsInActiveModule = inActiveModule

                ' If Controls is Nothing, the control just created is not kept and the loop stops.
                If Me.Controls Is Nothing Then Exit Sub

                If order = 0 Then
                    Me.Controls.Insert(order, cbcontrol)
                Else
                    Me.Controls.Add(cbcontrol)
                End If

            End If

        Next
    End Sub

End Class
