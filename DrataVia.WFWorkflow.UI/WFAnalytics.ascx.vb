' Lists workflow analytics for the signed-in user in Telerik grids, with search, period filters
' and bulk actions on selected items. All screen properties are packed into one AnalyticsState on
' each view-state save and also cached under a key made from the user Id and the control ID. A
' later first request with LOADSTATE=1 can then restore the previous screen through ReloadState.
' Page_Load checks the request action, the user and the license, then registers client script,
' loads labels and runs InicializaControle once, which calls LoadItemConfig, InicializaFiltros and
' PageSetup and then binds. Later postbacks carry commands through PostBackHidden or come from
' lnkAdvanced and trigger a rebind.
Imports System.Configuration
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Linq.Dynamic.Core
Imports System.Web.Profile
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Caching
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.AccessManagement.AdvancedManagement.UserInfoManager
Imports DrataVia.BaseProviders
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library.Encryption
Imports DrataVia.Library.Settings
Imports DrataVia.Library.Custom.WebServer
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Providers
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services.Data
Imports DrataVia.WFWorkflow.Services.Analytics
Imports DrataVia.ValdaRex.Management.Settings
Imports SELVILOR.License
Imports DrataVia.ServerControls
Imports DrataVia.BaseProviders.MetaData
Imports DrataVia.ValdaRex.Controls
Imports Telerik.Web.UI.RadGrid
Imports ItemDetail = DrataVia.WFWorkflow.Services.Data.ItemDetail
Imports DrataVia.WFWorkflow.Service.GlobalConfigurationService
Imports DrataVia.Library.Custom

Partial Public Class WFAnalytics
    Inherits ModuleFactory
