' Opens one workflow item, or a batch of step items, for viewing, execution or creation, based on
' parameters read from the query string and decoded once on the first GET. On that first request
' the page checks the license, the user and access to the step, then builds a Services.Manager.
' The manager raises LoadControl, LoadControlLote and ProcessamentoFinalizado, and the page
' answers by loading user controls into phExec, while tab controls go into phDetails. Page fields,
' including the manager, are saved in a custom view-state object; on postback the manager's
' handlers are reattached and the last loaded controls are re-created. Loaded controls report back
' through the TrataRetorno overloads, which either feed the workflow again or end in CloseWindow,
' and CloseWindow may redirect to the next chained step item.
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports Portal = DrataVia.ValdaRex

Partial Public Class LorvavexItem
    Inherits Portal.PortalCore.BasePage

#Region "Private and Internal Properties"

    ''' <summary>
    ''' Holds every page value that must survive a postback. SaveViewState fills it and
    ''' LoadViewState copies it back, with the base page's own state nested in BaseState. It must be
    ''' serializable because the whole object graph, including the manager, goes through the page
    ''' state persister.
    ''' </summary>
    <Serializable>
    Private Class LorvavexItemState
        Public Property BaseState As Object
        Public Property ListType As ListType
        Public Property LoteUnico As Boolean
        Public Property PendingDecision As String
        Public Property ParamId As Integer
        Public Property ItemParams As ItemParametro
        Public Property AnexosInseridos As List(Of Integer)
        Public Property [ReadOnly] As Boolean
        ''' <summary>
        ''' The manager as stored between requests. MyManager is the per-request copy that has the
        ''' event handlers attached; PreRender copies it here and ReloadManager copies it back.
        ''' </summary>
        Public Property LorvavexManager As Services.Manager
        Public Property IsCreation As Boolean
        Public Property LoadedExecControl As String
        Public Property LoadedDetailControl As String
        Public Property LastItemIdLoaded As Integer
        Public Property LastPostBackIdentifier As String
        Public Property PageTitle As String
        Public Property CurrentTab As String
        Public Property ItensLote As List(Of ItemParametro)
        Public Property PopUpConfig As ItemPageConfig
        Public Property RedirectPageId As Integer
        Public Property ChainedStepItems As String
        Public Property RequestParams As ReqParams
    End Class

    ''' <summary>
    ''' Request parameters decoded once by LoadParams on the first GET and from then on restored
    ''' only from view state, so postbacks never read the query string again.
    ''' </summary>
    <Serializable>
    Public Structure ReqParams
        Public AreaId As Integer
        Public BatchItems As String
        Public ChainedStepItems As String
        Public DecisionId As Integer
        Public ItemId As Integer
        Public ItemName As String
        Public ItemStatus As String
        Public ListType As String
        Public LoadSectionName As String
        Public MessageId As Integer
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public PopUpConfigId As Integer
        Public ProcessId As Integer
        Public RedirectPageId As Integer
        Public StepItemId As Integer
        ''' <summary>
        ''' False in a default instance; LoadParams sets it so that a second call keeps the stored
        ''' values.
        ''' </summary>
        Public Initialized As Boolean
    End Structure

    ''' <summary>
    ''' One tab of the rptTabs repeater. CommandName is the key that Navigate and AjustaSelecionado
    ''' compare against, and CSSClass is the base class the active marker is added to.
    ''' </summary>
    Private Class TabItemConfig
        Public Property Name As String
        Public Property CSSClass As String
        Public Property CommandName As String

        Public Sub New(tabName As String, tabClass As String, tabCommand As String)
            Name = tabName
            CSSClass = tabClass
            CommandName = tabCommand
        End Sub
    End Class

    ''' <summary>
    ''' The properties from here to RequestParams are copied one by one in SaveViewState and
    ''' LoadViewState. A new property must be added to LorvavexItemState and to both methods, or it
    ''' resets to its default on every postback.
    ''' </summary>
    Private Property LoteUnico As Boolean = False
    Private Property PendingDecision As String = String.Empty
    Private Property ParamId As Integer
    Private Property LorvavexManager As Services.Manager
    Private Property IsCreation As Boolean = False
    ''' <summary>
    ''' Path of the exec control relative to the modules/wfworkflow folder, lowercased. When it is
    ''' empty, ProcessPostBack has nothing to re-create and TrataRetorno matches no itemprocesso
    ''' control.
    ''' </summary>
    Private Property LoadedExecControl As String = String.Empty
    ''' <summary>
    ''' Relative path of the control loaded into phDetails for the current tab; EscondeDetalhes
    ''' empties it so postbacks stop re-creating the detail control.
    ''' </summary>
    Private Property LoadedDetailControl As String
    ''' <summary>
    ''' Item process id whose header was last drawn. VerifyLastItem compares against it to decide
    ''' whether the header and tabs must be rebuilt, and ChangeHeader sets it to 0.
    ''' </summary>
    Private Property LastItemIdLoaded As Integer
    ''' <summary>
    ''' Key of the control and activity last initialised. InitializeControl skips a control whose
    ''' key equals this value, so a control is initialised once per item or activity and not again
    ''' on every postback.
    ''' </summary>
    Private Property LastPostBackIdentifier As String
    Private Property PageTitle As String
    Private Property CurrentTab As String
    ''' <summary>
    ''' Items of the current batch control, kept so InitializeControl can pass them again after a
    ''' postback and CancelItem can cancel each one.
    ''' </summary>
    Private Property ItensLote As List(Of ItemParametro)
    Friend Property PopUpConfig As ItemPageConfig = Nothing
    Friend Property ListType As ListType = Nothing
    Friend Property ItemParams As ItemParametro
    Friend Property AnexosInseridos As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Set when the item was opened by ITEMID for viewing. In that mode any return from a control
    ''' that is not an itemprocesso control closes the window, and PrepareRender adds no
    ''' confirmation to the close button.
    ''' </summary>
    Friend Property [ReadOnly] As Boolean = False
    Private Property RequestParams As ReqParams

    ''' <summary>
    ''' Working manager for this request, with the page's handlers attached by AddHandlers. It is
    ''' created in SetupManager on the first request and taken from LorvavexManager on postbacks.
    ''' </summary>
    Public MyManager As Services.Manager
    Private NextControl As String
    ''' <summary>
    ''' Set when the manager reports that processing finished. It stops LoadPageItem and
    ''' InitializeControl from doing further work in the same request, unless a pending decision
    ''' starts a new run and clears it.
    ''' </summary>
    Private Finalizado As Boolean = False
    Private mySavedState As Object
    ''' <summary>
    ''' Set when a batch control spans more than one item process. InitializePage then skips the
    ''' header, the tabs and section navigation.
    ''' </summary>
    Private execucaoLote As Boolean = False
    Private CurrentItemName As String
    ''' <summary>
    ''' Step item ids to open next. CloseWindow fills it from the CHAINEDITEMS parameter and
    ''' TrataEncadeamentos fills it from chained results; the first id becomes the next execution
    ''' URL.
    ''' </summary>
    Private _ChainedIds As New List(Of Integer)

#End Region

