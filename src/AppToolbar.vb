' Keeps the add-in's toolbar and a background snapshot of the active VB6 project up to date. The
' constructor reads the toolbar XML and builds the CommandBar from it. It then starts two timers:
' a 500 ms one that notes when the active code module changes, and a project watcher that starts a
' BackgroundWorker. That worker refreshes a shared VB6Project helper, publishes it through
' CurrentProject and rebuilds the sorted list of public procedures. The shared flags Terminated
' and Busy and the worker counter tie the ticks, the worker and Terminate together, and Terminate
' must run last to stop them all.
Imports System.Timers
Imports stdole
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Linq
Imports System.Text
Imports System.Threading
Imports VBIDE

Public Class AppToolbar

    Friend Shared ToolbarName As String = "Code VB6"
    Friend Shared CodeExplorerMenuItem As ToolStripMenuItem = Nothing
    Friend Shared ToolTipsIndexes As Dictionary(Of String, Dictionary(Of String, Integer)) = Nothing
    Friend Shared ActionButton As Office.CommandBarButton = Nothing
    Friend Shared Menu As CommandBarButtonMenu = Nothing
    ''' <summary>
    ''' Counts refresh workers started but not yet completed. It is raised before RunWorkerAsync and
    ''' lowered in the completion handler, and Terminate waits for it to reach zero.
    ''' </summary>
    Friend Shared BackgroundWorkersCounter As Integer = 0
    Friend Shared TraceDocument As XDocument = Nothing

    Private _commandbar As CommandBar = Nothing
    Private WithEvents _timer As New System.Timers.Timer
    ''' <summary>
    ''' Shared and recreated in each constructor; its interval moves between 100, 1000 and 5000 ms
    ''' as refreshes start and finish.
    ''' </summary>
    Private Shared WithEvents _projectWatcher As New System.Timers.Timer
    ''' <summary>
    ''' The working VB6Project, which is refreshed only inside the worker; readers get
    ''' _currentProject, which is reassigned from this helper's Clone after each refresh.
    ''' </summary>
    Private Shared _currentProjectHelper As VB6Project = Nothing
    Private Shared _currentProject As VB6Project = Nothing
    Private Shared _bwRefreshCurrentProjectInfo As BackgroundWorker = Nothing
    Private _activeModule As VBIDE.VBComponent = Nothing
    ''' <summary>
    ''' Set by the 500 ms timer when the active module changes, and read by the worker to decide
    ''' whether the helper needs a Refresh.
    ''' </summary>
    Private _activeModuleReplaced As Boolean = False
    ''' <summary>
    ''' The worker replaces this whole list at once instead of editing it in place.
    ''' </summary>
    Private Shared _projectPublicProcedures As New List(Of Procedure)

    Friend Shared CurrentProjectPopup As CommandBarPopupProject = Nothing
    Friend Shared Terminated As Boolean = False
    Friend Shared LastPopup As CommandBarPopup = Nothing
    Friend Shared Busy As Boolean = False
    Friend Shared SelectedMenuItem As ToolStripMenuItem = Nothing
    Friend Shared MenuOpened As Boolean = False
    Friend Shared LastMenuClickCalledProcedure As Procedure = Nothing

    Friend Sub New()
        ' Without the toolbar file nothing is started and only a warning is shown.
        If File.Exists(AppSettings.AppToolbarFile) = True Then
            Terminated = False
            Busy = False

            'Start the project watcher.
            'This will look periodically if the current VBI Project is changed.
            'If so, it will regather the appropriate project info in the background
            _projectWatcher = New System.Timers.Timer
            ' A short first interval makes the first refresh start about 100 ms after load;
            ' ProjectWatcher_Elapsed then raises it.
            _projectWatcher.Interval = 100 'milliseconds
            AddHandler _projectWatcher.Elapsed, AddressOf ProjectWatcher_Elapsed
            _projectWatcher.Start()

            ' Records the module open at load, so the first timer tick does not count it as a
            ' switch.
            If Connect.CurrentVBE.ActiveCodePane IsNot Nothing Then
                _activeModule = Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent
            End If

            Try
                Using reader As New StreamReader(AppSettings.AppToolbarFile(), System.Text.Encoding.UTF8)
                    Parse(reader.ReadToEnd)
                End Using
            Catch ex As Exception
                MessageBox.Show("The file could not be read:" & vbCrLf & ex.Message, AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            _timer.Interval = 500 'milliseconds
            AddHandler _timer.Elapsed, AddressOf Timer_Elapsed
            _timer.Start()
        Else
            MessageBox.Show("Required file '" & AppSettings.AppToolbarFile & "' is missing." & vbCrLf & "Please reinstall Code VB6", AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Friend Shared ReadOnly Property CurrentProject As VB6Project
        Get
            Return _currentProject
        End Get
    End Property

    Friend Shared ReadOnly Property ProjectPublicProcedures As List(Of Procedure)
        Get
            Return _projectPublicProcedures
        End Get
    End Property

    Private Sub Parse(ByVal xmlContent As String)
        Dim xdoc As XDocument = Nothing
        Try
            xdoc = XDocument.Parse(xmlContent)
        Catch ex As Exception
            MessageBox.Show("Error in xml file:" & vbCrLf & ex.Message, AppSettings.AppProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        If File.Exists(AppSettings.TraceFileFlag) Then
            TraceDocument = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"))
        End If

        Try
            'NOTE: We only support Commandbar here
            _commandbar = New CommandBar(xdoc.Root)
        Catch ex As Exception
            ' Any failure here leaves _commandbar Nothing, which makes Timer_Elapsed skip module
            ' tracking.
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

    End Sub


#Region "Events"

    ''' <summary>
    ''' Runs on a timer thread and only detects module switches; the refresh itself is left to the
    ''' watcher's worker.
    ''' </summary>
    Private Sub Timer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        If Terminated Then
            Exit Sub
        End If

        'First check if we are not already in the middle of a refresh
        If Busy Then
            Exit Sub
        End If

        Busy = True

        If AppSettings.IsDiagMode Then Helper.WriteDiagText("Start AppToolbar.Timer_Elapsed", True)

        If _commandbar IsNot Nothing Then
            Try
                If Connect.CurrentVBE.ActiveCodePane IsNot Nothing Then
                    ' This is a reference comparison, so any pane showing a different VBComponent
                    ' marks the module as replaced, and switching back to an earlier one counts
                    ' too.
                    If _activeModule IsNot Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent Then
                        _activeModuleReplaced = True
                        _activeModule = Connect.CurrentVBE.ActiveCodePane.CodeModule.Parent
                    End If
                Else
                    ' With no code pane open the module is cleared without setting the flag, so
                    ' whichever pane opens next counts as a switch.
                    _activeModule = Nothing
                End If
            Catch ex As Exception

            End Try
        End If

        If AppSettings.IsDiagMode Then Helper.WriteDiagText("End AppToolbar.Timer_Elapsed", True)

        Busy = False
    End Sub

    ''' <summary>
    ''' Starts at most one worker at a time. A new one is created only after the previous one has
    ''' been cleared by its completion handler and while VB6Project is not busy.
    ''' </summary>
    Private Sub ProjectWatcher_Elapsed()
        If Terminated Then
            Exit Sub
        End If

        If VB6Project.Busy = False AndAlso _bwRefreshCurrentProjectInfo Is Nothing Then
            _bwRefreshCurrentProjectInfo = New BackgroundWorker
            _bwRefreshCurrentProjectInfo.WorkerSupportsCancellation = True
            AddHandler _bwRefreshCurrentProjectInfo.DoWork, AddressOf RefreshCurrentProjectInfo_DoWork
            AddHandler _bwRefreshCurrentProjectInfo.RunWorkerCompleted, AddressOf RefreshCurrentProjectInfo_Completed
            ' Terminate waits for this count to drop to zero. Completed decrements it. It is counted
            ' before the start, so Terminate also waits for a worker whose DoWork has not run yet.
            BackgroundWorkersCounter = BackgroundWorkersCounter + 1
            Try
                _bwRefreshCurrentProjectInfo.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If

        'Now make sure we set the interval back to the normal value
        'The above code will launch the work in the background
        'It handles the case where the current project has changed
        _projectWatcher.Interval = 1000 'milliseconds
    End Sub

    ''' <summary>
    ''' The first run builds the helper and sets VB6Project.Changed so the procedure list gets
    ''' built. Later runs refresh the helper only after a module switch. Either way CurrentProject
    ''' is reassigned from the helper's Clone.
    ''' </summary>
    Private Sub RefreshCurrentProjectInfo_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        If AppSettings.IsDiagMode Then Helper.WriteDiagText("Start RefreshCurrentProjectInfo_DoWork", True)

        Try
            If _currentProjectHelper Is Nothing Then
                'we have never refreshed anything
                _currentProjectHelper = New VB6Project

                SyncLock _currentProjectHelper
                    _currentProject = _currentProjectHelper.Clone
                End SyncLock

                VB6Project.Changed = True
            Else
                'we have refreshed it once before
                'let's see if we need to refresh it again
                If _activeModuleReplaced Then
                    SyncLock _currentProjectHelper
                        _currentProjectHelper.Refresh()
                    End SyncLock
                End If
            End If
            SyncLock _currentProject
                _currentProject = _currentProjectHelper.Clone
            End SyncLock

            ' These checks come after the project is published, so a cancelled run still updates
            ' CurrentProject and skips only the procedure list.
            If _bwRefreshCurrentProjectInfo Is Nothing OrElse _bwRefreshCurrentProjectInfo.CancellationPending Then
                e.Cancel = True
                Exit Sub
            ElseIf Terminated OrElse _bwRefreshCurrentProjectInfo Is Nothing OrElse _bwRefreshCurrentProjectInfo.CancellationPending Then
                e.Cancel = True
                Exit Sub
            ElseIf VB6Project.Changed Then
                'Let's launch all the stdmodule procedures loading in the background
                ' The list is built apart and published only once complete and sorted, so a menu
                ' reading it never finds it empty, partial or changing.
                Dim publicProcedures As New List(Of Procedure)
                For Each projectModule As VB6Module In _currentProject.Modules
                    ' Terminated is tested first, so the OrElse stops before the worker field is
                    ' read once Terminate has cleared it.
                    If Terminated OrElse _bwRefreshCurrentProjectInfo.CancellationPending Then
                        e.Cancel = True
                        Exit Sub
                    ElseIf projectModule.Type = VBIDE.vbext_ComponentType.vbext_ct_StdModule Then
                        ' The active module's procedures are left out when the menu is built.
                        For Each proc As Procedure In projectModule.Procedures
                            If Terminated OrElse _bwRefreshCurrentProjectInfo.CancellationPending Then
                                e.Cancel = True
                                Exit Sub
                            ElseIf proc.IsPrivate = False Then
                                publicProcedures.Add(proc)
                            End If
                        Next
                    End If
                Next
                ' Example: procedures Zeta, Alpha and Beta taken from two modules are published as
                ' Alpha, Beta, Zeta.
                _projectPublicProcedures = (From p In publicProcedures Order By p.Name Select p).ToList
            End If

        Catch ex As Exception
            e.Cancel = True
        End Try

    End Sub

    ''' <summary>
    ''' Runs after every DoWork, cancelled or not, so the counter is lowered and the field cleared
    ''' here, which lets the watcher start the next worker.
    ''' </summary>
    Private Sub RefreshCurrentProjectInfo_Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If AppSettings.IsDiagMode Then Helper.WriteDiagText("End RefreshCurrentProjectInfo_DoWork", True)

        BackgroundWorkersCounter = BackgroundWorkersCounter - 1

        If _bwRefreshCurrentProjectInfo IsNot Nothing Then
            RemoveHandler _bwRefreshCurrentProjectInfo.DoWork, AddressOf RefreshCurrentProjectInfo_DoWork
            RemoveHandler _bwRefreshCurrentProjectInfo.RunWorkerCompleted, AddressOf RefreshCurrentProjectInfo_Completed
        End If
        _bwRefreshCurrentProjectInfo = Nothing

        If Terminated = False Then
            If _projectWatcher IsNot Nothing Then
                ' A finished refresh waits 5 s for the next tick, and that tick puts the interval
                ' back to 1 s.
                _projectWatcher.Interval = 5000
                _projectWatcher.Start()
            End If
        End If

    End Sub

