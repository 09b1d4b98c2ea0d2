' Defines the numeric codes and severity types used to report application events, and the event
' classes that carry them. EventCodes gives each functional area one base value, and many
' caller-facing names alias those bases. EventTypes does the same for severities, backed by Short.
' Each class derives from BaseEvents, takes a category, message, area code, detail code and
' optional source, and fixes its own EventType. A caller builds one and calls Raise. In
' PerformanceMonitor, Raise first writes to the current request's trace through the
' HttpContext.Current shared member reached by the HttpContext type import, then calls the base
' Raise.
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.HttpContext

Namespace Global.DrataVia.Monitoring

    ''' <summary>
    ''' Each area gets its own base code, spaced 1000 or 2000 apart. The finer DetailCode is passed
    ''' separately, so keep these base values distinct.
    ''' </summary>
    Public Enum EventCodes
        ''' <summary>
        ''' Every name in the Framework group below evaluates to 101000. So EventCodes.CacheCode =
        ''' EventCodes.Security is True, and the two cannot be told apart once stored; only
        ''' DetailCode separates events within an area.
        ''' </summary>
        Framework = 101000
        ''' <summary>
        ''' Sits 2000 above Framework, as do Forms, Workflow, MailTools and General above their
        ''' predecessors.
        ''' </summary>
        ContentManagement = 103000
        Forms = 105000
        Workflow = 107000
        ''' <summary>
        ''' MailTools has only one alias, MessageNotSend, below.
        ''' </summary>
        MailTools = 109000
        ''' <summary>
        ''' From General on, the spacing narrows to 1000: General is 111000, Tracking 112000 and
        ''' Messaging 113000.
        ''' </summary>
        General = 111000
        Tracking = 112000
        ''' <summary>
        ''' No alias name below refers to Messaging, so callers wanting 113000 must use this member
        ''' itself.
        ''' </summary>
        Messaging = 113000
        ' Names the callers use, each one the base code of its area.
        ' Framework
        ApplicationError = Framework
        ''' <summary>
        ''' Because many members share one value, Enum ToString or Enum.GetName on 101000 returns
        ''' one of these names, and which one is not specified. Logged text may therefore show a
        ''' different alias than the caller wrote.
        ''' </summary>
        CacheCode = Framework
        CantChangeObjectName = Framework
        CantInternallyInstantiateTypeName = Framework
        CantLoadBaseFromType = Framework
        CantLoadTypeName = Framework
        Context = Framework
        ContextReplacementCode = Framework
        DataAccess_Performance = Framework
        DefaultFrameworkCategory = Framework
        DefaultProjectCategory = Framework
        DMDebug = Framework
        DMError = Framework
        E_DataAccessFacade = Framework
        Err_ObjectMapper = Framework
        Error_Security_Configuration_More_Info = Framework
        ErrorEventLog = Framework
        FAILED_DB_CONNECTION = Framework
        ''' <summary>
        ''' VB identifiers are case-insensitive, so adding a member that differs from an existing
        ''' one only by case, such as Lib_Object_Not_Instantiated, is a duplicate-name compile
        ''' error.
        ''' </summary>
        lib_object_not_instantiated = Framework
        lib_object_type_not_found = Framework
        ManagementError = Framework
        MaxUsersReached = Framework
        MembershipProvider = Framework
        ObjectName = Framework
        ObjectNotInitialized = Framework
        ORM = Framework
        ProfilerProvidersError = Framework
        ProviderMiscellaneousError = Framework
        QueryLog = Framework
        RemotingImportantError = Framework
        RestError = Framework
        RestWarning = Framework
        S_NotAuthorized = Framework
        Security = Framework
        ServerException = Framework
        SystemEventLog = Framework
        Tenant_Setup_Exception = Framework
        UriRedirect = Framework
        WebServicesError = Framework
        WFFrameworkLibraryEvent = Framework
        WS_BadStatus = Framework
        WS_Exception = Framework
        WS_Execution = Framework
        SecureResourceAccessDenied = Framework
        ' ContentManagement
        ApprovalComment = ContentManagement
        ''' <summary>
        ''' Like every name in this group, this evaluates to 103000.
        ''' </summary>
        BaseModules_Management = ContentManagement
        C_UPDATE_ERROR = ContentManagement
        Configuration_UpdateError = ContentManagement
        CONTENT_CREATE = ContentManagement
        ContextInfo_RenderException = ContentManagement
        DbSettingTableNotFound = ContentManagement
        DefaultEventId = ContentManagement
        DMAccessLogsError = ContentManagement
        ExceptionError = ContentManagement
        ExceptionInfo = ContentManagement
        InvalidPageId = ContentManagement
        KUIWorkspaces = ContentManagement
        LocalUpdateOk = ContentManagement
        MenuItemDeleteError = ContentManagement
        MenuStyle_Added = ContentManagement
        MixPanel = ContentManagement
        MngApprovalError = ContentManagement
        ModuleError = ContentManagement
        PageExport = ContentManagement
        PagePerformance = ContentManagement
        PerformanceMonitorError = ContentManagement
        PFMgmtArea_Create = ContentManagement
        PFMgmtArea_Delete = ContentManagement
        PFMgmtArea_Find = ContentManagement
        PFMgmtArea_GetInfo = ContentManagement
        PFMgmtArea_List = ContentManagement
        PFMgmtArea_Monitoring = ContentManagement
        PFMgmtArea_Update = ContentManagement
        PFMgmtContainer_Create = ContentManagement
        PFMgmtContainer_Delete = ContentManagement
        PFMgmtContainer_GetInfo = ContentManagement
        PFMgmtContainer_List = ContentManagement
        PFMgmtContainer_Update = ContentManagement
        Portal = ContentManagement
        PortalBase_unexpected_exception_occurred = ContentManagement
        PortalCore_FileAccess_CheckFailed = ContentManagement
        PortalError = ContentManagement
        PortalManagement_GenericError = ContentManagement
        Registration = ContentManagement
        RoleEdit = ContentManagement
        SettingsGetFileError = ContentManagement
        SetupError = ContentManagement
        Site_Generator_Error = ContentManagement
        Sys_Default = ContentManagement
        TraceError = ContentManagement
        UserNotDefined = ContentManagement
        ValdaRex = ContentManagement
        ValdaRex_Management = ContentManagement
        ValdaRexContainers = ContentManagement
        ValdaRexError = ContentManagement
        ValdaRexImportGoogleCalError = ContentManagement
        WFCollateral = ContentManagement
        WFP_Management_Unexpected = ContentManagement
        WFPPageApproved = ContentManagement
        ' Forms
        Alvitix = Forms
        ''' <summary>
        ''' Every Forms alias evaluates to 105000.
        ''' </summary>
        AlvitixBase = Forms
        AlvitixMobileDesigner_NotLicensed = Forms
        AlvitixSaveFieldError = Forms
        ArquivoCorrompido = Forms
        BuildProcData = Forms
        Button_Click = Forms
        ChartDataError = Forms
        CodeError = Forms
        Compatibility = Forms
        CONF_FORM_PLOADE = Forms
        ConfigDataSources_lnkListMethodsWeb_Click = Forms
        ConfigDataSources_TestWebService = Forms
        ConfigFrameXML = Forms
        ConfigXML = Forms
        ControlSubTypeInitializationError = Forms
        ConvertToDatatable = Forms
        CoreOperations = Forms
        CriticalAlvitixError = Forms
        DatabaseError = Forms
        DataErr = Forms
        DB_NOT_DEFINED = Forms
        DbAccessErrors = Forms
        DL = Forms
        EC_DB_FAILURE = Forms
        Editor_DuplicateControlId = Forms
        EngineScripts = Forms
        Envio_Formulario_Inativo = Forms
        ErroInterno = Forms
        ErroOperacao = Forms
        Error_Lorvavex_Migration = Forms
        ErrorManagement = Forms
        errtreat1 = Forms
        EventInReflectionService = Forms
        Excecao_no_modulo_do_DrataVia = Forms
        Exceptions = Forms
        FileManipulation = Forms
        Form_DLForms_Execute_Procs = Forms
        FORMSCONTROL_LOAD_DATASOURCE_ERROR_LOG = Forms
        FORMSCONTROL_LOAD_VALUES_ERROR = Forms
        FormsEditorException = Forms
        FormsError = Forms
        FormToolsError = Forms
        ImportException = Forms
        Internal_Error_Fatal = Forms
        LorvavexEmbedded = Forms
        Management = Forms
        Migration = Forms
        ModuleProcessErr = Forms
        NOT_FOUND = Forms
        NotImplementedException = Forms
        OBJECT_EXCEPTION = Forms
        ObjectCompile = Forms
        OfflineFormAlreadyProcessed = Forms
        Page_Controls = Forms
        prError = Forms
        ProvedorPublicacao = Forms
        prResultOnlineError = Forms
        PublicandoForm = Forms
        ReportsError = Forms
        Rest_GenericError = Forms
        SelbeRa = Forms
        SelbeRa_ConfigDataSources_Rest_ConfigError = Forms
        SelbeRa_ConfigFrame = Forms
        SelbeRa_Import = Forms
        SelbeRa_Page_General_Error = Forms
        SelbeRa_Toolbox = Forms
        SelbeRaDatabaseError = Forms
        SelbeRaEngine = Forms
        SelbeRaInvalidLicense = Forms
        selbeRaProcedure = Forms
        SelbeRaProcessError = Forms
        SelbeRaWF_MSGFIL001 = Forms
        SeldaNia = Forms
        SOAPServices = Forms
        StackList = Forms
        SystemObjectException = Forms
        UserControlInfo = Forms
        WebServiceOK = Forms
        ''' <summary>
        ''' The number in this name matches its value, since Forms is 105000.
        ''' </summary>
        WF_Forms_Export_105000 = Forms
        WFDatasorceFormConfig = Forms
        WFForm = Forms
        WFLEconomia = Forms
        WFLFormsFaultRecoverableError = Forms
        WFLFormsModuleError = Forms
        WFPLoad = Forms
        ZF_UI_ERROR = Forms
        ZFSaveConfigException = Forms
        ' Workflow
        _107000_ITEMPROCESS__CREATE_PROCESSITEM = Workflow
        ''' <summary>
        ''' Every Workflow alias, including the one named with a leading 107000, evaluates to
        ''' 107000.
        ''' </summary>
        ActivityExecution = Workflow
        AgendamentoDataExecInvalida = Workflow
        Application_failure = Workflow
        ArchiveItem = Workflow
        BLLGeneralException = Workflow
        BusinessException = Workflow
        BusinessRuleMessage = Workflow
        CannotAddItem = Workflow
        CannotDeleteItem = Workflow
        CXXXXXX_WFWorkflow = Workflow
        DefaultException = Workflow
        DefaultWebControlError = Workflow
        DELETION_ERROR = Workflow
        ''' <summary>
        ''' The digits in this name are not its value; it evaluates to 107000 like the rest of the
        ''' group.
        ''' </summary>
        DownloadError_4018 = Workflow
        DynamicUserFilterModule_GeneralError = Workflow
        EngineInternals = Workflow
        ERRDEVL = Workflow
        ERROR_WFWF_MODULE = Workflow
        ErrorESB = Workflow
        ErrViewStateSaveFail = Workflow
        EXCEPTION_THROWN = Workflow
        ExceptionCaught = Workflow
        ExceptionRaised = Workflow
        ExecErrors = Workflow
        ExecutionComponentNotFound = Workflow
        Export = Workflow
        Fileinfomodule = Workflow
        FileManagementModuleErrorOnInit = Workflow
        FileNotFound = Workflow
        FileSystem = Workflow
        FuncaoExtensao = Workflow
        ImportError = Workflow
        ImportParse = Workflow
        ImproviseError = Workflow
        Integration = Workflow
        InternalError_GenericError = Workflow
        ItemStepsProcessError = Workflow
        ''' <summary>
        ''' License-related names such as this one and PackageNotLicensed share 107000 with all
        ''' other Workflow entries and need a DetailCode to be told apart.
        ''' </summary>
        LicenseNotFound = Workflow
        LicenseUpdatedSuccessfully = Workflow
        LoginFailed = Workflow
        LorvavexPendingTaskInform = Workflow
        LorvavexSteps = Workflow
        Markers_ErrorUpdatingKSF = Workflow
        MarkersRemoveDeletedRan = Workflow
        MissingItemCache = Workflow
        MixPanelInternalError = Workflow
        Mobile = Workflow
        MobileException = Workflow
        MobileSupported = Workflow
        Module_Error = Workflow
        ModuleDeadline = Workflow
        Monitoramento = Workflow
        NotFoundAfterFound = Workflow
        ObjectNotFound = Workflow
        ObserverListUpdateError = Workflow
        ObserverReassignError = Workflow
        ObserversReassign = Workflow
        OpenPopupError = Workflow
        PAManager = Workflow
        PolicyImportExportError = Workflow
        ProcessingError = Workflow
        Processo_Diagrama = Workflow
        PublicacaoComProblemas = Workflow
        rest_error = Workflow
        RestApiExecError = Workflow
        Restore = Workflow
        ServerError = Workflow
        Social_Message_RemovedByUser = Workflow
        SubProcessingComponent = Workflow
        WarningInvalidParameter = Workflow
        webError = Workflow
        WebServiceError = Workflow
        WF_ModuleManager_GetAssemblyInfo = Workflow
        WF_RULES_ENGINE = Workflow
        WF_SubProcessStart_Delete = Workflow
        WF_WorkflowModules_Import = Workflow
        ''' <summary>
        ''' The suffix 107000 matches the value assigned here.
        ''' </summary>
        WF_WorkflowStructureError_107000 = Workflow
        wfAlertaItem0 = Workflow
        WFAreaTrabalho_MontaEtapa = Workflow
        WFLoad_ExceptionRaisedByAnotherComponent = Workflow
        wfm_FormularioItemProcesso_Add = Workflow
        wfm_FormularioItemProcesso_List = Workflow
        wfm_FormularioWorkFlow_Add = Workflow
        wfm_FormularioWorkFlow_Del = Workflow
        wfm_FormularioWorkFlow_GetInfo = Workflow
        WFMarkerInfo = Workflow
        wfmModuleAsyncError = Workflow
        wfmModuleError = Workflow
        WFModulosSelect = Workflow
        WFP_ILLEGAL_ACCESS = Workflow
        WFPage_AjustaBotoes = Workflow
        WFPrepareForFinalizationErr = Workflow
        WFRedirect_RedirecionarItensEmpty = Workflow
        WFWImportProcessError = Workflow
        WFWorkArea_PropertyProfileNotFound = Workflow
        WFWorkflow = Workflow
        WfAreaTrabalho = Workflow
        PackageNotLicensed = Workflow
        TechnicalError = Workflow
        WFWorkflow_ControlPanel_Validations_Error = Workflow
        WFWorkflow_Errors = Workflow
        WFWorkflow_ModuleFileError = Workflow
        WFWorkflow_ModuleWF = Workflow
        WFWorkflow_Other_UnexpectedError = Workflow
        WFWorkflowControlError = Workflow
        WFWorkflowErrorCalculatingStats = Workflow
        WFWorkflowModuleGenericException = Workflow
        WFWorkflowModuleWarning = Workflow
        WFWorkflowProcessError = Workflow
        WFWorkflowRenderError = Workflow
        Workflow_ProcessImportError = Workflow
        WorkflowAnalytics = Workflow
        WorkflowCodeCompilationError = Workflow
        WorkflowData = Workflow
        WorkflowEngineErrors = Workflow
        WorkflowExecution = Workflow
        WorkflowItemCreated = Workflow
        WorkflowModuleError = Workflow
        WorkflowNotification = Workflow
        ' MailTools
        MessageNotSend = MailTools
        ' General
        _111000_OTHERS___GENERAL_ERROR = General
        ''' <summary>
        ''' Every General alias evaluates to 111000.
        ''' </summary>
        Any = General
        Application = General
        ''' <summary>
        ''' The brackets let the VB keyword Default serve as a member name; callers can write
        ''' EventCodes.Default or EventCodes.[Default].
        ''' </summary>
        [Default] = General
        Dummy = General
        ''' <summary>
        ''' The brackets escape the keyword Error. This member is 111000, while EventTypes.[Error]
        ''' is 7; each must be qualified by its enum.
        ''' </summary>
        [Error] = General
        ''' <summary>
        ''' The suffix matches the value, 111000.
        ''' </summary>
        EVT_111000 = General
        ''' <summary>
        ''' Shares its name with EventTypes.Exception (value 7) but is 111000 here; the two enums
        ''' are distinct types.
        ''' </summary>
        Exception = General
        General_170 = General
        GeneralAlvitixWarning = General
        GeneralError = General
        GeneralError_UserActivity = General
        GeneralFailure = General
        GeneralInfo = General
        GeneralWorkflowFailure = General
        Generic = General
        Generic_System_Error = General
        GenericError = General
        GenericExecutionError = General
        gnGeneralError = General
        Information = General
        LogError111000 = General
        Null = General
        Trace = General
        Uncategorized = General
        Undefined = General
        UnexpectedError = General
        Unhandled = General
        UnhandledException = General
        Unknow_Error = General
        Unknown = General
        UnknownError = General
        UnknownException = General
        UnkownUnhandled = General
        UnSpecified = General
        ''' <summary>
        ''' Though named for workflow, this sits under General and is 111000, not 107000.
        ''' </summary>
        WF_WorkflowStructuredSaveError_111000 = General
        ' Tracking
        AccessTracking = Tracking
        ''' <summary>
        ''' Tracking aliases evaluate to 112000.
        ''' </summary>
        NewsAccessReaded = Tracking
        NewsTracking = Tracking
    End Enum

    ''' <summary>
    ''' Codes that stand for no single area, each the base code of EventCodes it is reported under.
    ''' </summary>
    Public Enum CommonEventCodes
        ''' <summary>
        ''' Holds 111000 but is a separate enum type. Under Option Strict, passing it to a
        ''' constructor that takes EventCodes needs CType(CommonEventCodes.ErrorInfoUnavailable,
        ''' EventCodes), which yields the value of EventCodes.General.
        ''' </summary>
        ErrorInfoUnavailable = EventCodes.General
    End Enum

    ''' <summary>
    ''' This enum is backed by Short, so any added value must fit between -32768 and 32767.
    ''' </summary>
    Public Enum EventTypes As Short
        ''' <summary>
        ''' Values run from 1 to 11 with no zero member, so an uninitialised EventTypes variable
        ''' (default 0) matches no name here.
        ''' </summary>
        Audit = 1
        Warning = 2
        CriticalError = 3
        NonCriticalError = 4
        PerformanceMonitor = 5
        DataAccessError = 6
        GeneralError = 7
        Tracking = 8
        Messaging = 9
        Trace = 10
        ''' <summary>
        ''' Information, 11, is the highest base type; every alias below reuses one of these eleven
        ''' values.
        ''' </summary>
        Information = 11
        ' Names the callers use, each one the type its events are raised as.
        ' Audit
        AuditSuccess = Audit
        ''' <summary>
        ''' Aliases share their base's Short value, so Failure_Audit and AuditSuccess both equal 1
        ''' and compare equal.
        ''' </summary>
        Event_Audit = Audit
        Failure_Audit = Audit
        Security = Audit
        SecurityAudit = Audit
        SecurityFailure = Audit
        ' Warning
        Alert = Warning
        ''' <summary>
        ''' All Warning aliases are 2.
        ''' </summary>
        Alerta = Warning
        Attention = Warning
        Advisory = Warning
        error_WARN = Warning
        EventWarning = Warning
        eWarning = Warning
        ExecWarn = Warning
        PortalApplicationWarning = Warning
        SecurityWarning = Warning
        Warning_ = Warning
        WarningEvent = Warning
        WarningMessage = Warning
        Warnings = Warning
        ''' <summary>
        ''' EventLog and NotFound map to Warning (2), not to an error type.
        ''' </summary>
        EventLog = Warning
        EventoLimitador = Warning
        NotFound = Warning
        ' CriticalError
        Critical = CriticalError
        ''' <summary>
        ''' Fatal, FatalError, MajorError and SystemFailure are all 3, the same as CriticalError.
        ''' </summary>
        Fatal = CriticalError
        FatalError = CriticalError
        MajorError = CriticalError
        SystemFailure = CriticalError
        ' NonCriticalError
        SoftException = NonCriticalError
        ''' <summary>
        ''' NonCriticalError aliases are 4.
        ''' </summary>
        ExceptionNoStopProcess = NonCriticalError
        ErrorMedium = NonCriticalError
        Erroprevisto = NonCriticalError
        ' PerformanceMonitor
        Performance = PerformanceMonitor
        ''' <summary>
        ''' Performance, PerformanceCounter and Profile are all 5, the value the PerformanceMonitor
        ''' class reports.
        ''' </summary>
        PerformanceCounter = PerformanceMonitor
        Profile = PerformanceMonitor
        ' GeneralError
        [Error] = GeneralError
        Err = GeneralError
        Erro = GeneralError
        ''' <summary>
        ''' Also a member of EventCodes, where it is 107000. Here it is 7.
        ''' </summary>
        TechnicalError = GeneralError
        Errors = GeneralError
        Error_ = GeneralError
        ErrorEvent = GeneralError
        ErrorEvt = GeneralError
        ErrorException = GeneralError
        ErrorLog = GeneralError
        ErrorMessage = GeneralError
        ErrorRecord = GeneralError
        ErrConfig = GeneralError
        ErrorConfig = GeneralError
        error_ERROR = GeneralError
        EventError = GeneralError
        Exception = GeneralError
        Exception_Trapped = GeneralError
        ExceptionError = GeneralError
        eExceptionIsRaised = GeneralError
        ExecError = GeneralError
        ExclamationError = GeneralError
        FAIL = GeneralError
        Failure = GeneralError
        Fault = GeneralError
        internalerror = GeneralError
        ''' <summary>
        ''' Application, like ApplicationError, is typed 7 rather than Information 11.
        ''' </summary>
        Application = GeneralError
        ApplicationError = GeneralError
        PortalApplicationError = GeneralError
        SysError = GeneralError
        Sys_Error = GeneralError
        System_Error = GeneralError
        SystemError = GeneralError
        System = GeneralError
        ServerError = GeneralError
        DebugError = GeneralError
        MethodError = GeneralError
        MethodFailure = GeneralError
        ''' <summary>
        ''' Unhandled exceptions are typed 7 here, not CriticalError 3.
        ''' </summary>
        UnhandledException = GeneralError
        Unexpected = GeneralError
        Erro_do_Sistema = GeneralError
        Erroativacao = GeneralError
        ValidationError = GeneralError
        MissingData = GeneralError
        ProcessingError = GeneralError
        Anomaly = GeneralError
        MustBeCorrected = GeneralError
        Miscellaneous = GeneralError
        Reject = GeneralError
        Raw = GeneralError
        ' Tracking
        Access = Tracking
        ' Messaging
        Message = Messaging
        ''' <summary>
        ''' Inside the enum body, Messaging resolves to the member EventTypes.Messaging, 9, not to
        ''' the Messaging class in the namespace.
        ''' </summary>
        EventMessage = Messaging
        ' Trace
        Debug = Trace
        ''' <summary>
        ''' Debug, DebugInfo, WebTrace and Flow are 10, the value TraceEvent reports.
        ''' </summary>
        DebugInfo = Trace
        WebTrace = Trace
        Flow = Trace
        ' Information
        Info = Information
        ''' <summary>
        ''' All Information aliases are 11.
        ''' </summary>
        INF = Information
        Informations = Information
        HighlightedInformation = Information
        LogInfo = Information
        APLICATION_INFO = Information
        Notice = Information
        BusinessRule = Information
        ForumOperation = Information
        Update = Information
        Archive = Information
        ''' <summary>
        ''' Equals Information, 11, and is unrelated to EventCodes.Workflow, which is 107000.
        ''' </summary>
        Workflow = Information
        Accept = Information
        Restricted = Information
    End Enum

    ''' <summary>
    ''' Each event class here only fixes EventType and passes its constructor arguments unchanged to
    ''' BaseEvents. EventSource defaults to Nothing.
    ''' </summary>
    Public Class NonCriticalError
        Inherits BaseEvents

        ''' <summary>
        ''' Returns 4 for every instance, whatever EventCode the caller supplied.
        ''' </summary>
        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.NonCriticalError
            End Get
        End Property

        ''' <summary>
        ''' EventCode is typed EventCodes, so a CommonEventCodes value must be converted first.
        ''' DetailCode takes any Integer and is how events sharing a base code are told apart.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' The five arguments go to the base in the order received.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    ''' <summary>
    ''' The only class here that also overrides Raise.
    ''' </summary>
    Public Class PerformanceMonitor
        Inherits BaseEvents

        ''' <summary>
        ''' Reports 5 for every instance.
        ''' </summary>
        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                Return EventTypes.PerformanceMonitor
            End Get
        End Property

        ''' <summary>
        ''' Same parameters and order as the other event classes.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' EventSource is forwarded even when left at Nothing.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

        ''' <summary>
        ''' This also writes to the ASP.NET request trace before the normal raise, so timings appear
        ''' beside other trace output for the request.
        ''' </summary>
        Public Overrides Sub Raise()
            ' Current is Nothing outside a request, such as on a background thread. In that case
            ' only the base raise runs.
            If Not Current Is Nothing Then
                ' The message gets the local time with seven fractional-second digits, which is
                ' 100-nanosecond resolution. For example, "Load" becomes "Load -> " followed by
                ' that timestamp.
                Current.Trace.Write(Me.Category, _
                                    String.Concat(Me.Message, " -> ", Now.ToString("yyyy-MM-dd HH:mm:ss.fffffff")))
            End If
            ' This runs whether or not a request context exists, so the event is always raised.
            MyBase.Raise()
        End Sub
    End Class

    ''' <summary>
    ''' Fixes the type at 6 while the area code stays the caller's choice. For example,
    ''' EventCodes.DbAccessErrors gives code 105000 with type 6.
    ''' </summary>
    Public Class DataAccessError
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                ' Every instance reports 6.
                Return EventTypes.DataAccessError
            End Get
        End Property

        ''' <summary>
        ''' Same five parameters as the sibling classes.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' Arguments are passed to the base unchanged.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    ''' <summary>
    ''' Reports type 7, which also covers aliases such as Exception, Failure and ValidationError.
    ''' </summary>
    Public Class GeneralError
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                ' Every instance reports 7.
                Return EventTypes.GeneralError
            End Get
        End Property

        ''' <summary>
        ''' Parameters match the sibling classes.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' Arguments are passed to the base unchanged.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    ''' <summary>
    ''' Reports 8. Inside this class the bare name Tracking means the class itself, which is why the
    ''' getter qualifies it as EventTypes.Tracking.
    ''' </summary>
    Public Class Tracking
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                ' Every instance reports 8, whatever EventCode is passed.
                Return EventTypes.Tracking
            End Get
        End Property

        ''' <summary>
        ''' Parameters match the sibling classes.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' Arguments are passed to the base unchanged.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    ''' <summary>
    ''' Reports 9, the value of EventTypes.Message and EventMessage as well.
    ''' </summary>
    Public Class Messaging
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                ' Qualified because inside this class the bare name Messaging refers to the class.
                Return EventTypes.Messaging
            End Get
        End Property

        ''' <summary>
        ''' Parameters match the sibling classes.
        ''' </summary>
        Sub New(ByVal Category As String, ByVal Message As String, _
                ByVal EventCode As EventCodes, ByVal DetailCode As Integer, _
                Optional ByVal EventSource As Object = Nothing)
            ' Arguments are passed to the base unchanged.
            MyBase.New(Category, Message, EventCode, DetailCode, EventSource)
        End Sub

    End Class

    ''' <summary>
    ''' Named TraceEvent rather than Trace; its type is EventTypes.Trace, 10.
    ''' </summary>
    Public Class TraceEvent
        Inherits BaseEvents

        Public Overrides ReadOnly Property EventType As EventTypes
            Get
                ' Every instance reports 10.
                Return EventTypes.Trace
            End Get
        End Property

        ''' <summary>
        ''' Category is always "TraceEvent", the code is General and the detail is 0. Only the
        ''' message varies.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            ' Passes four arguments and no EventSource. For example, New TraceEvent("start")
            ' reaches the base with code 111000 and detail 0.
            MyBase.New("TraceEvent", Message, EventCodes.General, 0)
        End Sub

    End Class

End Namespace