#Region "Override Data Handlers"

    ''' <summary>
    ''' Wraps the base state together with the page fields. The order of the fields does not matter
    ''' because LoadViewState reads them by name.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Return New LorvavexItemState With {
            .BaseState = MyBase.SaveViewState(),
            .ListType = ListType,
            .LoteUnico = LoteUnico,
            .PendingDecision = PendingDecision,
            .ParamId = ParamId,
            .ItemParams = ItemParams,
            .AnexosInseridos = AnexosInseridos,
            .ReadOnly = [ReadOnly],
            .LorvavexManager = LorvavexManager,
            .IsCreation = IsCreation,
            .LoadedExecControl = LoadedExecControl,
            .LoadedDetailControl = LoadedDetailControl,
            .LastItemIdLoaded = LastItemIdLoaded,
            .LastPostBackIdentifier = LastPostBackIdentifier,
            .PageTitle = PageTitle,
            .ItensLote = ItensLote,
            .CurrentTab = CurrentTab,
            .PopUpConfig = PopUpConfig,
            .RequestParams = RequestParams
            }
    End Function

    ''' <summary>
    ''' A saved state that is not a LorvavexItemState, including Nothing, goes to the base page
    ''' unchanged and leaves every page field at its initial value.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim baseState As Object = savedState

        Dim myState As LorvavexItemState = TryCast(savedState, LorvavexItemState)
        If myState IsNot Nothing Then

            baseState = myState.BaseState
            ListType = myState.ListType
            LoteUnico = myState.LoteUnico
            PendingDecision = myState.PendingDecision
            ParamId = myState.ParamId
            ItemParams = myState.ItemParams
            AnexosInseridos = myState.AnexosInseridos
            [ReadOnly] = myState.ReadOnly
            LorvavexManager = myState.LorvavexManager
            IsCreation = myState.IsCreation
            LoadedExecControl = myState.LoadedExecControl
            LoadedDetailControl = myState.LoadedDetailControl
            LastItemIdLoaded = myState.LastItemIdLoaded
            LastPostBackIdentifier = myState.LastPostBackIdentifier
            PageTitle = myState.PageTitle
            ItensLote = myState.ItensLote
            CurrentTab = myState.CurrentTab
            PopUpConfig = myState.PopUpConfig
            RequestParams = myState.RequestParams
        End If

        ' The base page must receive only its own nested state, never the wrapper object.
        MyBase.LoadViewState(baseState)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no manager or no current item. The chain below CurrentItem is
    ''' read without further checks.
    ''' </summary>
    Friend ReadOnly Property CurrentItem As IWItemProcesso
        Get
            If MyManager Is Nothing Then Return Nothing

            If MyManager.CurrentItem Is Nothing Then Return Nothing

            Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty ItemPropertyValues instead of Nothing, so callers can read Name directly.
    ''' Each read first refreshes the subprocess information on the item info, then returns its
    ''' properties.
    ''' </summary>
    Friend ReadOnly Property CurrentItemInfo As ItemParametro.ItemPropertyValues
        Get
            If MyManager Is Nothing Then Return New ItemParametro.ItemPropertyValues
            If MyManager.CurrentItem Is Nothing Then Return New ItemParametro.ItemPropertyValues

            Services.Engine.UpdateSubProcessInfo(MyManager.CurrentItem.ExecParams.ItemInfo)
            Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProperties
        End Get
    End Property

    Friend ReadOnly Property CurrentProcess As Processo
        Get
            If MyManager Is Nothing Then Return Nothing

            If MyManager.CurrentItem Is Nothing Then Return Nothing

            Return MyManager.CurrentItem.ExecParams.ItemInfo.Processo
        End Get
    End Property

    Friend ReadOnly Property CurrentStep As EtapaProcesso
        Get
            If MyManager Is Nothing Then
                Return Nothing

            ElseIf MyManager.CurrentItem Is Nothing Then
                Return Nothing
            End If

            Return MyManager.CurrentItem.ExecParams.ItemInfo.Etapa
        End Get
    End Property

    ''' <summary>
    ''' 0 when there is no manager or the current item has no step item. ProcessPostBack treats 0 as
    ''' no step to re-check, so the access test is skipped for read-only and creation flows.
    ''' </summary>
    Friend ReadOnly Property EtapaItemId As Integer
        Get
            If MyManager Is Nothing Then
                Return 0
            Else
                If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem Is Nothing Then
                    Return 0
                End If

                Return MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.Id
            End If
        End Get
    End Property

    ''' <summary>
    ''' 0 when there is no manager or no step item; otherwise the subprocess the current step item
    ''' belongs to, where a value above 0 means it is in a subprocess.
    ''' </summary>
    Friend ReadOnly Property SubProcessId As Integer
        Get
            If MyManager Is Nothing Then
                Return 0
            Else
                If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem Is Nothing Then
                    Return 0
                End If

                Return MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.SubProcessId
            End If
        End Get
    End Property

    ''' <summary>
    ''' Walks the whole chain from manager to process and returns False at the first missing link;
    ''' only a loaded process decides the value, through RemoverId.
    ''' </summary>
    Friend ReadOnly Property HideId As Boolean
        Get

            If MyManager Is Nothing Then Return False

            If MyManager.CurrentItem Is Nothing Then Return False

            If MyManager.CurrentItem.ExecParams Is Nothing Then Return False

            If MyManager.CurrentItem.ExecParams.ItemInfo Is Nothing Then Return False

            If MyManager.CurrentItem.ExecParams.ItemInfo.Processo Is Nothing Then Return False

            Return MyManager.CurrentItem.ExecParams.ItemInfo.Processo.RemoverId
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Resolves the placeholder keys used by the page template. Four keys are computed from the
    ''' current item and every other key is passed to the glossary.
    ''' </summary>
    Public Overloads Function GetText(itemkey As String) As String

        Select Case itemkey
            Case "zzprocessname"

                If CurrentProcess Is Nothing Then Return String.Empty

                Return CurrentProcess.Nome

            Case "zzitemname"

                Return ItemName

            ' The class list is built once per page instance and cached in ZZItemCss. For a
            ' process with Id 12 at step 7, the result starts with "process-12" and ends with
            ' "step-7", with the process alias, portal alias and area alias classes in between
            ' when they are present.
            Case "zzitemcss"
                If Not String.IsNullOrWhiteSpace(ZZItemCss) Then Return ZZItemCss

                Dim sb As New System.Text.StringBuilder
                Try

                    Dim qProcess As Processo = CurrentProcess

                    If qProcess IsNot Nothing Then
                        sb.Append($" process-{qProcess.Id.ToString}")
                        If Not String.IsNullOrWhiteSpace(qProcess.Alias) Then sb.Append($" process-{Library.Text.ClearString(qProcess.Alias).ToLowerInvariant}")

                        Dim qArea As Portal.ValueObjects.Area = Portal.Management.Area.GetInfo(qProcess.AreaId)

                        If qArea IsNot Nothing Then
                            sb.Append($" portal-{Library.Text.ClearString(qArea.Portal.Alias).ToLowerInvariant} area-{Library.Text.ClearString(qArea.Alias).ToLowerInvariant}")
                        End If

                        Dim qStep As EtapaItem = MyManager?.CurrentItem?.ExecParams?.ItemInfo?.EtapaItem

                        If qStep IsNot Nothing Then
                            sb.Append($" step-{qStep.EtapaId.ToString}")
                        End If
                    End If
                Catch ex As Exception
                    'do nothing
                End Try

                ZZItemCss = sb.ToString.Trim
                Return ZZItemCss
            Case "newTemplateCss"
                ' Stays "old-template" unless the tools report the new template, in which case the
                ' field is overwritten for the rest of the page instance.
                If Services.Tools.IsNewTemplate Then newTemplateCss = "new-template-selected"
                Return newTemplateCss
            Case Else
                Return Services.MngGlossary.GetText(itemkey)
        End Select
    End Function

    ''' <summary>
    ''' Nothing means the class list has not been computed yet; an empty string counts as not
    ''' computed too, because the check above uses IsNullOrWhiteSpace.
    ''' </summary>
    Private ZZItemCss As String = Nothing
    Private newTemplateCss As String = "old-template"
    Private _ItemName As String = Nothing
    ''' <summary>
    ''' Cached after the first read that finds a current item. When the step item belongs to a
    ''' subprocess whose ItemName is not blank, that name replaces the item's own name. While there
    ''' is no current item the result stays Nothing and is tried again on the next read.
    ''' </summary>
    Private ReadOnly Property ItemName As String
        Get
            If _ItemName Is Nothing Then
                If CurrentItem IsNot Nothing Then
                    _ItemName = CurrentItem.Item.Nome
                    If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.SubProcessId > 0 Then
                        Dim qSubProcess As IWSubprocess = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.SubProcessId)
                        If qSubProcess IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(qSubProcess.ItemName) Then
                            _ItemName = qSubProcess.ItemName
                        End If
                    End If
                End If
            End If
            Return _ItemName
        End Get
    End Property

