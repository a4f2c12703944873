' Connects the add-in to the VB IDE through IDTExtensibility. OnConnection keeps the IDE object in
' a shared field and initializes at once only when the add-in is loaded after startup; otherwise
' OnStartupComplete triggers the same initialization. Initialization validates the license,
' prepares helpers and preferences, builds the toolbar, then the Code Explorer tool window, and
' hooks the keyboard last. OnDisconnection undoes this: hook, explorer and window, toolbar, then
' forces a garbage collection. The shared IDE object and tool window let other code reach them
' without a Connect instance.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Licensing
Imports VBIDE
Imports System.Runtime.CompilerServices

''' <summary>
''' The ProgId and Guid identify this class to COM, which is how the IDE creates it as an add-in.
''' </summary>
<ProgId("fenrodex.Connect")> _
<Guid("AC081E3E-FCAD-4281-9656-22851C000A69"), ComVisible(True)> _
Public Class Connect : Implements IDTExtensibility
    ''' <summary>
    ''' Shared so that CurrentVBE and SwitchCodeExplorer work without an instance.
    ''' </summary>
    Private Shared _VBE As VBIDE.VBE
    Private _addIn As VBIDE.AddIn
    Private _toolbar As AppToolbar

#Region "Code Explorer"
    Friend CodeExplorer As ControlCodeExplorer = Nothing
    Friend Shared CodeExplorerToolWindow As VBIDE.Window = Nothing

#End Region



    ''' <summary>
    ''' Win32 SystemParametersInfo; lpvParam is ByRef because the API takes a pointer to the value.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SystemParametersInfo", CharSet:=CharSet.Auto)> _
    Private Shared Function SystemParametersInfo(ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal flags As Integer) As Boolean
    End Function

    Private Const SPI_SETKEYBOARDCUES As Integer = &H100B
    Private Const SPIF_SENDWININICHANGE As Integer = &H2

    Friend Shared ReadOnly Property CurrentVBE() As VBIDE.VBE
        Get
            Return _VBE
        End Get
    End Property

    ''' <summary>
    ''' In Startup mode nothing runs here because OnStartupComplete follows and initializes; in
    ''' AfterStartup mode it does not follow, so initialization runs here.
    ''' </summary>
    Private Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As vbext_ConnectMode, ByVal AddInInst As AddIn, ByRef custom As Array) Implements IDTExtensibility.OnConnection
        Try
            _VBE = CType(Application, VBE)
            _addIn = AddInInst
            Select Case ConnectMode
                Case vbext_ConnectMode.vbext_cm_Startup

                Case vbext_ConnectMode.vbext_cm_AfterStartup
                    InitializeAddIn()

            End Select
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The hook goes first so shortcuts stop reaching the toolbar before it is terminated.
    ''' </summary>
    Private Sub OnDisconnection(ByVal RemoveMode As vbext_DisconnectMode, ByRef custom As Array) Implements IDTExtensibility.OnDisconnection
        'remove the callbacks for the handlers

        KeyboardHooking.ReleaseHook()

        'release all handlers
        If CodeExplorer IsNot Nothing Then CodeExplorer.Dispose()
        ' The window goes with the explorer, so that a new load builds both again.
        If CodeExplorerToolWindow IsNot Nothing Then CodeExplorerToolWindow.Close()
        CodeExplorerToolWindow = Nothing

        If _toolbar IsNot Nothing Then
            'release the handlers
            _toolbar.Terminate()
            _toolbar = Nothing

        End If


        _addIn = Nothing

        ' Mono has no full-GC notification and throws NotImplementedException.
        Try
            ' Each wait is wrapped so the rest of teardown still runs on runtimes that do not
            ' implement it.
            System.GC.WaitForFullGCComplete()
        Catch ex As NotImplementedException
        End Try


        ' Runs after the toolbar, explorer and add-in references are cleared, so those objects can
        ' be collected.
        System.GC.Collect()
        Try
            System.GC.WaitForFullGCComplete()
        Catch ex As NotImplementedException
        End Try

        ' Diagnostic text is written and then flushed, only in diagnostic mode.
        If AppSettings.IsDiagMode Then Helper.WriteDiagText("End of OnDisconnection", True)

        If AppSettings.IsDiagMode Then Helper.FlushDiag()

    End Sub

    Private Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility.OnStartupComplete
        InitializeAddIn()
    End Sub

    Private Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility.OnAddInsUpdate
    End Sub

    Private Sub InitializeAddIn()
        ' Passed ByRef as 1 to turn keyboard cues on; flags 0 means the change is neither saved to
        ' the profile nor broadcast.
        Dim keyboardCuesOn As Integer = 1

        'show keyboard shortcut letters always
        SystemParametersInfo(SPI_SETKEYBOARDCUES, 0, keyboardCuesOn, 0)


        LicManager.BeginLicenseValidation()


        Helper.TestFiles()

        Helper.CheckVersions()
        Helper.GetPrefixes()
        Helper.GetDefaultInstances()


        Preferences.Initialize()

        Helper.CreateTooltipsIndexes()


        ' Created after preferences and tooltip indexes, and before the keyboard hook, which
        ' expects a finished toolbar.
        _toolbar = New AppToolbar()



        CodeExplorerToolWindowCreate()


        'once toolbar is all set up, can set up the keyboard hook to check for shortcuts
        KeyboardHooking.SetHook()

    End Sub

#Region "Code Explorer"

    Private Sub CodeExplorerToolWindowCreate()
        Try

            ' The shared window is created once per load. Later calls only apply the visibility
            ' preference.
            If CodeExplorerToolWindow Is Nothing Then

                CodeExplorer = New ControlCodeExplorer()
                CodeExplorer.Initialize()
                ' The explorer is initialized before it is placed in the window.
                CodeExplorerToolWindow = CreateToolWindow("Code Explorer", "codevba.CodeExplorer", CodeExplorer)

            End If

            ' The preference stores True as "-1", so any other value hides the window.
            CodeExplorerToolWindow.Visible = (Preferences.GetPreferenceValue(Preferences.ShowCodeExplorer) = "-1")

        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a tool window whose hosting control comes back through docObject, then places the
    ''' given control inside it and returns the window.
    ''' </summary>
    Private Function CreateToolWindow(ByVal toolWindowCaption As String, ByVal toolWindowGuid As String, ByVal toolWindowUserControl As UserControl) As Window
        Dim ProgID As String
        Dim ToolWindow As Window
        Dim UserControlHost As UserControlHost
        Dim docObject As Object = Nothing

        ProgID = "fenrodex.UserControlHost"
        ' The host control is created from ProgID and returned through docObject. The explorer control is
        ' placed into it afterwards.
        ToolWindow = _VBE.Windows.CreateToolWindow(_addIn, ProgID, toolWindowCaption, toolWindowGuid, docObject)

        UserControlHost = CType(docObject, UserControlHost)
        ' Shown at creation; the caller then sets the visibility from the preference.
        ToolWindow.Visible = True

        UserControlHost.AddUserControl(toolWindowUserControl)

        Return ToolWindow

    End Function


    ''' <summary>
    ''' Needs CodeExplorerToolWindow set by initialization; each call flips the visibility.
    ''' </summary>
    Friend Shared Sub SwitchCodeExplorer()

        CodeExplorerToolWindow.Visible = Not CodeExplorerToolWindow.Visible

    End Sub
#End Region


End Class