#Region "State"
    ''' <summary>
    ''' Monta chave de estado, sempre baseada no ID do Usuario + ID da Instancia do Controle
    ''' </summary>
    Private Function GetStateKey() As String
        ' The key is per user and per control instance, so two instances on one page, or two
        ' users, never share cached state. For example, user 42 with control ID "1375" gives
        ' "USR:42-CTT:1375".
        Try
            ' Anonymous users and users with Id 0 get an empty key instead of a user-specific one.
            If (ValdaRex.Management.Settings.CurrentUser Is Nothing OrElse ValdaRex.Management.Settings.CurrentUser.Id = 0) Then
                Return String.Empty
            End If
            Return String.Format("USR:{0}-CTT:{1}", ValdaRex.Management.Settings.CurrentUser.Id, Me.ID)
        Catch ex As Exception
            ' Any failure while reading the current user also yields the empty key, so callers
            ' never see an exception from here.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Wraps the base view state and every screen property in one AnalyticsState, so LoadViewState
    ''' can restore them together. The same object is cached under GetStateKey for PersistTimespan,
    ''' so ReloadState can rebuild the screen on a later fresh request.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        ' Verify the state information isn't filtered out the serialized process
        Dim CleanState As New AnalyticsState With {
            .BaseState = MyBase.SaveViewState(),
            .Inicializado = Inicializado,
            .ItemConfig = ItemConfig,
            .CurrentItemType = CurrentItemType,
            .CurrentBindDetails = CurrentBindDetails,
            .CurrentSortDetails = CurrentSortDetails,
            .CurrentProcessId = CurrentProcessId,
            .CurrentParentSelected = CurrentParentSelected,
            .SortField = SortField,
            .LastAction = LastAction,
            .MostrarResumo = MostrarResumo,
            .ListFilters = ListFilters,
            .TilesNames = TilesNames,
            .ListType = OpenItemType,
            .FilterType = FilterType
        }

        ' Writing on every save keeps the cached copy equal to the latest postback's state.
        SaveToCache(GetStateKey(), CleanState, PersistTimespan)
        Return CleanState
    End Function

    ''' <summary>
    ''' Accepts either an AnalyticsState, from a postback or from the cache through ReloadState, or
    ''' any other object. With any other object, nothing custom is restored and the object goes to
    ''' the base unchanged.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim BaseState As Object = savedState
        Dim CleanState = TryCast(savedState, AnalyticsState)
        If CleanState IsNot Nothing Then
            Inicializado = CleanState.Inicializado
            ItemConfig = CleanState.ItemConfig
            CurrentItemType = CleanState.CurrentItemType
            CurrentBindDetails = CleanState.CurrentBindDetails
            CurrentSortDetails = CleanState.CurrentSortDetails
            CurrentProcessId = CleanState.CurrentProcessId
            CurrentParentSelected = CleanState.CurrentParentSelected
            ' A Nothing sort field is normalized to an empty string, matching the value
            ' InicializaControle sets on first use.
            SortField = If(CleanState.SortField, String.Empty)
            LastAction = CleanState.LastAction
            ' Unwraps the nested base state so MyBase receives exactly what MyBase.SaveViewState
            ' produced.
            BaseState = CleanState.BaseState
            MostrarResumo = CleanState.MostrarResumo
            ListFilters = CleanState.ListFilters
            TilesNames = CleanState.TilesNames
            OpenItemType = CleanState.ListType
            FilterType = CleanState.FilterType
        End If

        ' The base runs last, with the unwrapped state, after all custom properties are set.
        MyBase.LoadViewState(BaseState)
    End Sub

    ''' <summary>
    ''' Acts only on a first request: LOADSTATE=1 returns True, any other nonblank value returns
    ''' False, and a missing or blank value returns False without touching the cache. The decision
    ''' is written under a fixed key that has no user part.
    ''' </summary>
    Private Function LoadPreviousState() As Boolean
        If Page.IsPostBack Then Return False
        If Request("LOADSTATE") Is Nothing OrElse String.IsNullOrWhiteSpace(Request("LOADSTATE")) Then Return False
        SaveToCache("WFAnalytics.ascx_LOADSTATE", (Request("LOADSTATE") = "1"))
        Return (Request("LOADSTATE") = "1")
    End Function
    ''' <summary>
    ''' Verifica se existe um estado salvo para a tela e se o parametro LoadState está positivo
    ''' </summary>
    Private Sub ReloadState()
        ' Try to load a state from cache
        If LoadPreviousState() AndAlso CacheContains(GetStateKey()) Then
            ' The cached AnalyticsState goes through LoadViewState exactly as a postback's state
            ' would, which may set Inicializado to True before InicializaControle runs.
            LoadViewState(GetFromCache(GetStateKey()))
            ' Labels are rebuilt after the restore, and this also resets both period dropdowns to
            ' their first entry.
            LoadLabels()
        End If
    End Sub
    ''' <summary>
    ''' Sort details are cached per user state key, grid id and sort expression. For state key
    ''' "USR:42-CTT:1375", id "g1" and expression "Name", the key is
    ''' "USR:42-CTT:1375.g1.SORTSTATE.Name".
    ''' </summary>
    Private Sub SaveSortState(ByVal expression As String, ByVal id As String)
        SaveToCache($"{GetStateKey()}.{id}.SORTSTATE.{expression}", CurrentSortDetails, PersistTimespan)
    End Sub
    Private Sub LoadSortState(ByVal expression As String, ByVal id As String)
        ' With no cached entry, CurrentSortDetails keeps its current value.
        If Not CacheContains($"{GetStateKey()}.{id}.SORTSTATE.{expression}") Then Return
        CurrentSortDetails = GetFromCache($"{GetStateKey()}.{id}.SORTSTATE.{expression}")
    End Sub