#Region "Page Handlers"

    ''' <summary>
    ''' Runs in a fixed order: license check, user check, response headers, then either the
    ''' first-load path or the postback path.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The feature identifier is checked with the license manager before anything else. Without
        ' a license the event is logged and the request goes to the access-denied page with the
        ' LICENSENOTFOUND error type.
        If SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") = False Then
            Monitoring.Events.Raise(EventTypes.Warning, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", EventCodes.ErrorESB, Nothing)
            Response.Redirect(Portal.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?ERRTYPE=LICENSENOTFOUND")
            Exit Sub
        End If
        ' A missing user or a user with Id 0 only closes the window; nothing is loaded.
        If Portal.Management.Settings.CurrentUser Is Nothing OrElse Portal.Management.Settings.CurrentUser.Id = 0 Then
            CloseWindow()
        Else

            PreparePage()

            ' The condition is true for a GET or a real postback. A POST that is not a postback,
            ' such as a form posted to this URL from another page, skips all loading.
            If (Page.Request.HttpMethod.Equals("POST") AndAlso Not Page.IsPostBack) = False Then

                If Not Page.IsPostBack Then
                    LoadRegionalization()

                    InitializePage()
                ElseIf LorvavexManager Is Nothing Then
                    CloseWindow(Services.MngGlossary.GetText("errsession"), $"/default.ashx")
                Else
                    ProcessPostBack()
                End If
                ' The title is set from the persisted PageTitle on every request, because the page
                ' header is rebuilt on each one.
                Title = PageTitle

            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears myPageLoaded so InitializeControl calls made during Load are ignored unless forced,
    ''' and are done once in LoadComplete. The headers make the response private and already
    ''' expired, so the browser does not reuse a stale item page.
    ''' </summary>
    Private Sub PreparePage()
        myPageLoaded = False

        'Apply cache headers
        Response.Cache.SetExpires(Date.Now)
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
    End Sub

    Private Sub LoadRegionalization()
        etapalbl.Text = Services.MngGlossary.GetText("stepstep") & ":"
        codigolbl.Text = Services.MngGlossary.GetText("codeabrv")
    End Sub

    ''' <summary>
    ''' Builds the client script at PreRender, once the state of the request is final. The close
    ''' button asks for confirmation only while creating an item or while executing an editable step
    ''' that is not auto-detach; read-only views and auto-detach steps close without asking.
    ''' </summary>
    Private Sub PrepareRender()
        Dim pageScript As New System.Text.StringBuilder
        pageScript.AppendLine()

        pageScript.AppendFormat("var hidDecisionClickedId = '{0}';", hidDecisionClicked.ClientID)
        pageScript.AppendLine()

        If IsCreation = True Then
            btnClose.Attributes.Add("onclick", $"return confirm('{Services.MngGlossary.GetText("cnfcreate")}');")
        ElseIf [ReadOnly] = False AndAlso IsAutoDetach() = False Then
            btnClose.Attributes.Add("onclick", $"return confirm('{Services.MngGlossary.GetText("cnfexec")}');")
        End If

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "ITEMSCRIPTS", pageScript.ToString, True)

        ' Adds the loading class to the execution container on every submit. The statement returns
        ' true, so the submit is never blocked.
        ClientScript.RegisterOnSubmitStatement(Me.GetType(), "OnSubmitScript", "try{document.getElementById('lorvavex-itemexec').className += ' loading ';}catch(error){console.log(error);} return true;")

    End Sub

    ''' <summary>
    ''' Reads the AutoDetach flag from the configuration of the current step, defaulting to False.
    ''' It is also False when there is no step item or the step configuration cannot be found.
    ''' </summary>
    Public Function IsAutoDetach() As Boolean
        Dim qStep As EtapaItem = MyManager?.CurrentItem?.ExecParams?.ItemInfo?.EtapaItem
        If qStep Is Nothing Then Return False


        Dim qStepProcess As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(qStep.EtapaId)
        If qStepProcess Is Nothing Then Return False

        Return DirectCast(qStepProcess.GetConfig("AutoDetach", False), Boolean)
    End Function

    ''' <summary>
    ''' First-load path: read the parameters, choose the popup configuration, check access, set up
    ''' the manager, then draw the header and tabs.
    ''' </summary>
    Private Sub InitializePage()
        LoadParams()

        'Try to load PopUp Config
        If RequestParams.PopUpConfigId <> 0 Then
            PopUpConfig = Services.Configuration.AreaDeTrabalho.PopUpConfig.GetInfo(RequestParams.PopUpConfigId)
        Else
            PopUpConfig = Services.Configuration.AreaDeTrabalho.PopUpConfig.GetDefaultItem()
        End If

        ' SetupManager runs only when CheckLoadItem passes. Either method may already have
        ' redirected or registered a close script when it returns False.
        If CheckLoadItem() AndAlso SetupManager() Then
            ' Skipped when a batch spanning several items was loaded, because a batch has no
            ' single item header or tabs.
            If execucaoLote = False Then
                LoadPageItem()
                PrepareTabs()

                If CurrentItem IsNot Nothing Then
                    LastItemIdLoaded = CurrentItem.Id
                End If

                ' A LOAD parameter opens a named section. For example, LOAD=HISTORY loads
                ' historico.ascx into phDetails, and an unknown name loads nothing.
                If String.IsNullOrWhiteSpace(RequestParams.LoadSectionName) = False Then
                    Navigate(RequestParams.LoadSectionName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once per page life. Every value except LOAD is decoded by GetParam; LOAD is read as
    ''' plain text.
    ''' </summary>
    Private Sub LoadParams()
        If Not RequestParams.Initialized Then
            Dim params As New ReqParams

            params.AreaId = GetParam(Of Integer)("AREAID", 1)
            params.BatchItems = GetParam(Of String)("LOTEINFO", String.Empty)
            params.ChainedStepItems = GetParam(Of String)("CHAINEDITEMS", String.Empty)
            params.DecisionId = GetParam(Of Integer)("DECISAOID", 0)
            params.ItemId = GetParam(Of Integer)("ITEMID", 0)
            params.ItemName = GetParam(Of String)("ITEMNAME", String.Empty)
            params.ItemStatus = GetParam(Of String)("ITEMSTATUS", String.Empty)
            params.ListType = GetParam(Of String)("ACTION", String.Empty)

            If Not String.IsNullOrWhiteSpace(Request("LOAD")) Then
                params.LoadSectionName = Request("LOAD")
            End If

            params.MessageId = GetParam(Of Integer)("MESSAGEID", 0)
            params.Param1 = GetParam(Of String)("PARAM1", "")
            params.Param2 = GetParam(Of String)("PARAM2", "")
            params.Param3 = GetParam(Of String)("PARAM3", "")
            params.PopUpConfigId = GetParam(Of Integer)("CFGID", 0)
            params.ProcessId = GetParam(Of Integer)("PROCESSOID", 0)
            params.RedirectPageId = GetParam(Of Integer)("REDIRECTPAGEID", 0)
            params.StepItemId = GetParam(Of Integer)("ETAPAITEMID", 0)

            params.Initialized = True

            ' With no explicit redirect page and no referrer, the page was not opened from another
            ' portal page, so the home page is used as the return target and closing redirects
            ' instead of closing the window.
            If params.RedirectPageId = 0 AndAlso Request.UrlReferrer Is Nothing Then
                params.RedirectPageId = Portal.Management.Settings.AppSettings.HomePageId
            End If


            RequestParams = params
        End If


    End Sub

    ''' <summary>
    ''' Numeric parameters are decoded with DecNumber, and a result of -1 becomes 0; string
    ''' parameters are decoded with DecQueryStr. When decoding throws, the raw value is logged as an
    ''' invalid parameter and the default is returned.
    ''' </summary>
    Private Function GetParam(Of T)(paramName As String, defaultvalue As T) As T
        If String.IsNullOrWhiteSpace(paramName) Then Return defaultvalue

        Try

            ' The branch is chosen by IsNumeric on the default value, not by T. Every caller here
            ' passes an Integer default for numbers and a String default for text.
            If IsNumeric(defaultvalue) Then
                Dim paramNison As Integer = Library.Encryption.DecNumber(Request(paramName))
                If paramNison = -1 Then paramNison = 0

                Return DirectCast(Convert.ChangeType(paramNison, GetType(Integer)), T)
            End If


            Return DirectCast(Convert.ChangeType(Library.Encryption.DecQueryStr(Request(paramName)), GetType(String)), T)

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Warning, NameOf(LorvavexItem), $"Invalid param value for {paramName}: [{Request(paramName)}]", EventCodes.WarningInvalidParameter, Nothing)
        End Try

        Return defaultvalue
    End Function

    ''' <summary>
    ''' At least one of step item, batch, process or item id must be present; otherwise the request
    ''' is logged and redirected with MISSINGPARAMETERS.
    ''' </summary>
    Private Function CheckLoadItem() As Boolean
        Dim qUserID As Integer = AdvancedManagement.UserInfoManager.CurrentUser.Id

        'Check for invalid paramams
        If AdvancedManagement.UserInfoManager.CurrentUser Is Nothing OrElse
                (RequestParams.StepItemId = 0 AndAlso
                RequestParams.BatchItems Is Nothing AndAlso
                RequestParams.ProcessId = 0 AndAlso
                RequestParams.ItemId = 0) Then
            Monitoring.Events.Raise(EventTypes.Warning, "Item Open", "ItemId or StepItem Id or ProcessId not provided on request !", EventCodes.WarningInvalidParameter, Nothing)
            Response.Redirect(Portal.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?ERRTYPE=MISSINGPARAMETERS")
            Return False
        End If

        ' When a step item is given, access depends only on CanExecuteStepItem, and the creation
        ' permission check below is not run.
        If RequestParams.StepItemId > 0 Then
            Return CanExecuteStepItem(RequestParams.StepItemId)
        End If

        ' A process id without an item id is a creation request, so the user must be allowed to
        ' create items in that process.
        If RequestParams.ProcessId > 0 AndAlso RequestParams.ItemId = 0 AndAlso Services.Manager.CheckCreateItem(qUserID, RequestParams.ProcessId) = False Then
            Monitoring.Events.Raise(EventTypes.SecurityWarning, "Item Open", $"The user [{qUserID}] cannot create an item for process [{RequestParams.ProcessId}] !", EventCodes.WarningInvalidParameter, Nothing)
            Response.Redirect(Portal.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?ERRTYPE=USERCANNOTCREATE")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns False after it has already cancelled or redirected. On postbacks of auto-detach
    ''' steps the hidden field written in PreRender allows a shortcut: when it decodes to the
    ''' requested id and the manager's current step item has the same id, the lookups below are
    ''' skipped. The field is empty on the first request, so there the full check always runs.
    ''' </summary>
    Private Function CanExecuteStepItem(testStepItemId As Integer) As Boolean
        'Check if the item was not canceled or processed
        If Not String.IsNullOrWhiteSpace(hidSIId.Value) AndAlso IsAutoDetach() AndAlso
                Library.Encryption.DecNumber(hidSIId.Value) = testStepItemId AndAlso
                MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.Id = testStepItemId Then Return True

        ' A step item that can no longer be read is treated as an execution that has ended; the
        ' user sees that message and the lookup is logged as a security warning.
        Dim StepItemInfo As EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(testStepItemId, True)
        If StepItemInfo Is Nothing Then
            CancelExec(Services.MngGlossary.GetText("execended"))
            Monitoring.Events.Raise(EventTypes.SecurityWarning, "Item Execution", $"The step info with the ID [{testStepItemId}] was not found !", EventCodes.WarningInvalidParameter, Nothing)
            Return False
        End If


        'Check if the item is not attached to other user
        If StepItemInfo.UsuVinculado > 0 AndAlso AdvancedManagement.UserInfoManager.CurrentUser.Id <> StepItemInfo.UsuVinculado Then
            Dim qUserName As String = "N/A"
            Dim qUser As DrataVia.Objects.User = UserManager.GetUser(StepItemInfo.UsuVinculado.ToString, False)
            If qUser IsNot Nothing Then
                qUserName = HttpUtility.JavaScriptStringEncode(qUser.FullName)
            End If
            CancelExec(String.Format(Services.MngGlossary.GetText("execuser"), qUserName))
            Monitoring.Events.Raise(EventTypes.SecurityWarning, "Item Execution", $"The step info with the ID [{testStepItemId}] is attached to other user !", EventCodes.WarningInvalidParameter, Nothing)
            Return False
        End If

        'check if the current user have access to the step item
        If Not (From ed As EtapaItemEditors In StepItemInfo.Users Where ed.UserId = AdvancedManagement.UserInfoManager.CurrentUser.Id
                Select ed).Any Then
            Dim values As New System.Text.StringBuilder
            values.AppendLine($"The user [{AdvancedManagement.UserInfoManager.CurrentUser.FullName}] does not have access to the item!")
            values.AppendLine($"StepID:{StepItemInfo.EtapaId} / ItemProcessId:{StepItemInfo.ItemProcessoId} / StepItemId:[{StepItemInfo.Id}]")

            Monitoring.Events.Raise(EventTypes.SecurityWarning, "Item Open", values.ToString, EventCodes.WarningInvalidParameter, Nothing)
            Response.Redirect(Portal.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?ERRTYPE=INVALIDUSERFORSTEP")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds tabs from the ";"-separated SecoesItem list in the popup configuration. Sections are
    ''' matched case-insensitively, unknown names are ignored, and the first tab added becomes the
    ''' default, except HOME, which sets the default to CREATE. For example "DETAILS;HISTORY" gives
    ''' two tabs with DETAILS as default, and "HOME;DETAILS" in a batch gives HOME first with CREATE
    ''' as default.
    ''' </summary>
    Private Sub PrepareTabs()
        rptTabs.Visible = PopUpConfig.UtilizarTabs

        If PopUpConfig.UtilizarTabs Then
            Dim tabsList As New List(Of TabItemConfig)
            Dim defaultTab As String = Nothing

            For Each section In PopUpConfig.SecoesItem.Split(";"c)
                ' A section whose command name is already in the list is not added twice.
                Dim qTabName As TabItemConfig = (From t As TabItemConfig In tabsList
                                                 Where t.CommandName = section.ToUpper
                                                 Select t).FirstOrDefault

                If qTabName Is Nothing Then
                    Dim found As Boolean = False
                    Select Case section.ToUpper()
                        Case "HOME"
                            ' HOME appears only for batch or create-only flows, where an exec
                            ' control is shown; it never sets found, so it does not compete with
                            ' CREATE for the default.
                            If (ListType = ListType.Batch OrElse ListType = ListType.CreateOnly) Then
                                tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("zhome"), "home", "HOME"))
                                If String.IsNullOrWhiteSpace(defaultTab) Then defaultTab = "CREATE"
                            End If
                        Case "DETAILS"
                            tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("details"), "details", "DETAILS"))
                            found = True
                        Case "HISTORY"
                            tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("history"), "history", "HISTORY"))
                            found = True
                        Case "ATTACHMENTS", "ATTACH"
                            tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("attachments"), "attachments", "ATTACHMENTS"))
                            found = True
                        Case "MSGS"
                            tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("messages"), "messages", "MSGS"))
                            found = True
                        Case "GPS"
                            ' The GPS tab is added only when the current item has at least one GPS
                            ' URL.
                            If CurrentItem IsNot Nothing AndAlso Services.GPS.ListURLs(CurrentItem.Id, 0).Any Then
                                tabsList.Add(New TabItemConfig(Services.MngGlossary.GetText("zgps"), "gps", "GPS"))
                                found = True
                            End If
                    End Select

                    If found AndAlso String.IsNullOrWhiteSpace(defaultTab) Then
                        defaultTab = section.ToUpper()
                    End If
                End If
            Next

            ' A read-only item opened for a specific message starts on the messages tab when that
            ' tab exists.
            If RequestParams.MessageId <> 0 AndAlso [ReadOnly] AndAlso tabsList.Any(Function(t) t.CommandName = "MSGS") Then defaultTab = "MSGS"

            CurrentTab = defaultTab

            ' When no tab qualifies, defaultTab stays Nothing, Navigate loads nothing, and every
            ' tab is shown as inactive.
            Navigate(defaultTab)

            rptTabs.DataSource = tabsList
            rptTabs.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Runs for each bound tab. Header, footer and separator rows are skipped because they have no
    ''' tabLink.
    ''' </summary>
    Private Sub rptTabs_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptTabs.ItemDataBound
        If e.Item.ItemType <> ListItemType.Item AndAlso e.Item.ItemType <> ListItemType.AlternatingItem Then Exit Sub

        Dim qTab As TabItemConfig = DirectCast(e.Item.DataItem, TabItemConfig)
        Dim qTabLink As LinkButton = DirectCast(e.Item.FindControl("tabLink"), LinkButton)

        qTabLink.CommandName = qTab.CommandName
        qTabLink.CommandArgument = "LOAD"

        ' HOME is highlighted when the current tab is CREATE, because both show the exec control.
        If CurrentTab = qTab.CommandName OrElse ("CREATE".Equals(CurrentTab) AndAlso "HOME".Equals(qTab.CommandName)) Then
            qTabLink.CssClass = $"{qTab.CSSClass} active"
        Else
            qTabLink.CssClass = qTab.CSSClass
        End If

        qTabLink.Text = qTab.Name
    End Sub


    ''' <summary>
    ''' Dynamic controls are not kept by ASP.NET, so they must be re-created with the same IDs on
    ''' every postback for their posted values and events to bind. The manager is reattached first
    ''' because loading a control reads its current item, and step items are checked again for
    ''' access.
    ''' </summary>
    Private Sub ProcessPostBack()
        ReloadManager()

        If EtapaItemId = 0 OrElse CanExecuteStepItem(EtapaItemId) Then
            If Not String.IsNullOrWhiteSpace(LoadedExecControl) Then
                CarregaControle(LoadedExecControl)
            End If

            If Not String.IsNullOrWhiteSpace(LoadedDetailControl) Then
                CarregaDetalhe(LoadedDetailControl)
            End If
        End If
    End Sub

    Private myPageLoaded As Boolean
    ''' <summary>
    ''' LoadComplete runs after every Load handler, so the exec control added during Load is
    ''' initialised here exactly once unless the item changes.
    ''' </summary>
    Private Sub ItemProcesso_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        myPageLoaded = True

        InitializeControl()
    End Sub

    ''' <summary>
    ''' Fills the header: window title, step name, item id with optional counter, and subprocess.
    ''' For process "Orders" and an item named "A-1", the title becomes "Orders - A-1". It does
    ''' nothing once processing has finished.
    ''' </summary>
    Private Sub LoadPageItem()
        If Finalizado Then Exit Sub

        PageTitle = $"{MyManager.CurrentItem.ExecParams.ItemInfo.Processo.Nome} - {CurrentItemInfo.Name}"

        ' Without a step name both the label and the value are hidden, so no empty "Step:" line is
        ' shown.
        If CurrentStep IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CurrentStep.Nome) Then
            etapainfo.Text = CurrentStep.Nome
        Else
            etapalbl.Visible = False
            etapainfo.Visible = False
        End If

        If MyManager.CurrentItem.ExecParams IsNot Nothing AndAlso
            MyManager.CurrentItem.ExecParams.ItemInfo IsNot Nothing AndAlso
            MyManager.CurrentItem.ExecParams.ItemInfo.Processo IsNot Nothing AndAlso
            MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso IsNot Nothing Then

            itemidinfo.Text = MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id.ToString
            ' The counter is appended only when the process shows ids and uses a counter. For item
            ' 123 with counter 45 the text becomes "123 - <counter label>: 45".
            If Not MyManager.CurrentItem.ExecParams.ItemInfo.Processo.RemoverId AndAlso MyManager.CurrentItem.ExecParams.ItemInfo.Processo.UseCounter Then
                itemidinfo.Text += String.Format(" - {0}: {1}", Services.MngGlossary.GetText("counter"), MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.CounterId.ToString)
            End If


            ' The subprocess line is shown only for a step item inside a subprocess that can be
            ' read; it shows the subprocess title, or its identifier when the title is blank.
            If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.SubProcessId > 0 Then
                phsubprocess.Visible = True
                lblSubProcessTitle.Text = Services.MngGlossary.GetText("subprocess") & ":&nbsp;"

                Dim qSubProcess As IWSubprocess = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetInfo(MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.SubProcessId)
                If qSubProcess Is Nothing Then
                    phsubprocess.Visible = False
                ElseIf Not String.IsNullOrWhiteSpace(qSubProcess.Title) Then
                    lblSubProcess.Text = qSubProcess.Title
                Else
                    lblSubProcess.Text = qSubProcess.Identifier
                End If
            Else
                phsubprocess.Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Base URL for reopening this page with the same popup configuration and return page. It
    ''' always ends with "&amp;", so the caller appends the next parameter directly.
    ''' </summary>
    Private Function GetExecURL() As String
        Dim redirectUrl As String = $"~/WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx?CFGID={Library.Encryption.EncNumber(PopUpConfig.ConfigId)}&"

        If RequestParams.RedirectPageId > 0 Then redirectUrl &= $"REDIRECTPAGEID={Library.Encryption.EncNumber(RequestParams.RedirectPageId)}&"

        Return redirectUrl
    End Function

    ''' <summary>
    ''' Nothing when no return page is known, which makes the callers close the window instead of
    ''' redirecting. When the work area has cached a LOADSTATE flag set to true, LOADSTATE=1 is
    ''' added so that page restores its state.
    ''' </summary>
    Private Function GetReturnURL() As String
        If RequestParams.RedirectPageId = 0 Then Return Nothing

        If CacheManagement.CacheContains("WFAreaTrabalho.ascx_LOADSTATE") AndAlso Boolean.Parse(CacheManagement.GetFromCache("WFAreaTrabalho.ascx_LOADSTATE").ToString) Then
            Return $"{Portal.Management.PortalPage.GetURL(RequestParams.RedirectPageId)}?LOADSTATE=1"
        Else
            Return $"{Portal.Management.PortalPage.GetURL(RequestParams.RedirectPageId)}"
        End If

    End Function

#End Region

#Region "Form Handlers"

    ''' <summary>
    ''' Chained step items take priority: when any exist, the page redirects to the first one and
    ''' does nothing else. Otherwise it hides both placeholders, releases an auto-detach step, and
    ''' either redirects or closes through client script, with an optional alert. Exceptions are
    ''' logged only, so the page still renders.
    ''' </summary>
    Private Sub CloseWindow(Optional Mensagem As String = "", Optional redirectURL As String = Nothing)
        Try
            If Not String.IsNullOrWhiteSpace(RequestParams.ChainedStepItems) Then
                ' The parameter is "|"-separated; blanks, zeros and ids already queued are
                ' skipped, so "|15|22|15" gives 15 and 22. A segment that is not a number throws
                ' and ends in the catch below.
                Dim chainedItems As String() = RequestParams.ChainedStepItems.Split("|"c)
                For i As Integer = 0 To UBound(chainedItems)
                    If String.IsNullOrWhiteSpace(chainedItems(i)) = False AndAlso CType(chainedItems(i), Integer) <> 0 AndAlso Not _ChainedIds.Contains(CType(chainedItems(i), Integer)) Then
                        _ChainedIds.Add(CType(chainedItems(i), Integer))
                    End If
                Next
            End If

            If _ChainedIds.Count > 0 Then
                ' The first id becomes the next ETAPAITEMID and the rest are passed on in the same
                ' format. For queued ids 15, 22 and 30 the URL gets ETAPAITEMID for 15 and
                ' CHAINEDITEMS encoding "|22|30".
                Dim execUrl As String = $"{GetExecURL()}ETAPAITEMID={Library.Encryption.EncNumber(_ChainedIds(0))}"

                If _ChainedIds.Count > 1 Then
                    Dim chainedItems As String = String.Empty
                    For i As Integer = 1 To _ChainedIds.Count - 1
                        chainedItems &= $"|{_ChainedIds(i)}"
                    Next
                    execUrl &= $"&CHAINEDITEMS={Library.Encryption.EncQueryStr(chainedItems)}"
                End If

                ' Passing False does not end the response, so the rest of the page life cycle,
                ' including PreRender, still runs.
                Response.Redirect(execUrl, False)
            Else
                phExec.Visible = False
                phDetails.Visible = False

                ' An auto-detach step is released for the current user when the window closes;
                ' creation flows skip this.
                If IsCreation = False Then
                    If IsAutoDetach() Then
                        Dim qCurrentStep As EtapaItem = MyManager?.CurrentItem?.ExecParams?.ItemInfo?.EtapaItem

                        If qCurrentStep IsNot Nothing Then
                            Services.Engine.DesvinculaItem(qCurrentStep.Id, Portal.Management.Settings.CurrentUser.Id)
                        End If
                    End If
                End If


                Dim returnUrl As String = GetReturnURL()
                ' An explicit redirect URL from the caller overrides the return page.
                If Not String.IsNullOrWhiteSpace(redirectURL) Then returnUrl = redirectURL

                If Not String.IsNullOrWhiteSpace(returnUrl) Then
                    If String.IsNullOrWhiteSpace(Mensagem) Then
                        Response.Redirect(returnUrl, False)
                    Else
                        ' With a message, navigation happens in the browser after the alert
                        ' instead of through a server redirect.
                        Page.ClientScript.RegisterStartupScript(GetType(String), "RedWindow", $"alert('{Mensagem}');window.location = '{returnUrl}';", True)
                    End If
                Else
                    If String.IsNullOrWhiteSpace(Mensagem) Then
                        ' With no return page the window is closed by the client CloseWindow
                        ' function, after an alert when there is a message.
                        Page.ClientScript.RegisterStartupScript(GetType(String), "Close", "CloseWindow();", True)
                    Else
                        Page.ClientScript.RegisterStartupScript(GetType(String), "Close", "alert('" + Mensagem + "');" + "CloseWindow();", True)
                    End If
                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Warning, "Item Close", ex.ToString, EventCodes.WarningInvalidParameter, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Same ending as CloseWindow but without chained items or releasing the step.
    ''' CanExecuteStepItem uses it when a step cannot be opened.
    ''' </summary>
    Private Sub CancelExec(retMessage As String)
        Try
            Dim returnUrl As String = GetReturnURL()

            If Not String.IsNullOrWhiteSpace(returnUrl) Then
                If String.IsNullOrWhiteSpace(retMessage) Then
                    Response.Redirect(returnUrl, False)
                Else
                    Page.ClientScript.RegisterStartupScript(GetType(String), "RedWindow", $"alert('{retMessage}');window.location = '{returnUrl}';", True)
                End If
            Else
                If String.IsNullOrWhiteSpace(retMessage) Then
                    Page.ClientScript.RegisterStartupScript(GetType(String), "Close", "CloseWindow();", True)
                Else
                    Page.ClientScript.RegisterStartupScript(GetType(String), "Close", "alert('" + retMessage + "');" + "CloseWindow();", True)
                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Warning, "Cancel Exec", ex.ToString, EventCodes.WarningInvalidParameter, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' PrepareRender runs first so the close button and scripts reflect the final state of the
    ''' request.
    ''' </summary>
    Private Sub ItemProcesso_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        PrepareRender()

        If MyManager IsNot Nothing Then
            ' The handlers are removed before the manager is stored in LorvavexManager, so the
            ' persisted manager keeps no delegates pointing at this page instance; ReloadManager
            ' adds them again on the next postback.
            RemoveHandler MyManager.LoadControl, AddressOf ManagerLoadControl
            RemoveHandler MyManager.LoadControlLote, AddressOf ManagerLoadControlLote
            RemoveHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado


            LorvavexManager = MyManager

            ' Records the held step item so that CanExecuteStepItem can accept the next postback
            ' for the same step without reading it again.
            If IsAutoDetach() Then
                hidSIId.Value = Library.Encryption.EncNumber(MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.Id)
            End If
        End If
    End Sub

#End Region

#Region "Control Management"

    ''' <summary>
    ''' During creation the new item is deleted before the error is shown, using the given item
    ''' workflow id or, when it is 0, the current item's id. Outside creation it only closes with
    ''' the execution error message.
    ''' </summary>
    Private Sub RetornaErro(Optional ItemWorkflowId As Integer = 0)
        If IsCreation Then
            If ItemWorkflowId > 0 Then
                Services.ItemWorkflow.Delete(ItemWorkflowId)
            Else
                Services.ItemWorkflow.Delete(MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id)
            End If
        End If

        CloseWindow(Services.MngGlossary.GetText("errexec"))
    End Sub

    ''' <summary>
    ''' Publishes the item info and execution parameters in the request context under WFLParams and
    ''' WFLExecParams before a control is loaded, so they are already in place when the control is
    ''' created and initialised. Nothing is published while any link of the chain is missing.
    ''' </summary>
    Private Sub LoadContext()
        If MyManager IsNot Nothing AndAlso MyManager.CurrentItem IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams.ItemInfo IsNot Nothing Then
            Services.Engine.UpdateSubProcessInfo(MyManager.CurrentItem.ExecParams.ItemInfo)
            Library.Context.SetContextValue("WFLParams", MyManager.CurrentItem.ExecParams.ItemInfo)
            Library.Context.SetContextValue("WFLExecParams", MyManager.CurrentItem.ExecParams)
        End If
    End Sub

#Region "   Close buttons handlers"
    ''' <summary>
    ''' Cancel from either close button. A creation, or the creation or decision control, goes
    ''' through the CANCEL return so a new item can be deleted. Other itemprocesso controls just
    ''' close. A module control is cancelled as an activity: each batch item is cancelled, or a
    ''' single cancel is sent with no outputs.
    ''' </summary>
    Private Sub CancelItem()
        If IsCreation Then
            TrataRetorno("CANCEL")
        ElseIf LoadedExecControl.ToLower.StartsWith("itemprocesso/") Then
            If LoadedExecControl.ToLower.StartsWith("itemprocesso/criacao") OrElse LoadedExecControl.ToLower.StartsWith("itemprocesso/decisoes") Then
                TrataRetorno("CANCEL")
            Else
                CloseWindow()
            End If
        Else
            If ItensLote IsNot Nothing Then
                Dim ReturnValues As New List(Of Processamento.RetornoLote)
                For i As Integer = 0 To ItensLote.Count - 1
                    ReturnValues.Add(New Processamento.RetornoLote(ItensLote(i), RetornoAtividade.Cancelar))
                Next
                TrataRetorno(ReturnValues)
            Else
                TrataRetorno(RetornoAtividade.Cancelar, New List(Of Integer))
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' When the portal keeps view state in session, the page state, including the manager, is
    ''' stored server-side instead of in the hidden field.
    ''' </summary>
    Protected Overrides ReadOnly Property PageStatePersister() As PageStatePersister
        Get
            ' Return the custom PageStatePersister returned by the Adapter. 
            If Portal.Management.Settings.AppSettings.ViewstateType = Portal.ValueObjects.Settings.ViewStateTypes.Session Then
                Return New SessionPageStatePersister(Me)
            Else
                Return MyBase.PageStatePersister
            End If
        End Get
    End Property

#Region "   Tab Navigation"
    ''' <summary>
    ''' Tab clicks carry the tab's CommandName, so the repeater command maps directly to a section.
    ''' </summary>
    Private Sub rptTabs_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptTabs.ItemCommand
        Navigate(e.CommandName)
    End Sub

    ''' <summary>
    ''' CREATE and HOME bring back the exec control; every other known name loads its detail control
    ''' and hides the exec control. An unknown name loads nothing but is still marked as the current
    ''' tab.
    ''' </summary>
    Private Sub Navigate(navItem As String)
        Select Case navItem
            Case "CREATE"
                EscondeDetalhes()
            Case "HOME"
                EscondeDetalhes()
            Case "DETAILS"
                CarregaDetalhe("itemprocesso/detalhes.ascx")
            Case "HISTORY"
                CarregaDetalhe("itemprocesso/historico.ascx")
            Case "ATTACHMENTS", "ATTACH"
                CarregaDetalhe("itemprocesso/anexos.ascx")
            Case "MSGS"
                CarregaDetalhe("itemprocesso/mensagens.ascx")
            Case "GPS"
                CarregaDetalhe("itemprocesso/gps.ascx")
        End Select

        AjustaSelecionado(navItem)
    End Sub


    ''' <summary>
    ''' Adds "active" to the matching tab and removes it from the others; for example "details
    ''' active" becomes "details".
    ''' </summary>
    Private Sub AjustaSelecionado(navItem As String)
        For Each tab As RepeaterItem In rptTabs.Items
            Dim LinkTab As LinkButton = DirectCast(tab.FindControl("tabLink"), LinkButton)
            If LinkTab.CommandName = navItem Then
                If Not LinkTab.CssClass.Contains("active") Then
                    LinkTab.CssClass += " active"
                End If
            Else
                LinkTab.CssClass = LinkTab.CssClass.Replace("active", String.Empty).Trim
            End If
        Next

        CurrentTab = navItem
    End Sub
#End Region

    ''' <summary>
    ''' Creates a new item and loads the creation control. IsCreation is true unless the process
    ''' keeps items, which lets cancel and error paths delete the new item. Known error messages
    ''' from CreateItem close the window with a matching text; any other exception is only logged.
    ''' Both failure paths return False.
    ''' </summary>
    Private Function TrataCriacao(ProcessoId As Integer, AreaId As Integer, newItemName As String, prioridade As Integer, status As String, param1 As String, param2 As String, param3 As String) As Boolean
        Try
            Dim qProcess As Processo = Services.Processo.GetInfo(ProcessoId)

            IsCreation = (Not qProcess.KeepItem)

            MyManager.CreateItem(Portal.Management.Settings.CurrentUser.Id, ProcessoId, Portal.Management.Settings.CurrentUser.Location, AreaId, newItemName, prioridade, status, param1, param2, param3)
            CarregaControle("itemprocesso/criacao.ascx")
            CurrentTab = "HOME"

            Return True

        Catch ex As Exception
            If ex.Message = "ERROR" Then
                CloseWindow(Services.MngGlossary.GetText("errcreate"))
            ElseIf ex.Message = "INACTIVE" Then
                CloseWindow(Services.MngGlossary.GetText("errinactive"))
            ElseIf ex.Message = "INVALIDPROCESS" Then
                CloseWindow(Services.MngGlossary.GetText("errinvproc"))
            ElseIf ex.Message = "INVALIDUSER" Then
                CloseWindow(Services.MngGlossary.GetText("errinvusr"))
            Else
                Monitoring.Events.Raise(EventTypes.Error, "Workflow Item", ex.ToString, EventCodes.ErrorESB, Nothing)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks the flow by precedence: an item id opens read-only, then a batch, then a step item
    ''' with a decision, then a step item alone, then a process id for creation. When none of them
    ''' is present it returns False.
    ''' </summary>
    Private Function SetupManager() As Boolean
        If Portal.Management.Settings.CurrentUser Is Nothing OrElse Portal.Management.Settings.CurrentUser.Id = 0 Then CloseWindow() : Return False

        ' A new manager for the current user on the item interface; its handlers must be attached
        ' before any call that can raise its events.
        MyManager = New Services.Manager(Portal.Management.Settings.CurrentUser.Id, InterfaceType.Item)
        AddHandlers()

        If RequestParams.ItemId <> 0 Then
            ' ListAll is the default; the ACTION parameter can switch it to observers or panel,
            ' and unknown values keep ListAll.
            ListType = ListType.ListAll

            If Not String.IsNullOrWhiteSpace(RequestParams.ListType) Then
                Select Case RequestParams.ListType.ToUpper
                    Case "MYPROCESSES"
                        ListType = ListType.ListAll
                    Case "OBSERVERS"
                        ListType = ListType.Observers
                    Case "PANEL"
                        ListType = ListType.Panel
                End Select
            End If

            MyManager.AddReadOnlyItem(RequestParams.ItemId, RequestParams.ProcessId)
            [ReadOnly] = True

            If RequestParams.MessageId <> 0 Then
                Navigate("MSGS")
            Else
                Navigate("DETAILS")
            End If

            Return True
        End If

        If Not String.IsNullOrWhiteSpace(RequestParams.BatchItems) Then
            ListType = ListType.Batch
            Return TrataLote(RequestParams.BatchItems)
        End If

        ' A step item with a decision runs right away as a one-item batch, marked LoteUnico. The
        ' workflow runs only when CheckItemPermissions passes, but the result is True either way
        ' because that method already closes the window when it fails.
        If RequestParams.StepItemId <> 0 AndAlso RequestParams.DecisionId <> 0 Then
            ListType = ListType.Batch
            ' A step item whose item is gone was already handled, so the user gets the
            ' duplicate-action message instead of running it again.
            If HasBeenProcessed(RequestParams.StepItemId) Then
                CloseWindow(Services.MngGlossary.GetText("dupaction"))
                Return False
            Else
                LoteUnico = True
                MyManager.AddItem(RequestParams.StepItemId, RequestParams.DecisionId)
                If CheckItemPermissions() Then
                    MyManager.ExecWorkflow()
                End If

                Return True
            End If
        End If

        If RequestParams.StepItemId <> 0 Then
            ListType = ListType.Batch
            If HasBeenProcessed(RequestParams.StepItemId) Then
                CloseWindow(Services.MngGlossary.GetText("dupaction"))
                Return False
            Else
                MyManager.AddItem(RequestParams.StepItemId, 0)
                ' Automatic steps run at once; other steps show the decision control on the HOME
                ' tab. The permission result is returned afterwards.
                If CurrentStep.TipoEtapa = TipoEtapa.AutomaticExecution Then
                    MyManager.ExecWorkflow()
                Else
                    CarregaControle("itemprocesso/decisoes.ascx")
                    CurrentTab = "HOME"
                End If

                Return CheckItemPermissions()
            End If
        End If

        If RequestParams.ProcessId <> 0 Then
            ListType = ListType.CreateOnly

            ' When a start threshold is configured, the cache key is built from the client
            ' address, the user GUID and the process. A cached step item id means an item was
            ' created very recently for the same key; the request then waits five seconds, turns
            ' into opening that step item, and recurses, where the step item branch now applies.
            Dim thresholdKey As String = String.Empty
            If Library.Settings.GetSetting(Of Integer)("Lorvavex.StartItem.StartThreshold", 0) > 0 Then
                thresholdKey = $"Lorvavex.StartThreshold.{System.Web.HttpContext.Current.Request.UserHostAddress}.{AdvancedManagement.UserInfoManager.CurrentUser.Guid}.{RequestParams.ProcessId}"
                If CacheManagement.GetFromCache(thresholdKey) IsNot Nothing AndAlso CType(CacheManagement.GetFromCache(thresholdKey), Integer) > 0 Then
                    Dim updatedParams As ReqParams = RequestParams
                    updatedParams.StepItemId = CType(CacheManagement.GetFromCache(thresholdKey), Integer)
                    RequestParams = updatedParams
                    Threading.Thread.Sleep(5000)
                    Return SetupManager()
                End If
            End If

            Dim qResult As Boolean = TrataCriacao(RequestParams.ProcessId, RequestParams.AreaId, RequestParams.ItemName, 0, RequestParams.ItemStatus, RequestParams.Param1, RequestParams.Param2, RequestParams.Param3)

            ' After a creation that produced a step item, its id is cached under the key. The
            ' configured time is capped at 5, so 30 becomes 5 and 3 stays 3. The entry is written
            ' only when none is cached yet.
            If qResult AndAlso Not String.IsNullOrWhiteSpace(thresholdKey) AndAlso MyManager.CurrentItem IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams.ItemInfo IsNot Nothing AndAlso MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem IsNot Nothing AndAlso CType(CacheManagement.GetFromCache(thresholdKey), Integer) <= 0 Then
                Dim thresholdTime As Integer = Library.Settings.GetSetting(Of Integer)("Lorvavex.StartItem.StartThreshold", 0)
                thresholdTime = CInt(IIf(thresholdTime > 5, 5, thresholdTime))

                CacheManagement.SaveToCache(thresholdKey, MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.Id, thresholdTime, Nothing)
            End If

            Return qResult
        End If

            Return False
    End Function

    ''' <summary>
    ''' Missing step data closes with the execution error, and a step attached to another user
    ''' closes with the duplicate-action message. A step attached to the current user passes without
    ''' the editor check. Otherwise every editor becomes a "u&lt;id&gt;;" role, for example "u4;u9;"
    ''' for editors 4 and 9, and the current user must match one of them.
    ''' </summary>
    Private Function CheckItemPermissions() As Boolean
        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem Is Nothing Then
            CloseWindow(Services.MngGlossary.GetText("errexec"))
            Return False
        End If

        ' UsuVinculado is a user id, so any nonzero value counts as attached here.
        If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.UsuVinculado AndAlso Portal.Management.Settings.CurrentUser.Id <> MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.UsuVinculado Then
            CloseWindow(Services.MngGlossary.GetText("dupaction"))
            Return False
        End If

        If MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.UsuVinculado Then Return True

        Dim groupstring As String = ""
        Dim ets As IEnumerable(Of EtapaItemEditors) = Services.ItemProcesso.EtapaItem.ListEditors(MyManager.CurrentItem.ExecParams.ItemInfo.EtapaItem.Id)

        For ct As Integer = 0 To ets.Count - 1
            groupstring &= "u" & ets(ct).UserId & ";"
        Next

        If Not Portal.PortalCore.Security.User.IsInRoles(groupstring, True, False) Then
            CloseWindow()
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' True when the step item, its item process or that process's item can no longer be found,
    ''' meaning there is nothing left to execute.
    ''' </summary>
    Private Function HasBeenProcessed(EtapaItemId As Integer) As Boolean
        Dim qStep As EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)

        If qStep Is Nothing Then Return True

        Dim qProcess As IWItemProcesso = Services.ItemProcesso.GetInfo(qStep.ItemProcessoId)

        If qProcess Is Nothing Then Return True

        Return (qProcess.Item Is Nothing)
    End Function


    ''' <summary>
    ''' Does nothing before LoadComplete unless forced, and nothing after processing finished. The
    ''' key combines the control path, the activity id and any subprocess, for example
    ''' "modules/x.ascx.17.3". The same key as last time means the control was already initialised
    ''' for this activity, and force clears the stored key so it runs again.
    ''' </summary>
    Private Sub InitializeControl(Optional forceInitialize As Boolean = False)
        If (myPageLoaded = False AndAlso forceInitialize = False) OrElse Finalizado Then Exit Sub

        Dim currentPostBackIdentifier As String
        If ItemParams Is Nothing Then
            currentPostBackIdentifier = LoadedExecControl
        ElseIf ItemParams.EtapaItem IsNot Nothing AndAlso ItemParams.EtapaItem.SubProcessId > 0 Then
            currentPostBackIdentifier = $"{LoadedExecControl}.{ItemParams.AtividadeId.ToString}.{ItemParams.EtapaItem.SubProcessId}"
        Else
            currentPostBackIdentifier = $"{LoadedExecControl}.{ItemParams.AtividadeId.ToString}"
        End If

        If forceInitialize Then LastPostBackIdentifier = String.Empty

        If LastPostBackIdentifier = currentPostBackIdentifier Then
            Exit Sub
        Else
            LastPostBackIdentifier = currentPostBackIdentifier
        End If

        ' The exec control is always added with the ID WFControl, so it is found here whatever
        ' type it is.
        Dim itemExec As UserControl = DirectCast(phExec.FindControl("WFControl"), UserControl)

        If itemExec Is Nothing Then Exit Sub

        ' The interfaces are tested in order and the first match wins: a batch control gets the
        ' stored items, a module gets the item parameters and ParamId, and an item load control is
        ' told that loading is complete.
        If itemExec.GetType.GetInterface("IWFLLote") IsNot Nothing Then
            If ItensLote IsNot Nothing Then
                DirectCast(itemExec, IWFLLote).ProcessItems(ItensLote)
            End If
        ElseIf itemExec.GetType.GetInterface("IWFLModule") IsNot Nothing Then
            DirectCast(itemExec, IWFLModule).Initialize(ItemParams, ParamId)
        ElseIf itemExec.GetType.GetInterface("IWFItemLoadControl") IsNot Nothing Then
            DirectCast(itemExec, IWFItemLoadControl).LoadComplete()
        End If
    End Sub

#Region "   Handlers do Manager"
    ''' <summary>
    ''' Must run at the start of each postback, before any manager call, so the events raised while
    ''' re-creating controls reach this page.
    ''' </summary>
    Private Sub ReloadManager()
        MyManager = LorvavexManager
        AddHandlers()
    End Sub

    Private Sub AddHandlers()
        AddHandler MyManager.LoadControl, AddressOf ManagerLoadControl
        AddHandler MyManager.LoadControlLote, AddressOf ManagerLoadControlLote
        AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
    End Sub

    ''' <summary>
    ''' Rebuilds the header and tabs first when the manager switched to another item process, then
    ''' loads the module control for the activity.
    ''' </summary>
    Private Sub ManagerLoadControl(ControlName As String, ParamId As Integer, ByRef Item As ItemParametro)
        VerifyLastItem(Item)
        CarregaControle(ControlName, ParamId, Item)
        PrepareTabs()
    End Sub

    ''' <summary>
    ''' A batch control is loaded first. When every item belongs to the same item process the page
    ''' behaves like a single item; otherwise tabs are hidden and batch mode is set.
    ''' </summary>
    Private Sub ManagerLoadControlLote(ControlName As String, Itens As List(Of ItemParametro))
        CarregaControle(ControlName, Itens)

        ' For example, three parameters that all point to item process 5 give a distinct count of
        ' 1.
        If (From i In Itens Select i.ItemProcesso.Id).Distinct.ToArray.Count = 1 Then
            VerifyLastItem(Itens.Item(0))
            PrepareTabs()
        Else
            execucaoLote = True
            rptTabs.Visible = False

            ChangeHeader(Itens)
        End If

    End Sub

    ''' <summary>
    ''' Resets LastItemIdLoaded to 0 so the next single-item load always redraws the header.
    ''' </summary>
    Private Sub ChangeHeader(Itens As List(Of ItemParametro))
        Dim Items As New List(Of Integer)
        Dim itemNumber As Integer

        For i As Integer = 0 To Itens.Count - 1
            ' The number per item is the counter when the process uses one, otherwise the item id,
            ' and each number is kept once.
            If Itens(i).Processo.UseCounter Then
                itemNumber = Itens(i).ItemProcesso.CounterId
            Else
                itemNumber = Itens(i).ItemProcesso.Item.Id
            End If
            If Not Items.Contains(itemNumber) Then
                Items.Add(itemNumber)
            End If
        Next
        LastItemIdLoaded = 0
    End Sub

    ''' <summary>
    ''' Clearing LastPostBackIdentifier makes InitializeControl run again for the new item even when
    ''' the control and activity keys match the previous item.
    ''' </summary>
    Private Sub VerifyLastItem(Item As ItemParametro)
        If Item.ItemProcesso.Id <> LastItemIdLoaded Then
            LastPostBackIdentifier = String.Empty
            LoadPageItem()
            PrepareTabs()
            LastItemIdLoaded = Item.ItemProcesso.Id
        End If
    End Sub


    ''' <summary>
    ''' Handles the end of a manager run. Chained step items are queued first, so any later
    ''' CloseWindow redirects to them. A single item, unless it was a one-item decision batch with
    ''' no pending decision, is either handled as an error, continued with a pending decision, or
    ''' closed. Several items, or that one-item batch, end with a summary alert or a silent close.
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ReturnMessage As String)
        Finalizado = True

        Dim ReturnedValues As RetornoProcessamento = DirectCast(Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage), RetornoProcessamento)

        Dim ProcessedCount As Integer = ReturnedValues.ProcessedCount

        ' The reported count can include several returns for the same item, so it is recounted by
        ' distinct ItemId; returns for items 7, 7 and 8 count as 2.
        If ProcessedCount > 1 Then
            Dim pcCount As New List(Of Integer)
            For Each item As ItemRetorno In ReturnedValues.Items
                If Not pcCount.Contains(item.ItemId) Then
                    pcCount.Add(item.ItemId)
                End If
            Next

            ProcessedCount = pcCount.Count
        End If


        TrataEncadeamentos(ReturnedValues)

        If ProcessedCount < 2 AndAlso (LoteUnico = False OrElse Not String.IsNullOrWhiteSpace(PendingDecision)) Then

            ' A single error or interface error rolls back a creation through RetornaErro, using
            ' the id of the first returned item.
            If ReturnedValues.InterfaceErrorItemCount = 1 Or ReturnedValues.ErrorItemCount = 1 Then
                RetornaErro(ReturnedValues.Items(0).ItemId)

            ElseIf Not String.IsNullOrWhiteSpace(PendingDecision) Then
                LoadedExecControl = String.Empty

                phExec.Controls.Clear()

                ' PendingDecision looks like "12;ITEM34" once the creation control's "DEC" prefix
                ' is removed. The part after ";" gives item process 34, whose step items are
                ' listed, and the part before it gives decision 12.
                Dim StepItems As IEnumerable(Of EtapaItem) = Services.ItemProcesso.EtapaItem.List(CInt(PendingDecision.Split(";"c)(1).Replace("ITEM", "")), -1, False, 0, Nothing)

                ' The decision can only be applied when the new item has exactly one step item;
                ' anything else is treated as an error.
                If StepItems.Count <> 1 Then
                    RetornaErro()
                    Exit Sub
                End If

                Dim DecisionId As Integer = CInt(PendingDecision.Split(";"c)(0).Replace("DEC", ""))

                MyManager.AddItem(StepItems(0).Id, DecisionId)
                PendingDecision = ""
                ' Cleared so the controls and events raised by the new run are processed in this
                ' request.
                Finalizado = False
                MyManager.ExecWorkflow()

            Else
                CloseWindow()

            End If
        Else
            ' With no cancels or errors and the HideBatchAlert setting on, the window closes
            ' without a summary.
            If ReturnedValues.CancelledItemCount < 1 AndAlso ReturnedValues.ErrorItemCount < 1 AndAlso Library.Settings.GetSetting(Of Boolean)("WFWorkflow.HideBatchAlert", False) Then
                CloseWindow()
            Else

                ' The summary uses "\n" escape sequences because it ends up inside a JavaScript
                ' alert string, and every item name is JavaScript-encoded for the same reason.
                Dim msg As New System.Text.StringBuilder

                If ReturnedValues.SuccessItemCount > 0 Then

                    msg.AppendFormat("{0} : \n", Services.MngGlossary.GetText("procitems"))

                    Dim successItems = (From itemLista As ItemRetorno In ReturnedValues.Items
                                       Where itemLista.StatusRetorno = Constantes.StatusProcessamento.Sucesso)

                    For i As Integer = 0 To successItems.Count - 1
                        msg.AppendFormat("   . {0}\n", HttpUtility.JavaScriptStringEncode(successItems(i).ItemName))
                    Next

                    msg.Append("\n")
                End If

                If ReturnedValues.CancelledItemCount > 0 Then

                    msg.AppendFormat("{0} : \n", Services.MngGlossary.GetText("cancitems"))

                    Dim cancelledItems = (From itemLista As ItemRetorno In ReturnedValues.Items
                                          Where itemLista.StatusRetorno = Constantes.StatusProcessamento.Cancelado)

                    For i As Integer = 0 To cancelledItems.Count - 1
                        msg.AppendFormat("   . {0}\n", HttpUtility.JavaScriptStringEncode(cancelledItems(i).ItemName))
                    Next

                    msg.Append("\n")
                End If

                If ReturnedValues.ErrorItemCount > 0 Then
                    msg.AppendFormat("{0} : \n", Services.MngGlossary.GetText("erritems"))

                    Dim errorItems = (From itemLista As ItemRetorno In ReturnedValues.Items
                                      Where itemLista.StatusRetorno = Constantes.StatusProcessamento.Erro Or itemLista.StatusRetorno = Constantes.StatusProcessamento.ErroInterface)

                    For i As Integer = 0 To errorItems.Count - 1
                        msg.AppendFormat("   . {0}\n", HttpUtility.JavaScriptStringEncode(errorItems(i).ItemName))
                    Next

                    msg.Append("\n")
                End If

                CloseWindow(msg.ToString)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Only returns with Chained status and non-empty ReturnParams are used. Their "|"-separated
    ''' ids are queued unless they are zero, still pending in the manager, or already queued.
    ''' </summary>
    Private Sub TrataEncadeamentos(returnedValues As RetornoProcessamento)
        If returnedValues Is Nothing OrElse returnedValues.Items Is Nothing OrElse returnedValues.Items.Count = 0 Then Exit Sub

        For Each itemreturn As ItemRetorno In returnedValues.Items
            If itemreturn.StatusRetorno = Constantes.StatusProcessamento.Chained AndAlso Not String.IsNullOrWhiteSpace(itemreturn.ReturnParams) Then

                Dim ChainedItems As String() = itemreturn.ReturnParams.Split(CChar("|"))
                For i As Integer = 0 To UBound(ChainedItems)
                    If String.IsNullOrWhiteSpace(ChainedItems(i)) = False AndAlso CType(ChainedItems(i), Integer) <> 0 AndAlso Not MyManager.IsStepItemPending(CType(ChainedItems(i), Integer)) AndAlso Not _ChainedIds.Contains(CType(ChainedItems(i), Integer)) Then
                        _ChainedIds.Add(CType(ChainedItems(i), Integer))
                    End If
                Next
            End If
        Next
    End Sub
