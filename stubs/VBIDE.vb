Namespace VBIDE
    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
        vbext_pk_Let = 1
        vbext_pk_Set = 2
        vbext_pk_Get = 3
    End Enum
    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
        vbext_ct_ClassModule = 2
        vbext_ct_MSForm = 3
        vbext_ct_ResFile = 4
        vbext_ct_VBForm = 5
        vbext_ct_VBMDIForm = 6
        vbext_ct_PropPage = 7
        vbext_ct_UserControl = 8
        vbext_ct_DocObject = 9
        vbext_ct_RelatedDocument = 10
        vbext_ct_ActiveXDesigner = 11
    End Enum
    Public Enum vbext_WindowType
        vbext_wt_CodeWindow = 0
        vbext_wt_Designer = 1
        vbext_wt_Browser = 2
        vbext_wt_Watch = 3
        vbext_wt_Locals = 4
        vbext_wt_Immediate = 5
        vbext_wt_ProjectWindow = 6
        vbext_wt_PropertyWindow = 7
        vbext_wt_Find = 8
        vbext_wt_FindReplace = 9
        vbext_wt_Toolbox = 10
        vbext_wt_LinkedWindowFrame = 11
        vbext_wt_MainWindow = 12
        vbext_wt_ToolWindow = 15
    End Enum
    Public Enum vbext_ConnectMode
        vbext_cm_AfterStartup = 0
        vbext_cm_Startup = 1
        vbext_cm_External = 2
        vbext_cm_CommandLine = 3
    End Enum
    Public Enum vbext_DisconnectMode
        vbext_dm_HostShutdown = 0
        vbext_dm_UserClosed = 1
    End Enum
    Public Enum vbext_VBAMode
        vbext_vm_Run = 0
        vbext_vm_Break = 1
        vbext_vm_Design = 2
    End Enum
    Public Interface IDTExtensibility
        Sub OnConnection(Application As Object, ConnectMode As vbext_ConnectMode, AddInInst As AddIn, ByRef custom As Array)
        Sub OnDisconnection(RemoveMode As vbext_DisconnectMode, ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
    End Interface
    Public Class AddIn : End Class
    Public Class VBE : End Class
    Public Class VBProject : End Class
    Public Class VBProjects : End Class
    Public Class VBComponents : End Class
    Public Class _VBComponents : End Class
    Public Class VBComponent : End Class
    Public Class CodeModule : End Class
    Public Class CodePane : End Class
    Public Class CodePanes : End Class
    Public Class Window : End Class
    Public Class Windows : End Class
    Public Class Reference : End Class
    Public Class References : End Class
    Public Class CommandBarEvents
        Public Event Click(CommandBarControl As Object, ByRef handled As Boolean, ByRef CancelDefault As Boolean)
    End Class
End Namespace
Namespace Microsoft.Office.Core
    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum
    Public Enum MsoBarPosition
        msoBarLeft = 0
        msoBarTop = 1
        msoBarRight = 2
        msoBarBottom = 3
        msoBarFloating = 4
        msoBarPopup = 5
        msoBarMenuBar = 6
    End Enum
    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum
    Public Class CommandBars : End Class
    Public Class CommandBar : End Class
    Public Class CommandBarControls : End Class
    Public Class CommandBarControl : End Class
    Public Class CommandBarButton : Inherits CommandBarControl : End Class
    Public Class CommandBarPopup : Inherits CommandBarControl : End Class
End Namespace