#End Region 'Estado
#Region "Propriedades"


    ''' <summary>
    ''' Derives the toggle's CSS class from the panel's inline style. Only a style containing
    ''' "block" gives "advsearch up"; an empty style or "display:none;" gives "advsearch". This
    ''' matches the classes searchtoggle_Click sets.
    ''' </summary>
    Public ReadOnly Property SearchToggleClass() As String
        Get
            Dim style As String = pnlBuscaAvancada.Attributes("style")
            If String.IsNullOrWhiteSpace(style) OrElse Not style.Contains("block") Then Return "advsearch"
            Return "advsearch up"
        End Get
    End Property


    ''' <summary>
    ''' Recupera o Id da Solicitação a ser aberta
    ''' </summary>
    Private ReadOnly Property OpenItemId As Integer
        Get
            ' The id is read only on the first request, so the item opens once from the link and
            ' postbacks return 0. The query value is decoded with DecNumber, the counterpart of
            ' the EncNumber used in ConfigString.
            If Not Page.IsPostBack AndAlso Not String.IsNullOrEmpty(Request("OPENITEMID")) Then
                Return DecNumber(Request("OPENITEMID"))
            Else
                Return 0
            End If
        End Get
    End Property


    Private ReadOnly Property OpenItemStepId As Integer
        Get
            ' Same rule as OpenItemId: decoded only on the first request, otherwise 0.
            If Not Page.IsPostBack AndAlso Not String.IsNullOrEmpty(Request("OPENITEMSTEPID")) Then
                Return DecNumber(Request("OPENITEMSTEPID"))
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Recupera o Filtro Produto/Processo/Solicitação para exibição
    ''' </summary>
    Private Property OpenItemType As AnalyticsType
        Get
            ' A LISTTYPE parameter overrides the stored value and is copied into _openItemType.
            ' Without it, the value last set by the setter or by LoadViewState is returned.
            If Not String.IsNullOrEmpty(Request("LISTTYPE")) Then
                Dim tmp As Integer = DecNumber(Request("LISTTYPE"))
                _openItemType = CType(tmp, Short)
                Return _openItemType
            ElseIf Not IsNothing(_openItemType) Then
                Return _openItemType
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As AnalyticsType)
            _openItemType = value
        End Set
    End Property


    ''' <summary>
    ''' Recupera o Filtro Produto/Processo/Solicitação para exibição
    ''' </summary>
    Private Property FilterType As FilterType
        Get
            ' Same pattern as OpenItemType: a FILTERTYPE parameter wins and is remembered in
            ' _filterType.
            If Not String.IsNullOrEmpty(Request("FILTERTYPE")) Then
                Dim tmp As Integer = DecNumber(Request("FILTERTYPE"))
                _filterType = CType(tmp, Short)
                Return _filterType
            ElseIf Not IsNothing(_filterType) Then
                Return _filterType
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As FilterType)
            _filterType = value
        End Set
    End Property

    Private ReadOnly Property SLAFilterValue As Integer
        Get
            ' For an Integer, Nothing is 0, so an absent FILTERSLA reads the same as an encoded
            ' zero.
            If Not String.IsNullOrEmpty(Request("FILTERSLA")) Then
                Return DecNumber(Request("FILTERSLA"))
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private ReadOnly Property ConfigString As String
        Get
            ' Encodes PopUpConfigId lazily and keeps the result in _ConfigString. A blank field
            ' triggers the encoding again on the next read.
            If (String.IsNullOrWhiteSpace(_ConfigString)) Then
                _ConfigString = EncNumber(PopUpConfigId)
            End If
            Return _ConfigString
        End Get
    End Property

#End Region 'Propriedades
#Region "Controle"
    ''' <summary>
    ''' GUID do Controle
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "31B11AD9-7BCA-411B-BB74-692D85C93D02"
        End Get
    End Property

    ''' <summary>
    ''' Nome cadastrado no DM
    ''' </summary>
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "analytics"
        End Get
    End Property

    ''' <summary>
    ''' Informa qual é o formulário de configuração do módulo no Workflow+
    ''' </summary>
    Public Overrides ReadOnly Property ConfigPage As String
        Get
            Return "WFAnalytics.aspx"
        End Get
    End Property

    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        ' Removes the analytics configuration stored for the content id. The method reports True
        ' unconditionally, and any exception from the delete propagates to the caller.
        Services.Configuration.Analytics.DeleteInfo(ContentId)
        Return True
    End Function
#End Region 'Controle
#Region "Fields"
    Friend ReadOnly Property PopUpConfigId As Integer
        Get
            ' Comes from the module's "popupalias" metadata; CInt fails if that value is not
            ' numeric.
            Return CInt(GetMetaValue("popupalias"))
        End Get
    End Property