#End Region

#End Region

#Region "Dynamic Load of Module"

    ''' <summary>
    ''' Loads a control from the wfworkflow folder. For example "ItemProcesso/Decisoes.ascx" becomes
    ''' "&lt;modules path&gt;wfworkflow/itemprocesso/decisoes.ascx", and LoadedExecControl keeps
    ''' "itemprocesso/decisoes.ascx" for re-creation on postback. The context is published before
    ''' the control is loaded.
    ''' </summary>
    Private Sub CarregaControle(NomeControle As String, Optional forceInitialize As Boolean = False)
        LoadContext()
        NomeControle = NomeControle.ToLower
        If Not NomeControle.StartsWith(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower) Then
            NomeControle = Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/" & NomeControle
            NomeControle = NomeControle.Replace("//", "/")
        End If

        LoadedExecControl = NomeControle.Replace(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/", "")

        Dim newCtl As UserControl = DirectCast(Page.LoadControl(NomeControle), UserControl)
        ' The fixed ID lets InitializeControl find the control and lets re-created controls match
        ' their posted data.
        newCtl.ID = "WFControl"

        ' The return event of the first matching interface is wired to the TrataRetorno overload
        ' with the same signature.
        If newCtl.GetType.GetInterface("IWFLLote") IsNot Nothing Then
            AddHandler DirectCast(newCtl, IWFLLote).ReturnItems, AddressOf TrataRetorno
        ElseIf newCtl.GetType.GetInterface("IWFLModule") IsNot Nothing Then
            AddHandler DirectCast(newCtl, IWFLModule).ReturnItem, AddressOf TrataRetorno
        ElseIf newCtl.GetType.GetInterface("IWFItemControl") IsNot Nothing Then
            AddHandler DirectCast(newCtl, IWFItemControl).ReturnItem, AddressOf TrataRetorno
        End If

        phExec.Controls.Clear()
        phExec.Controls.Add(newCtl)

        InitializeControl(forceInitialize)
    End Sub

    ''' <summary>
    ''' Loads a tab control into phDetails under a fixed ID and hides the exec control and each of
    ''' its children. The exec control stays in the tree, so its state is kept until EscondeDetalhes
    ''' shows it again.
    ''' </summary>
    Private Sub CarregaDetalhe(NomeControle As String)
        NomeControle = NomeControle.ToLower
        If Not NomeControle.StartsWith(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower) Then
            NomeControle = Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/" & NomeControle
            NomeControle = NomeControle.Replace("//", "/")
        End If

        LoadedDetailControl = NomeControle.Replace(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/", "")

        Dim newCtl As UserControl = DirectCast(Page.LoadControl(NomeControle), UserControl)
        newCtl.ID = "WFControlDetail"

        phDetails.Controls.Clear()
        phDetails.Controls.Add(newCtl)

        phExec.Visible = False

        For i As Integer = 0 To phExec.Controls.Count - 1
            phExec.Controls.Item(i).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Removes the detail control and forgets it, so postbacks no longer re-create it, and makes
    ''' the exec control visible again.
    ''' </summary>
    Private Sub EscondeDetalhes()
        LoadedDetailControl = String.Empty
        phDetails.Controls.Clear()

        phExec.Visible = True
        For i As Integer = 0 To phExec.Controls.Count - 1
            phExec.Controls.Item(i).Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Loads an activity module from the wfworkflow/modules folder, so LoadedExecControl starts
    ''' with "modules/". Opening an item whose workflow item is read-only ends creation mode, so a
    ''' cancel no longer deletes it.
    ''' </summary>
    Private Sub CarregaControle(NomeControle As String, InfoParamId As Integer, Item As ItemParametro)
        If Item IsNot Nothing AndAlso Item.ItemProcesso IsNot Nothing AndAlso Item.ItemProcesso.Item.ReadOnly AndAlso IsCreation Then IsCreation = False

        LoadContext()
        NomeControle = NomeControle.ToLower
        If Not NomeControle.StartsWith(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower) Then
            NomeControle = Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/modules/" & NomeControle
            NomeControle = NomeControle.Replace("//", "/")
        End If

        LoadedExecControl = NomeControle.Replace(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/", "")

        Dim newCtl As UserControl = DirectCast(Page.LoadControl(NomeControle), UserControl)
        newCtl.ID = "WFControl"

        If newCtl.GetType.GetInterface("IWFLModule") IsNot Nothing Then
            ' Stored in view state so InitializeControl can pass the same item and ParamId after a
            ' postback.
            ItemParams = Item
            ParamId = InfoParamId

            AddHandler DirectCast(newCtl, IWFLModule).ReturnItem, AddressOf TrataRetorno
        Else
            ' A module that does not implement IWFLModule is logged as an error and handled
            ' through RetornaErro, which also deletes a newly created item.
            Monitoring.Events.Raise(EventTypes.Error, "Workflow Item", "The control " & NomeControle & " must implement IWFLModule", EventCodes.ErrorESB, Nothing)
            RetornaErro()
            Exit Sub
        End If

        phExec.Controls.Clear()
        phExec.Controls.Add(newCtl)

        InitializeControl()
    End Sub

    ''' <summary>
    ''' Batch counterpart; the control must implement IWFLLote and receives the items through
    ''' InitializeControl.
    ''' </summary>
    Private Sub CarregaControle(NomeControle As String, Itens As List(Of ItemParametro))
        NomeControle = NomeControle.ToLower
        If Not NomeControle.StartsWith(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower) Then
            NomeControle = Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/modules/" & NomeControle
            NomeControle = NomeControle.Replace("//", "/")
        End If


        LoadedExecControl = NomeControle.Replace(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/", "")

        Dim newCtl As UserControl = DirectCast(Page.LoadControl(NomeControle), UserControl)
        newCtl.ID = "WFControl"

        If newCtl.GetType.GetInterface("IWFLLote") IsNot Nothing Then
            AddHandler DirectCast(newCtl, IWFLLote).ReturnItems, AddressOf TrataRetorno
        Else
            Monitoring.Events.Raise(EventTypes.Error, "Workflow Item", "The control " & NomeControle & " must implement IWFLLote", EventCodes.ErrorESB, Nothing)
            RetornaErro()
            Exit Sub
        End If

        ItensLote = Itens

        phExec.Controls.Clear()
        phExec.Controls.Add(newCtl)

        InitializeControl()
    End Sub
#End Region

#Region "Return Handlers"

    ''' <summary>
    ''' Handles string returns from itemprocesso controls. A CANCEL during creation deletes the new
    ''' item unless it is read-only, when the DeleteOnCancel setting allows it (on by default).
    ''' Decision control returns are decision ids, and creation control returns are CANCEL, a
    ''' DEC-prefixed pending decision, NAMEPENDING, blank to continue, or anything else as an error.
    ''' </summary>
    Private Sub TrataRetorno(Retorno As String)
        Dim nomeControle As String = LoadedExecControl.ToLower.Replace(Portal.Management.Settings.AppSettings.Paths.Modules.ToLower & "wfworkflow/", "")

        If Retorno.Trim = "CANCEL" AndAlso IsCreation Then
            Dim qItem As IWItemWorkflow = Services.ItemWorkflow.GetInfo(MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id, Nothing)

            If qItem Is Nothing Then
                CloseWindow()
                Return
            End If

            If Not qItem.ReadOnly Then
                'Checkconfig delete item on cancel
                If Library.Settings.GetSetting(Of Boolean)("WFWorkflow.DeleteOnCancel", True) Then
                    Services.ItemWorkflow.Delete(MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id)
                End If
                CloseWindow()
                Return
            End If
        End If

        ' A numeric return is the chosen decision. The control is discarded so postbacks do not
        ' re-create it, and the workflow runs again.
        If nomeControle.ToLower = "itemprocesso/decisoes.ascx" Then

            If IsNumeric(Retorno) Then
                MyManager.AddDecision(MyManager.CurrentItem.ProcessingId, CType(Retorno, Integer))

                LoadedExecControl = String.Empty

                phExec.Controls.Clear()

                MyManager.ExecWorkflow()

            ElseIf Retorno.Trim = "CANCEL" Then
                CloseWindow()
            Else
                RetornaErro()
            End If

        ElseIf nomeControle.ToLower = "itemprocesso/criacao.ascx" Then

            If Retorno.Trim = "CANCEL" Then
                CloseWindow()
            ElseIf Retorno.StartsWith("DEC") Then
                ' Every "DEC" in the return is removed, so "DEC12;ITEM34" is stored as "12;ITEM34"
                ' for ManagerProcessamentoFinalizado.
                PendingDecision = Retorno.Replace("DEC", "")

                LoadedExecControl = String.Empty

                LoadPageItem()
                phExec.Controls.Clear()


                MyManager.ExecWorkflow()
            ElseIf Retorno.StartsWith("NAMEPENDING") Then
                ' The item still needs a name; the user gets an alert and the creation control
                ' stays loaded.
                Page.ClientScript.RegisterStartupScript(GetType(String), "ERRNAME", $"alert('{Services.MngGlossary.GetText("erritemname")}');", True)
            ElseIf Retorno.Trim <> "" Then
                RetornaErro()
            Else
                LoadedExecControl = String.Empty
                phExec.Controls.Clear()

                LoadPageItem()
                MyManager.ExecWorkflow()
            End If
        Else
            ' Returns from any other control close the window only for a cancelled creation or in
            ' read-only mode.
            If (IsCreation AndAlso Retorno.Trim = "CANCEL") OrElse [ReadOnly] Then
                CloseWindow()
            End If
        End If

    End Sub

    ''' <summary>
    ''' On success the outputs go back to the manager with the control path minus "modules/", so
    ''' "modules/foo/bar.ascx" is reported as "foo/bar.ascx".
    ''' </summary>
    Private Sub TrataRetorno(Retorno As RetornoAtividade, Saidas As List(Of Integer))
        Select Case Retorno
            Case RetornoAtividade.Erro
                RetornaErro()
            Case RetornoAtividade.Cancelar
                CloseWindow()
            Case RetornoAtividade.Sucesso
                MyManager.RetornaProcessamento(MyManager.CurrentItem.ExecParams.ItemInfo, LoadedExecControl.ToLower.Replace("modules/", ""), Saidas)
        End Select
    End Sub

    ''' <summary>
    ''' A single cancelled or failed item is handled on the page; every other result, and any return
    ''' with more than one item, goes to the manager as a batch.
    ''' </summary>
    Private Sub TrataRetorno(Retorno As List(Of Processamento.RetornoLote))
        If Retorno.Count = 1 Then
            Select Case Retorno.Item(0).Retorno
                Case RetornoAtividade.Cancelar
                    CloseWindow()
                Case RetornoAtividade.Erro
                    RetornaErro()
                Case Else
                    MyManager.RetornaProcessamentoLote(LoadedExecControl.ToLower, Retorno)
            End Select
        Else
            MyManager.RetornaProcessamentoLote(LoadedExecControl.ToLower, Retorno)
        End If

    End Sub

    ''' <summary>
    ''' Expects "STEPITEMID:DECISIONID;" pairs, for example "12:3;15:4;", which adds step 12 with
    ''' decision 3 and step 15 with decision 4. The text must contain both ":" and ";"; blank
    ''' segments are skipped, and the workflow runs once all items are added.
    ''' </summary>
    Private Function TrataLote(LoteInfo As String) As Boolean
        If LoteInfo.IndexOf(":") = -1 Or LoteInfo.IndexOf(";") = -1 Then
            Monitoring.Events.Raise(EventTypes.Error, "Workflow Item", "The batch information must be in format STEPINTEMID:DECISIONID;STEPITEMID:DECISIONID;", EventCodes.ErrorESB, Nothing)
            RetornaErro()
            Return False
        End If

        Dim Itens() As String = LoteInfo.Split(CType(";"c, Char))

        For i As Integer = 0 To UBound(Itens)
            If Itens(i) <> "" Then
                MyManager.AddItem(CType(Itens(i).Split(CType(":", Char))(0), Integer), CType(Itens(i).Split(CType(":", Char))(1), Integer))
            End If
        Next

        MyManager.ExecWorkflow()

        Return True
    End Function

#End Region


    ''' <summary>
    ''' The link and the button follow the same cancel path.
    ''' </summary>
    Private Sub lnkClose_Click(sender As Object, e As EventArgs) Handles lnkClose.Click
        CancelItem()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        CancelItem()
    End Sub
End Class
