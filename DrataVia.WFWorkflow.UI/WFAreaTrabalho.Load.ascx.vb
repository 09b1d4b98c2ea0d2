' Displays a user's workflow workspace as a configurable grid of workflow items, plus a separate
' history grid. The control's numeric ID serves as the content id, and the stored workspace
' configuration is loaded under that id. Page_Load passes through the request-action,
' signed-in-user and license checks in that order. Only after that does first-time setup run: load
' ItemConfig, fit the columns, set labels, filters and popups, then bind. Per-instance client
' script, with every name suffixed by the control ID, sends refresh, customization and
' confirmation actions back to the server through PostBackHidden. ItemConfig must exist before
' AjustaColunas or PageSetup runs, because both read from it.
Imports System.Configuration
Imports System.Text
Imports System.Web.Profile
Imports System.Web.UI

Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization
Imports SELVILOR.License
Imports System.Web

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

#Region "WFModule Implementation"

    ''' <summary>
    ''' Fixed module key. Page_Load also uses the same text as the glossary key for its heading.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "zworkspace"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage As String
        Get
            Return "WFAreaTrabalho.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Deletes the stored workspace configuration for the content id and always returns True. There
    ''' is no Try block, so any exception from DeleteInfo reaches the caller instead of producing
    ''' False.
    ''' </summary>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        DrataVia.WFWorkflow.Services.Configuration.AreaDeTrabalho.DeleteInfo(ContentId)
        Return True
    End Function

#End Region

#Region "Eventos e Métodos"

    ''' <summary>
    ''' Creates the provider columns on grdListagem before anything else. The content id is pushed
    ''' to both grids only when the ID parses to a positive integer: "15" gives 15, while "0" or
    ''' "abc" leaves ContentId untouched.
    ''' </summary>
    Private Sub WFAreaTrabalho_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        Me.CreateColumnsForColumnProviders(Me.grdListagem)
        Dim intContentId As Integer
        If Integer.TryParse(Me.ID, intContentId) Then
            If intContentId > 0 Then
                grdListagem.ContentId = intContentId
                grdListagemHistorico.ContentId = intContentId
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the REFRESHFIELDS marker written by RefreshFields{ID} is acted on here. Timestamp
    ''' values from RefreshGrid{ID} fall through. Clearing the field keeps the same marker from
    ''' firing again on a later postback.
    ''' </summary>
    Protected Sub PostBackHidden_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If PostBackHidden.Value = "REFRESHFIELDS" Then
            AjustaColunas()
            grdListagem.DataBind()
            PostBackHidden.Value = String.Empty
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            ' Any action other than the page view (None) shows only the heading. This check comes
            ' before the sign-in check, so it also applies when no user is signed in.
            If Settings.Request.Action <> ValdaRex.ValueObjects.RequestSettings.RequestAction.None Then
                Me.Controls.Add(New LiteralControl(String.Format("<H2>{0}</H2>", Services.MngGlossary.GetText("zworkspace").ToUpper)))
                pnlAreaTrabalho.Visible = False
                pnlBusca.Visible = False
                Exit Sub
            End If

            ' A missing user, or one whose Id is 0, is treated as not signed in, and the whole
            ' control is hidden.
            If (Settings.CurrentUser Is Nothing) OrElse (Settings.CurrentUser.Id = 0) Then
                Me.HideMe()
                Exit Sub
            End If

            ' The license is checked only on the first request, not on postbacks. A missing
            ' license hides the control and writes an event-log entry instead of throwing.
            If Not Page.IsPostBack AndAlso SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") = False Then
                Me.HideMe()
                Monitoring.Events.Raise(Monitoring.EventTypes.EventLog, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", Monitoring.EventCodes.LicenseNotFound, Nothing)
                Exit Sub
            End If

            ' Unlike the Init handler, this has no positive check, so an ID of "0" does set
            ' ContentId to 0 on both grids.
            Dim intContentId As Integer
            If Integer.TryParse(Me.ID, intContentId) Then
                grdListagem.ContentId = intContentId
                grdListagemHistorico.ContentId = intContentId
            End If

            ' Setup runs only while the control is not yet marked initialized. ReloadState is
            ' called before InicializaControle.
            If Not Inicializado Then
                ReloadState()
                InicializaControle()
            End If

            ' Script registration is skipped during partial (async) postbacks and runs on full
            ' page loads.
            If Not ScriptManager.GetCurrent(Page).IsInAsyncPostBack Then
                LoadScripts()
            End If

            ' Any non-empty value causes a rebind: either a timestamp from RefreshGrid{ID} or the
            ' REFRESHFIELDS marker. Only the marker also recomputes the columns first. The field
            ' is cleared afterwards so the next postback does not rebind for the same reason.
            If Not String.IsNullOrWhiteSpace(PostBackHidden.Value) Then
                If PostBackHidden.Value = "REFRESHFIELDS" Then
                    AjustaColunas()
                End If
                BindList(False)
                PostBackHidden.Value = String.Empty
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so the page still renders with whatever state was
            ' reached before the failure.
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.Page_Load", ex.Message.ToString, Monitoring.EventCodes.DefaultWebControlError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in a fixed order. ItemConfig is loaded only if absent, because LoadLabels,
    ''' InicializaFiltros and PageSetup come after it and PageSetup reads ItemConfig.PopUpTemplate.
    ''' Sort state is reset and the initialized flag is set before the first bind.
    ''' </summary>
    Private Sub InicializaControle()
        Try
            If ItemConfig Is Nothing Then
                LoadItemConfig()
            End If
            LoadLabels()
            InicializaFiltros()
            PageSetup()
            ' Page_Load calls this only when Inicializado is False, so on that path this block
            ' always runs.
            If Not Inicializado Then
                SortField = String.Empty
                Inicializado = True
                BindList(False)
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.InicializaControle", ex.Message.ToString, Monitoring.EventCodes.DefaultWebControlError, Nothing)
        End Try
    End Sub

    Private Sub PageSetup()
        ' Configures the popup loader from the stored template. A null ItemConfig fails here and
        ' is caught by InicializaControle.
        LorvavexLoader.SetConfig(Me.ItemConfig.PopUpTemplate)
        ' The name registered here must match the RefreshGrid{ID} function emitted by LoadScripts,
        ' so that a popup can trigger a grid refresh.
        LorvavexLoader.AddDependentRefresh("RefreshGrid" & Me.ID)
    End Sub

    Private Sub LoadLabels()
        Try
            btndelete.Text = WFWorkflow.Services.MngGlossary.GetText("delete")
            ' The onclick returns the function's result, so a false return from
            ' ConfirmDeleteItems{ID} cancels the delete postback.
            btndelete.Attributes.Add("onclick", $"return ConfirmDeleteItems{Me.ID}();")
            lblAvancada.Text = MyBase.GetText("advsearch")
            ' Formatting with an empty argument fills the search text's placeholder with nothing.
            btnBuscaAdv.Text = String.Format(Glossary.GetText("search"), "")
            btnexecute.Text = MyBase.GetText("run")

            lnkRefresh.Text = Services.MngGlossary.GetText("refresh")
            lnkRefresh.ToolTip = Services.MngGlossary.GetText("refresh")
            lnkCustomizar.Text = MyBase.GetText("custom")
            lnkCustomizar.ToolTip = MyBase.GetText("custom")
            ' Points at OpenCustom{ID}, which LoadScripts defines with the same suffix.
            lnkCustomizar.NavigateUrl = $"javascript:OpenCustom{Me.ID}()"

            lblprocesso.Text = WFWorkflow.Services.MngGlossary.GetText("process")
            lbletapa.Text = WFWorkflow.Services.MngGlossary.GetText("wfstep")
            lblcriacao.Text = WFWorkflow.Services.MngGlossary.GetText("startdate")
            lblsolic.Text = WFWorkflow.Services.MngGlossary.GetText("itemcreator")
            lblto.Text = Glossary.GetText("msgto")

            lblitemid.Text = WFWorkflow.Services.MngGlossary.GetText("itemid")
            lblitemname.Text = WFWorkflow.Services.MngGlossary.GetText("itemname")
            chkfinished.Text = WFWorkflow.Services.MngGlossary.GetText("addfinished")
            btnexport.Text = Glossary.GetText("export")
            btnexportHistory.Text = WFWorkflow.Services.MngGlossary.GetText("exporthistory")

            lblConteudo.Text = WFWorkflow.Services.MngGlossary.GetText("msgtext")
            ' The second finished checkbox reuses the first one's text rather than looking it up
            ' again.
            chkFinished2.Text = chkfinished.Text

            grdListagem.MasterTableView.NoMasterRecordsText = WFWorkflow.Services.MngGlossary.GetText("norecords")
            grdListagem.PagerStyle.Mode = Telerik.Web.UI.GridPagerMode.NumericPages
            grdListagem.PagerStyle.PagerTextFormat = WFWorkflow.Services.MngGlossary.GetText("publicpager")

            grdListagem.SortingSettings.SortToolTip = WFWorkflow.Services.MngGlossary.GetText("clicksort")
            ' FindByUniqueName returns Nothing for an unknown column name. The resulting exception
            ' is caught at the end of this method, and every header after that point keeps its
            ' default text.
            grdListagem.Columns.FindByUniqueName("ITEMID").HeaderText = WFWorkflow.Services.MngGlossary.GetText("id")
            grdListagem.Columns.FindByUniqueName("NOMEITEM").HeaderText = WFWorkflow.Services.MngGlossary.GetText("itemname")
            grdListagem.Columns.FindByUniqueName("PROCESSO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("process")
            grdListagem.Columns.FindByUniqueName("ETAPA").HeaderText = WFWorkflow.Services.MngGlossary.GetText("wfstep")
            grdListagem.Columns.FindByUniqueName("STATUS").HeaderText = WFWorkflow.Services.MngGlossary.GetText("status")
            grdListagem.Columns.FindByUniqueName("INICIO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("startdate")
            grdListagem.Columns.FindByUniqueName("GERADOR").HeaderText = WFWorkflow.Services.MngGlossary.GetText("itemcreator")
            grdListagem.Columns.FindByUniqueName("INICIOETAPA").HeaderText = WFWorkflow.Services.MngGlossary.GetText("stepstart")
            grdListagem.Columns.FindByUniqueName("PRIORIDADE").HeaderText = WFWorkflow.Services.MngGlossary.GetText("priority")
            grdListagem.Columns.FindByUniqueName("ITEMORIGEM").HeaderText = WFWorkflow.Services.MngGlossary.GetText("parentitem")
            grdListagem.Columns.FindByUniqueName("GESTORESETAPA").HeaderText = WFWorkflow.Services.MngGlossary.GetText("stepowner")
            grdListagem.Columns.FindByUniqueName("GESTORESPROCESSO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("processmanager")
            grdListagem.Columns.FindByUniqueName("USUARIOVINCULADO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("attacheduser")
            grdListagem.Columns.FindByUniqueName("DECISOES").HeaderText = WFWorkflow.Services.MngGlossary.GetText("decisions")

            grdListagemHistorico.Columns.FindByUniqueName("ID").HeaderText = WFWorkflow.Services.MngGlossary.GetText("id")
            grdListagemHistorico.Columns.FindByUniqueName("PROCESSOID").HeaderText = WFWorkflow.Services.MngGlossary.GetText("processid")
            grdListagemHistorico.Columns.FindByUniqueName("NOMEPROCESSO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("process")
            grdListagemHistorico.Columns.FindByUniqueName("ETAPA").HeaderText = WFWorkflow.Services.MngGlossary.GetText("wfstep")
            grdListagemHistorico.Columns.FindByUniqueName("SUBPROCESSO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("subprocess")
            grdListagemHistorico.Columns.FindByUniqueName("EXECUTOR").HeaderText = WFWorkflow.Services.MngGlossary.GetText("executor")
            grdListagemHistorico.Columns.FindByUniqueName("EXECUCAO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("execdate")
            grdListagemHistorico.Columns.FindByUniqueName("ACAO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("activity")
            grdListagemHistorico.Columns.FindByUniqueName("DESCRICAO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("wfmessage")
            grdListagemHistorico.Columns.FindByUniqueName("STATUS").HeaderText = WFWorkflow.Services.MngGlossary.GetText("status")
            grdListagemHistorico.Columns.FindByUniqueName("FINALIZADO").HeaderText = WFWorkflow.Services.MngGlossary.GetText("finished")
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.LoadLabels", ex.Message.ToString, Monitoring.EventCodes.DefaultWebControlError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a single script block for this instance. Every function name and the selection array
    ''' carry Me.ID as a suffix, so several workspace controls on one page do not overwrite each
    ''' other. The block is registered under the key "Control{ID}Script".
    ''' </summary>
    Private Sub LoadScripts()
        Try
            Dim ScriptUpdateBuilder As New StringBuilder

            ScriptUpdateBuilder.AppendLine()
            ' RefreshGrid{ID} writes the current time in milliseconds into the hidden field and
            ' posts back with that field as the target. The value is non-empty and differs on each
            ' call, so Page_Load rebinds the list.
            ScriptUpdateBuilder.AppendFormat("function RefreshGrid{0}() {{", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat(" var hiddenFieldID = '{0}'; ", PostBackHidden.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine("console.log('quando que isso roda?')")
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(" var hiddenField = $get(hiddenFieldID); ")
            ScriptUpdateBuilder.AppendLine(" if (hiddenField) {hiddenField.value = (new Date()).getTime();__doPostBack(hiddenFieldID,'');}}")

            ScriptUpdateBuilder.AppendFormat("function ConfirmDeleteItems{0}() {{", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ' $find needs the grid's client ID.
            ScriptUpdateBuilder.Append(String.Format("    if ($find(""{0}"").get_masterTableView().get_selectedItems().length > 0)", Me.grdListagem.ClientID))
            ScriptUpdateBuilder.AppendLine("{")
            ' The confirmation text is built by inserting the lowercased glossary word for items
            ' into the localized confirmation format.
            ScriptUpdateBuilder.Append(String.Format("        return confirm('{0}')", String.Format(Glossary.GetText("msgsuremp", Nothing), Services.MngGlossary.GetText("items").ToLower)))
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine("    } else {")
            ScriptUpdateBuilder.Append(String.Format("        alert('{0}');", Services.MngGlossary.GetText("selectitem")))
            ScriptUpdateBuilder.Append("        return false;")
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.Append("    }")
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.Append("}")

            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat("function OpenCustom{0}()", Me.ID)
            ScriptUpdateBuilder.AppendLine("{")

            ScriptUpdateBuilder.AppendFormat("var customWM = $find('{0}');", Me.CustomWindowManager.ClientID)

            ' The customization page gets the encrypted content id in its query string.
            ' CInt(Me.ID) throws for a non-numeric ID, which skips the rest of this method and
            ' leaves no script registered.
            ScriptUpdateBuilder.AppendFormat("    var customWnd = customWM.open(""{0}WFWorkflow/WFAreaTrabalhoCustom.aspx?CONTENTID={1}", Settings.AppSettings.Paths.Modules, DrataVia.Library.Encryption.EncNumber(CInt(Me.ID)))
            ScriptUpdateBuilder.AppendLine(""", ""WFListCustom"");")

            ScriptUpdateBuilder.AppendLine("}")

            ScriptUpdateBuilder.AppendFormat("function RefreshFields{0}() {{", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat(" var hiddenFieldID = '{0}';", PostBackHidden.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(" var hiddenField = $get(hiddenFieldID); ")
            ScriptUpdateBuilder.AppendLine(" if (hiddenField) {hiddenField.value = 'REFRESHFIELDS';__doPostBack(hiddenFieldID,'');}}")

            ' Hides both finished-item containers by setting display to none. ShowFinished{ID}
            ' below restores them as flex.
            ScriptUpdateBuilder.AppendFormat("function HideFinished{0}()", Me.ID)
            ScriptUpdateBuilder.AppendLine("{")
            ScriptUpdateBuilder.AppendFormat("    var chkElem = document.getElementById('{0}'); ", finished1.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat("    var chkElem2 = document.getElementById('{0}'); ", finished2.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine("    if(chkElem){chkElem.style.display='none';}")
            ScriptUpdateBuilder.AppendLine("    if(chkElem2){chkElem2.style.display='none';}")
            ScriptUpdateBuilder.AppendLine("}")

            ScriptUpdateBuilder.AppendFormat("function ShowFinished{0}()", Me.ID)
            ScriptUpdateBuilder.AppendLine("{")
            ScriptUpdateBuilder.AppendFormat("    var chkElem = document.getElementById('{0}'); ", finished1.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat("    var chkElem2 = document.getElementById('{0}'); ", finished2.ClientID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine("    if(chkElem){chkElem.style.display='flex';}")
            ScriptUpdateBuilder.AppendLine("    if(chkElem2){chkElem2.style.display='flex';}")
            ScriptUpdateBuilder.AppendLine("}")


            ' includeSelection carries no ID suffix, so a single variable is shared by every
            ' instance on the page. The selected-index array, by contrast, is per instance.
            ScriptUpdateBuilder.AppendLine("var includeSelection = 0;")
            ScriptUpdateBuilder.AppendFormat("var selectedIndexes{0} = [];", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ' When includeSelection is 1 and the click did not land on a checkbox input, the
            ' default selection is cancelled. The stored indexes plus the clicked row are then
            ' selected together, and the array is rebuilt from the grid's selected rows. In any
            ' other case the array is reset. Example: stored [2], cell click on row 5 gives [2,5],
            ' so rows 2 and 5 end up selected.
            ScriptUpdateBuilder.AppendFormat("function RowSelecting{0}(sender, eventArgs) {{", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(vbTab & "if (includeSelection == 1) {")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "includeSelection = 0;")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "var e = eventArgs.get_domEvent();")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "var targetElement = e.srcElement || e.target;")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "var MasterTable = sender.get_masterTableView()")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "if (targetElement.tagName.toLowerCase() != ""input"" && (!targetElement.type || targetElement.type.toLowerCase() != ""checkbox"")){")
            ScriptUpdateBuilder.AppendFormat(vbTab & vbTab & vbTab & "selectedIndexes{0}.push(eventArgs._itemIndexHierarchical);", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendFormat(vbTab & vbTab & vbTab & "var selIndexList = selectedIndexes{0};", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & "eventArgs.set_cancel(true);")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & "for (var i = 0; i < selIndexList.length; i++) {")
            ' selIndexList still points at the old array, so resetting selectedIndexes inside this
            ' loop does not cut the iteration short.
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & vbTab & "var row = MasterTable.get_dataItems()[selIndexList[i]];")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & vbTab & "row.set_selected(true);")
            ScriptUpdateBuilder.AppendFormat(vbTab & vbTab & "        selectedIndexes{0} = [];", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & "}")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "}")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "var selectedRows = MasterTable.get_selectedItems();")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "for (var i = 0; i < selectedRows.length; i++) {")
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & vbTab & "var itemIndex = selectedRows[i]._itemIndexHierarchical;")
            ScriptUpdateBuilder.AppendFormat(vbTab & vbTab & vbTab & "selectedIndexes{0}.push(itemIndex);", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(vbTab & vbTab & "}")
            ScriptUpdateBuilder.AppendLine(vbTab & "} else {")
            ScriptUpdateBuilder.AppendFormat(vbTab & vbTab & "selectedIndexes{0} = [];", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine(vbTab & "}")
            ScriptUpdateBuilder.AppendFormat(vbTab & "selectedIndexes{0}.push(eventArgs._itemIndexHierarchical);", Me.ID)
            ScriptUpdateBuilder.AppendLine()
            ScriptUpdateBuilder.AppendLine("}")

            ' A second registration under the same type and key is ignored, so a repeated load
            ' does not add a duplicate block.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "Control" & Me.ID & "Script", ScriptUpdateBuilder.ToString, True)

            ' Links the window's close event to the field refresh defined above.
            CustomWindowManager.OnClientClose = $"RefreshFields{Me.ID}"

            ' Routes grid row selection through the per-instance selection handler.
            grdListagem.ClientSettings.ClientEvents.OnRowSelecting = $"RowSelecting{Me.ID}"
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.LoadScripts", ex.Message.ToString, Monitoring.EventCodes.DefaultWebControlError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the initial action. Precedence goes: a Historic filter gives Historico; a Tasks list
    ''' or any filter other than AllCases gives Tarefas; Requests gives Historico; Both gives Ambos.
    ''' Any other combination keeps the stored value. Example: filter AllCases with Requests gives
    ''' Historico, but any filter other than Historic or AllCases with Requests gives Tarefas.
    ''' </summary>
    Private Sub LoadItemConfig()
        Try

            Dim myConfig As WFWorkflow.Objects.AreadeTrabalho.Configuracao = Services.Configuration.AreaDeTrabalho.GetInfo(CInt(ID))
            If FilterType = Objects.Constantes.FilterType.Historic Then
                myConfig.AcaoInicial = Objects.AreadeTrabalho.TipoAcaoInicial.Historico
            ElseIf OpenItemType = Objects.Constantes.ListType.Tasks OrElse FilterType <> Objects.Constantes.FilterType.AllCases Then
                myConfig.AcaoInicial = Objects.AreadeTrabalho.TipoAcaoInicial.Tarefas
            ElseIf OpenItemType = Objects.Constantes.ListType.Requests Then
                myConfig.AcaoInicial = Objects.AreadeTrabalho.TipoAcaoInicial.Historico
            ElseIf OpenItemType = Objects.Constantes.ListType.Both Then
                myConfig.AcaoInicial = Objects.AreadeTrabalho.TipoAcaoInicial.Ambos
            End If
            Me.ItemConfig = myConfig
            ' Column adjustment reads ItemConfig, so it must come after the assignment above.
            AjustaColunas()

            If ItemConfig.IntervaloAtualizacao > 0 Then
                contentTimer.Enabled = True
                ' The interval is stored in minutes and converted to milliseconds: 5 becomes
                ' 300000. A value of zero or below leaves the timer settings untouched.
                contentTimer.Interval = ItemConfig.IntervaloAtualizacao * 60000
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.LoadItemConfig", ex.Message.ToString, Monitoring.EventCodes.DefaultWebControlError, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only when the configuration allows selection and the profile schema defines
    ''' WFWorkArea. The user's saved value is a semicolon-separated list of field identifiers. Each
    ''' optional field is shown only if its identifier appears in the list, matched exactly and
    ''' case-sensitively. Example: "A;C" with optional fields A, B and C shows A and C and hides B.
    ''' An empty or blank saved value shows every optional field.
    ''' </summary>
    Private Sub AjustaColunas()
        If Me.ItemConfig.PermitirSelecao Then
            Dim UsuarioPossuiPref As Boolean = False
            ' Checks whether the property is declared in the profile configuration, not whether
            ' this user has stored a value.
            For Each Item As System.Configuration.SettingsProperty In ProfileBase.Properties
                If Item.Name = "WFWorkArea" Then
                    UsuarioPossuiPref = True
                    Exit For
                End If
            Next

            If UsuarioPossuiPref Then

                Dim CurrProfile As ProfileBase
                ' The profile is keyed by Windows logon under Windows authentication and by
                ' application login otherwise. The True argument marks it as an authenticated
                ' profile.
                If DrataVia.Library.Settings.IsWindowsAuthentication Then
                    CurrProfile = ProfileBase.Create(UserInfoManager.CurrentUser.WinLogon, True)
                Else
                    CurrProfile = ProfileBase.Create(UserInfoManager.CurrentUser.Login, True)
                End If

                Dim ColunasUsuarioAreaTrabalho As String = CStr(CurrProfile.GetPropertyValue("WFWorkArea"))

                If Not String.IsNullOrWhiteSpace(ColunasUsuarioAreaTrabalho) Then
                    Dim Campos As New List(Of String)
                    Campos.AddRange(ColunasUsuarioAreaTrabalho.Split(";"c))
                    For Each CampoOpcional As Objects.AreadeTrabalho.CampoListagem In ItemConfig.Campos.Where(Function(c) c.Opcional).Select(Function(c) c)
                        If Campos.Contains(CampoOpcional.Identificador) Then
                            CampoOpcional.Mostrar = True
                        Else
                            CampoOpcional.Mostrar = False
                        End If
                    Next
                Else
                    For Each CampoOpcional As Objects.AreadeTrabalho.CampoListagem In ItemConfig.Campos.Where(Function(c) c.Opcional) _
                                                                              .Select(Function(c)
                                                                                          Return c
                                                                                      End Function)
                        CampoOpcional.Mostrar = True
                    Next
                End If

            End If
        End If


        ' Starts at index 1, so every grid column except the first is set invisible.
        For rowcount As Integer = 1 To Me.grdListagem.Columns.Count - 1
            Me.grdListagem.Columns(rowcount).Visible = False
        Next

        ' The tooltip manager is enabled and shown only when PossiveisExecutores is set, and
        ' disabled and hidden otherwise.
        If Me.ItemConfig.PossiveisExecutores Then
            Me.myTooltipManager.Enabled = True
            Me.myTooltipManager.Visible = True
        Else
            Me.myTooltipManager.Enabled = False
            Me.myTooltipManager.Visible = False
        End If
    End Sub


#End Region

    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        ' hidGrafico is cleared before the rebind on a manual refresh.
        hidGrafico.Value = String.Empty
        BindList(False)
    End Sub

    ''' <summary>
    ''' LoadItemConfig enables the timer only for a positive interval. Each tick rebinds the list
    ''' without any other state change.
    ''' </summary>
    Private Sub contentTimer_Tick(sender As Object, e As EventArgs) Handles contentTimer.Tick
        BindList(False)
    End Sub
End Class