#End Region 'Fields
#Region "Page Load"
    ''' <summary>
    ''' Inicialização
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Any exception in the load is logged as a technical error and swallowed, so the rest of
        ' the page still renders.
        Try
            ' For any request action other than None, only an upper-cased heading is rendered and
            ' the work area and search panels are hidden.
            If ValdaRex.Management.Settings.Request.Action <> ValdaRex.ValueObjects.RequestSettings.RequestAction.None Then
                Controls.Add(New LiteralControl($"<H2>{MngGlossary.GetText("zanalytics").ToUpper()}</H2>"))
                pnlAreaTrabalho.Visible = False
                pnlBusca.Visible = False
                Return
            End If

            ' Without a signed-in user the control hides itself and does nothing else.
            If ValdaRex.Management.Settings.CurrentUser Is Nothing OrElse ValdaRex.Management.Settings.CurrentUser.Id = 0 Then
                HideMe()
                Return
            End If

            ' The license is checked only on the first request; postbacks skip the check.
            If Not IsPostBack AndAlso Not SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") Then
                HideMe()
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, $"WFWorkflow Runtime", $"License not found for WFWorkflow Runtime", Monitoring.EventCodes.PackageNotLicensed)
                Return
            End If

            Dim Instance As Integer
            ' A numeric control ID is passed to every grid as its ContentId. A non-numeric ID
            ' leaves the grids' ContentId untouched.
            If Integer.TryParse(ID, Instance) Then
                grdProcesses.ContentId = Instance
                grdProcessSteps.ContentId = Instance
                grdRoles.ContentId = Instance
                grdRoleUsers.ContentId = Instance
                grdUserRequests.ContentId = Instance
                grdUsers.ContentId = Instance
            End If
            ' Runs on every request, postbacks included, so the client functions and the
            ' OnRowSelecting handler are present in each render.
            AddScripts()
            ' Label texts are set only on first load and carried by view state on postbacks.
            If Not IsPostBack Then
                LoadLabels()
            End If
            ' Inicializado comes from view state. On a first request it is False, so cached state
            ' may be restored first; if that restore sets Inicializado, InicializaControle skips
            ' its first-bind block.
            If Not Inicializado Then
                ReloadState()
                InicializaControle()
            End If
            ' Client script writes commands such as "REFRESH" plus a timestamp, "DELETEITEMS" or
            ' "FINISHITEMS" into PostBackHidden. Here only "REFRESHFIELDS" reruns AjustaColunas,
            ' any non-empty value rebinds, and the field is cleared so the next postback does not
            ' repeat the command.
            If Not String.IsNullOrWhiteSpace(PostBackHidden.Value) Then
                If PostBackHidden.Value = "REFRESHFIELDS" Then
                    AjustaColunas()
                End If
                BindList(False, False)
                PostBackHidden.Value = String.Empty
            End If
            ' __EVENTTARGET holds the UniqueID of the control that posted back. Any target
            ' containing "lnkAdvanced" forces a rebind.
            Dim postbackValue = Request.Params("__EVENTTARGET")
            If postbackValue IsNot Nothing AndAlso postbackValue.Contains("lnkAdvanced") Then
                BindList(False, False)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.TechnicalError, "WFAnalytics.Page_Load", ex.Message.ToString(), Monitoring.EventCodes.TechnicalError)
        End Try
    End Sub
