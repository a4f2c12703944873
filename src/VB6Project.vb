''' <summary>
''' Snapshot of the active project's standard modules. Name holds the build file name, which tells a
''' refresh of the same project from a switch to another one.
''' </summary>
Public Class VB6Project
 Inherits System.Object

#Region "Constructors"
    ''' <summary>
    ''' Create a new instance of the class
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
        Me.Name = String.Empty
        Me.Modules = New List(Of VB6Module)

        ' Busy is shared by all instances and only marks that the module list is being read.
        Busy = True
        If Connect.CurrentVBE.ActiveVBProject IsNot Nothing Then
            Me.Name = Connect.CurrentVBE.ActiveVBProject.BuildFileName
            GetModules()
        End If
        Busy = False
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Refresh modules and procedure of the project
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Refresh()
        Busy = True
        If Connect.CurrentVBE.ActiveVBProject IsNot Nothing Then
            Dim activeProject As VBIDE.VBProject = Connect.CurrentVBE.ActiveVBProject
            ' The same build file name means an incremental update. Any other name rebuilds the
            ' whole list.
            If activeProject.BuildFileName = Me.Name Then 'refresh
                SyncLock Modules
                    ' Runs backwards because items are removed inside the loop, and that keeps the
                    ' remaining indexes valid.
                    For index As Integer = Modules.Count - 1 To 0 Step -1
                        Dim projectModule As VB6Module = Modules(index)
                        Dim component As VBIDE.VBComponent = Nothing
                        Try
                            ' Item throws when no component has that name. The empty catch leaves
                            ' component as Nothing, so the module counts as removed.
                            component = activeProject.VBComponents.Item(projectModule.Name)
                        Catch ex As Exception

                        End Try
                        If component Is Nothing Then
                            Modules.Remove(projectModule)
                            Changed = True
                        ElseIf CObj(component).Saved = False Then
                            projectModule.GetProcedures(component.CodeModule)
                            Changed = True
                        End If
                    Next
                    ' Second pass adds standard modules not yet in the list, matched by name.
                    For Each component As VBIDE.VBComponent In activeProject.VBComponents
                        If component.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
                            Dim componentName As String = component.Name
                            If Modules.Any(Function(TempModule As VB6Module) TempModule.Name = componentName) = False Then
                                Dim projectModule As New VB6Module(component)
                                Me.Modules.Add(projectModule)
                                Changed = True
                            End If
                        End If
                    Next
                End SyncLock
            Else 'new project
                Me.Name = Connect.CurrentVBE.ActiveVBProject.BuildFileName
                SyncLock Modules
                    GetModules()
                End SyncLock
                Changed = True
            End If
        Else
            ' With no active project the name and modules are emptied and the list is flagged as
            ' changed. The list is emptied in place, so it stays the object that others lock.
            Me.Name = String.Empty
            SyncLock Modules
                Modules.Clear()
            End SyncLock
            Changed = True
        End If

        Busy = False
    End Sub

    ''' <summary>
    ''' Gets the modules of the project.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub GetModules()
        ' Requires an active project, because ActiveVBProject is used without a Nothing check.
        ' The list is emptied in place, so it stays the object that Refresh locks.
        Me.Modules.Clear()
        For Each component As VBIDE.VBComponent In Connect.CurrentVBE.ActiveVBProject.VBComponents
            If component.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
                Dim projectModule As New VB6Module(component)
                Me.Modules.Add(projectModule)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clones the project
    ''' </summary>
    ''' <returns>The clone.</returns>
    ''' <remarks></remarks>
    Public Function Clone() As VB6Project
        ' This is a shallow copy, so the clone shares the same Modules list and module objects.
        ' Busy and Changed are shared and not copied.
        Return DirectCast(Me.MemberwiseClone, VB6Project)
    End Function

    ''' <summary>
    ''' Clears the project.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Terminate()
        If Modules IsNot Nothing Then
            Modules = Nothing
        End If
    End Sub
#End Region

#Region "Properties"
    Friend Property Name() As String

    Friend Property Modules As List(Of VB6Module)

    Friend Shared Property Busy As Boolean = False

    ''' <summary>
    ''' This class only ever sets Changed to True.
    ''' </summary>
    Friend Shared Property Changed As Boolean = False

#End Region

End Class