#End Region

#Region "Subs and Funtions"

    ''' <summary>
    ''' Terminated is set first so ticks and the worker stop early. Timers and the worker are
    ''' stopped next, and only after the wait are the project objects cleared and the toolbar
    ''' deleted.
    ''' </summary>
    Friend Sub Terminate()
        Terminated = True

        If ToolTipsIndexes IsNot Nothing Then
            ToolTipsIndexes = Nothing
        End If

        If ActionButton IsNot Nothing Then
            ActionButton = Nothing
        End If

        If CodeExplorerMenuItem IsNot Nothing Then
            CodeExplorerMenuItem = Nothing
        End If

        If _timer IsNot Nothing Then
            _timer.Stop()
            _timer.Dispose()
            _timer = Nothing
        End If

        If _projectWatcher IsNot Nothing Then
            _projectWatcher.Stop()
            _projectWatcher.Dispose()
            _projectWatcher = Nothing
        End If

        LastPopup = Nothing

        ' An empty list rather than Nothing, so ProjectPublicProcedures still returns a list after
        ' shutdown.
        _projectPublicProcedures = New List(Of Procedure)

        If _bwRefreshCurrentProjectInfo IsNot Nothing Then
            ' Clearing the field here makes the completion handler skip RemoveHandler, but it
            ' still lowers the counter.
            _bwRefreshCurrentProjectInfo.CancelAsync()
            _bwRefreshCurrentProjectInfo.Dispose()
            _bwRefreshCurrentProjectInfo = Nothing
        End If

        ' DoEvents keeps the message loop running while waiting for any tick in progress to finish
        ' and for every started worker to complete.
        Do Until Busy = False AndAlso BackgroundWorkersCounter = 0
            Application.DoEvents()
        Loop

        If CurrentProjectPopup IsNot Nothing Then
            CurrentProjectPopup = Nothing
        End If

        _currentProjectHelper = Nothing
        _currentProject = Nothing
        _activeModule = Nothing

        If Menu IsNot Nothing Then
            Menu = Nothing
        End If

        Try
            _commandbar.Dispose()
            Connect.CurrentVBE.CommandBars(ToolbarName).Delete()
        Catch ex As Exception

        End Try
        _commandbar = Nothing
        If File.Exists(AppSettings.TraceFileFlag) AndAlso TraceDocument IsNot Nothing Then
            TraceDocument.Save(AppSettings.TraceFile)
        End If
    End Sub

#End Region

End Class