#End Region 'Page Load
#Region "Inicialização"
    ''' <summary>
    '''     Cria os itens a serem exibidos no Accordion
    ''' </summary>
    Private Sub InicializaControle()
        Try
            ' ItemConfig survives in view state, so the configuration is fetched only once per
            ' screen lifetime.
            If ItemConfig Is Nothing Then
                LoadItemConfig() ' Vou carregar as configurações de tela, uma única vez
            End If
            ' PageSetup reads ItemConfig, so LoadItemConfig must come before it. If ItemConfig is
            ' still Nothing, PageSetup throws and the error is logged below.
            InicializaFiltros()
            PageSetup()
            ' Skipped when ReloadState already restored Inicializado, which preserves the restored
            ' sort field and panels. Otherwise the sort is reset, the period panels follow their
            ' checkboxes and the first bind runs.
            If Not Inicializado Then
                SortField = String.Empty
                Inicializado = True
                pnlStarted.Visible = chkstarted.Checked
                pnlFinished.Visible = chkfinished.Checked
                BindList(False, False)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.TechnicalError, "WFAnalytics.InicializaControle", ex.Message.ToString(), Monitoring.EventCodes.TechnicalError)
        End Try
    End Sub

    Private Sub PageSetup()
        ' The first grid column shows when either flag is set; for example, PermitirGestao False
        ' and PermitirExclusao True still show it.
        grdUserRequests.Columns(0).Visible = ItemConfig.PermitirGestao Or ItemConfig.PermitirExclusao
        Painel.Visible = ItemConfig.PermitirGestaoAvancada
        btnexport.Visible = ItemConfig.PermitirExportacao
        ' Registers the client function "RefreshGrid" plus ID, which AddScripts defines, as a
        ' dependent refresh of the loader.
        LorvavexLoader.AddDependentRefresh("RefreshGrid" + ID)
    End Sub
    Private Sub LoadLabels()
        Try
            ' The search text is formatted with an empty argument, which fills a "{0}" placeholder
            ' in the glossary entry.
            btnBuscaAdv.Text = String.Format(Glossary.GetText("search"), "")
            lblPeriodStarted.Text = MngGlossary.GetText("zitemstartdate")
            lblFromStarted.Text = MngGlossary.GetText("filterfrom")
            lblUntilStarted.Text = MngGlossary.GetText("filterto")
            lblPeriodFinished.Text = MngGlossary.GetText("zperiodfineshed")
            lblFromFinished.Text = MngGlossary.GetText("filterfrom")
            lblUntilFinished.Text = MngGlossary.GetText("filterto")
            chkfinished.Text = MngGlossary.GetText("addfinished")
            chkstarted.Text = MngGlossary.GetText("addstarted")
            btnexport.Text = MngGlossary.GetText("export")
            btndetach.Text = MngGlossary.GetText("detach")
            ' The button's onclick returns the confirm function's result, so a False result
            ' cancels the postback.
            btndetach.Attributes.Add("onclick", "return confirmDetachItemsAnalytics();")
            btndelitems.Text = MngGlossary.GetText("delete")
            btndelitems.Attributes.Add("onclick", "return confirmDeleteItemsAnalytics();")
            btnfinishitems.Text = MngGlossary.GetText("finishitems")
            btnfinishitems.Attributes.Add("onclick", "return confirmFinishItemsAnalytics();")
            ' Both period dropdowns are rebuilt with the same nine entries. Their values are
            ' fixed, language-independent keys and only the texts come from the glossary;
            ' "lastndays" is formatted with 7 and 30.
            ddlPeriodStarted.Items.Clear()
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("chooseanitem"), "chooseanitem"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("thisweek"), "thisweek"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("thismonth"), "thismonth"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("thisyear"), "thisyear"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("lastweek"), "lastweek"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("lastmonth"), "lastmonth"))
            ddlPeriodStarted.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 7), "last7days"))
            ddlPeriodStarted.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 30), "last30days"))
            ddlPeriodStarted.Items.Add(New ListItem(MngGlossary.GetText("custom"), "custom"))
            ddlPeriodStarted.SelectedIndex = 0
            ddlPeriodFinished.Items.Clear()
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("chooseanitem"), "chooseanitem"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("thisweek"), "thisweek"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("thismonth"), "thismonth"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("thisyear"), "thisyear"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("lastweek"), "lastweek"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("lastmonth"), "lastmonth"))
            ddlPeriodFinished.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 7), "last7days"))
            ddlPeriodFinished.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 30), "last30days"))
            ddlPeriodFinished.Items.Add(New ListItem(MngGlossary.GetText("custom"), "custom"))
            ddlPeriodFinished.SelectedIndex = 0
            txtBusca.Attributes.Add("placeholder", MngGlossary.GetText("search"))
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.TechnicalError, "WFAnalytics.LoadLabels", ex.Message.ToString(), Monitoring.EventCodes.TechnicalError)
        End Try
    End Sub

    ''' <summary>
    ''' Builds this instance's client script. Four confirm functions share one pattern: if the grid
    ''' has selected rows, write a command into PostBackHidden and ask for confirmation; otherwise
    ''' alert and return False. Only RefreshGrid, selectedIndexes and RowSelecting carry the ID
    ''' suffix; the confirm functions and includeSelection do not.
    ''' </summary>
    Private Sub AddScripts()
        Dim sb As New StringBuilder
        Dim rgdGrid As RadGrid = Nothing
        rgdGrid = grdUserRequests
        If Not rgdGrid Is Nothing Then
            sb.AppendLine("function confirmDeleteItemsAnalytics() {")
            ' $find with the grid's ClientID returns the RadGrid client object, whose master table
            ' view lists the selected rows.
            sb.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", rgdGrid.ClientID)
            sb.AppendLine("{")
            sb.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
            sb.AppendLine()
            sb.AppendLine("        if (hiddenField) {hiddenField.value = 'DELETEITEMS';}")
            ' The message is the "msgsuremp" glossary text formatted with the lower-cased "items"
            ' text.
            sb.AppendFormat("        return confirm('{0}')", String.Format(Glossary.GetText("msgsuremp"), WFWorkflow.Services.MngGlossary.GetText("items").ToLower()))
            sb.AppendLine()
            sb.AppendLine("    } else {")
            sb.AppendFormat("        alert('{0}');", WFWorkflow.Services.MngGlossary.GetText("selectitem"))
            sb.AppendLine("        return false;")
            sb.AppendLine("    }")
            sb.AppendLine("}")

            sb.AppendLine("function confirmFinishItemsAnalytics() {")
            sb.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", rgdGrid.ClientID)
            sb.AppendLine("{")
            sb.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
            sb.AppendLine()
            sb.AppendLine("        if (hiddenField) {hiddenField.value = 'FINISHITEMS';}")
            sb.AppendFormat("        return confirm('{0}')", WFWorkflow.Services.MngGlossary.GetText("msgfinish"))
            sb.AppendLine()
            sb.AppendLine("    } else {")
            sb.AppendFormat("        alert('{0}');", WFWorkflow.Services.MngGlossary.GetText("selectitem"))
            sb.AppendLine("        return false;")
            sb.AppendLine("    }")
            sb.AppendLine("}")

            sb.AppendLine("function confirmDetachItemsAnalytics() {")
            sb.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", rgdGrid.ClientID)
            sb.AppendLine("{")
            sb.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
            sb.AppendLine()
            sb.AppendLine("        if (hiddenField) {hiddenField.value = 'DETACHITEMS';}")
            sb.AppendFormat("        return confirm('{0}')", WFWorkflow.Services.MngGlossary.GetText("msgdetach"))
            sb.AppendLine()
            sb.AppendLine("    } else {")
            sb.AppendFormat("        alert('{0}');", WFWorkflow.Services.MngGlossary.GetText("selectitem"))
            sb.AppendLine("        return false;")
            sb.AppendLine("    }")
            sb.AppendLine("}")

            sb.AppendLine("function confirmAttachItems() {")
            sb.AppendFormat("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", rgdGrid.ClientID)
            sb.AppendLine("{")
            sb.AppendFormat("        var hiddenField = $get('{0}'); ", PostBackHidden.ClientID)
            sb.AppendLine()
            sb.AppendLine("        if (hiddenField) {hiddenField.value = 'ATTACHITEMS';}")
            sb.AppendFormat("        return confirm('{0}')", WFWorkflow.Services.MngGlossary.GetText("confirmattr"))
            sb.AppendLine()
            sb.AppendLine("    } else {")
            sb.AppendFormat("        alert('{0}');", WFWorkflow.Services.MngGlossary.GetText("selectitem"))
            sb.AppendLine("        return false;")
            sb.AppendLine("    }")
            sb.AppendLine("}")

            ' RefreshGrid sets the hidden field to "REFRESH" plus the current time, so the value
            ' differs on every call, and then posts back with the hidden field as target.
            ' Page_Load sees the non-empty value and rebinds.
            sb.AppendFormat("function RefreshGrid{0}() {{", ID)
            sb.AppendLine("")
            sb.AppendFormat(" var hiddenFieldID = '{0}';", PostBackHidden.ClientID)
            sb.AppendLine(" var hiddenField = $get(hiddenFieldID); ")
            sb.AppendLine(
                " if (hiddenField) {hiddenField.value ='REFRESH'+(new Date()).getTime();__doPostBack(hiddenFieldID,'');}}")

            ' includeSelection is one page-wide variable, while the selected-index list is kept
            ' per control ID.
            sb.AppendLine("var includeSelection = 0;")
            sb.AppendLine($"var selectedIndexes{ID} = [];")

            ' When includeSelection is 1 and the click is not on a checkbox, the default selection
            ' is cancelled and the remembered rows plus the clicked row are selected again, so
            ' clicks extend the selection. When it is 0, the list restarts with only the clicked
            ' row. For example, with includeSelection 0 and a click on row 3, the list becomes
            ' [3].
            sb.AppendLine($"function RowSelecting{ID}(sender, eventArgs) {{")
            sb.AppendLine("	if (includeSelection == 1) {")
            sb.AppendLine("		includeSelection = 0;")
            sb.AppendLine("		var e = eventArgs.get_domEvent();")
            sb.AppendLine("		var targetElement = e.srcElement || e.target;")
            sb.AppendLine("		var MasterTable = sender.get_masterTableView()")
            sb.AppendLine(
                "		if (targetElement.tagName.toLowerCase() != ""input"" && (!targetElement.type || targetElement.type.toLowerCase() != ""checkbox"")){")
            sb.AppendLine($"			selectedIndexes{ID}.push(eventArgs._itemIndexHierarchical);")
            ' The loop works on this saved reference, so clearing selectedIndexes inside the loop
            ' does not cut the loop short.
            sb.AppendLine($"			var selIndexList = selectedIndexes{ID};")
            sb.AppendLine("			eventArgs.set_cancel(true);")
            sb.AppendLine("			for (var i = 0; i < selIndexList.length; i++) {")
            sb.AppendLine("				var row = MasterTable.get_dataItems()[selIndexList[i]];")
            sb.AppendLine("				row.set_selected(true);")
            sb.AppendLine($"		        selectedIndexes{ID} = [];")
            sb.AppendLine("			}")
            sb.AppendLine("		}")
            sb.AppendLine("		var selectedRows = MasterTable.get_selectedItems();")
            sb.AppendLine("		for (var i = 0; i < selectedRows.length; i++) {")
            sb.AppendLine("			var itemIndex = selectedRows[i]._itemIndexHierarchical;")
            sb.AppendLine($"			selectedIndexes{ID}.push(itemIndex);")
            sb.AppendLine("		}")
            sb.AppendLine("	} else {")
            sb.AppendLine($"		selectedIndexes{ID} = [];")
            sb.AppendLine("	}")
            sb.AppendLine($"	selectedIndexes{ID}.push(eventArgs._itemIndexHierarchical);")
            sb.AppendLine("}")
            ' Hooks the generated handler to the grid's client row-selecting event.
            rgdGrid.ClientSettings.ClientEvents.OnRowSelecting = $"RowSelecting{ID}"
            ' The key includes the ID, so each instance registers its own script once per page.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), $"WFAnalyticsScript{ID}", sb.ToString, True)
        End If

    End Sub
    ''' <summary>
    ''' Recupera dados de config. da tela
    ''' </summary>
    Private Sub LoadItemConfig()
        Try
            ' The configuration is fetched by the numeric control ID. A non-numeric ID makes CInt
            ' throw; the error is logged below and ItemConfig stays Nothing.
            Dim config = Services.Configuration.Analytics.GetInfo(CInt(ID))
            ' The initial action is overridden from the request in this order: a Closed filter
            ' gives Produto, an Item list or any other filter gives Consultar, then Product gives
            ' Produto and Process gives Processo. Otherwise the configured action stays. For
            ' example, FILTERTYPE Closed with LISTTYPE Process still gives Produto, because Closed
            ' is tested first.
            If FilterType = Objects.Constantes.FilterType.Closed Then
                config.AcaoInicial = Objects.Analytics.TipoAcaoInicial.Produto
            ElseIf OpenItemType = AnalyticsType.Item OrElse FilterType <> Objects.Constantes.FilterType.None Then
                config.AcaoInicial = Objects.Analytics.TipoAcaoInicial.Consultar
            ElseIf OpenItemType = AnalyticsType.Product Then
                config.AcaoInicial = Objects.Analytics.TipoAcaoInicial.Produto
            ElseIf OpenItemType = AnalyticsType.Process Then
                config.AcaoInicial = Objects.Analytics.TipoAcaoInicial.Processo
            End If
            ' ItemConfig is assigned before AjustaColunas, so it is available there.
            ItemConfig = config
            AjustaColunas()
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.TechnicalError, "WFAnalytics.LoadItemConfig", ex.Message.ToString(), Monitoring.EventCodes.TechnicalError)
        End Try
    End Sub
    Private Sub AjustaColunas()
        Dim hasWsp As Boolean = False
        ' Reads the user profile only when a profile property named "WFWorkArea" is defined.
        For Each prp As SettingsProperty In ProfileBase.Properties
            If prp.Name = "WFWorkArea" Then
                hasWsp = True
                Exit For
            End If
        Next
        If hasWsp Then
            Dim pb As ProfileBase
            ' The profile is looked up by Windows logon under Windows authentication and by login
            ' otherwise, matching how the user signed in.
            If IsWindowsAuthentication() Then
                pb = ProfileBase.Create(UserInfoManager.CurrentUser.WinLogon, True)
            Else
                pb = ProfileBase.Create(UserInfoManager.CurrentUser.Login, True)
            End If
            Dim wsp As String = CStr(pb.GetPropertyValue("WFWorkArea"))
        End If

        ' The tooltip manager is disabled and hidden on every call.
        myTooltipManager.Enabled = False
        myTooltipManager.Visible = False
    End Sub
#End Region

#Region "Not Implemented"
    Private Sub contentTimer_Tick(sender As Object, e As EventArgs) Handles contentTimer.Tick
    End Sub

    Private Sub lnkLevel2_Click(sender As Object, e As EventArgs) Handles lnkLevel2.Click
        Dim oLnk As LinkButton = CType(sender, LinkButton)
        ' The sender is cast to a LinkButton before the check; a link without a CommandName does
        ' nothing.
        If oLnk Is Nothing OrElse oLnk.CommandName Is Nothing Then Return
        ' Clearing the bind details before rebinding drops any deeper level previously shown.
        CurrentBindDetails = Nothing
        BindList(False, False)
    End Sub

    Private Sub lnkLevel3_Click(sender As Object, e As EventArgs) Handles lnkLevel3.Click
        Dim oLnk As LinkButton = CType(sender, LinkButton)
        If oLnk Is Nothing OrElse oLnk.CommandName Is Nothing Then Return
        ' Builds new bind details from the current item type, the level-1 id in hddLevel1Id and
        ' the current Level2Name, so hddLevel1Id must hold a number. CurrentBindDetails must
        ' already be set, because its Level2Name is read.
        CurrentBindDetails = New BindDetails(CurrentItemType, CInt(hddLevel1Id.Value), CurrentBindDetails.Level2Name, 0, Nothing)
        BindList(False, False)
    End Sub

    Private Sub searchtoggle_Click(sender As Object, e As EventArgs) Handles searchtoggle.Click
        If sender Is Nothing Then Return
        Dim searchToggleLink As LinkButton = CType(sender, LinkButton)
        ' Flips the link's class, the panel's visibility and its inline style together, keeping
        ' SearchToggleClass in step with the panel.
        If searchToggleLink.CssClass.Equals("advsearch") Then
            searchToggleLink.CssClass = "advsearch up"
            pnlBuscaAvancada.Visible = True
            pnlBuscaAvancada.Attributes.Add("style", "display:block;")
        Else
            searchToggleLink.CssClass = "advsearch"
            pnlBuscaAvancada.Visible = False
            pnlBuscaAvancada.Attributes.Add("style", "display:none;")
        End If
        BindList(False, False)
    End Sub

    Private Sub btnBusca_Click(sender As Object, e As EventArgs) Handles btnBusca.Click
        ' Rebinds with the filters as they currently stand in the controls.
        BindList(False, False)
    End Sub

#End Region 'Not Implemented
End Class 'WFAnalytics
