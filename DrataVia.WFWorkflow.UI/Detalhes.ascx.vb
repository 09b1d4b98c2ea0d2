' Shows the details of one workflow item inside a parent LorvavexItem form: priority, status,
' creator, dates, SLA, deadlines and a grid of the item's step rows, with panels for managing the
' process and its steps. The current item, process, step and page config all come from the parent
' form. The selected step row, the manager's step, the single-step mode and the process-manager
' flag are kept in ViewState so they survive postbacks. On load the labels are localized and
' LoadValues runs; in list mode it calls BindGrid, which runs TrataGestorProcesso,
' TrataGestorEtapa and TrataUserVinculado before binding the rows. The event handlers for moving,
' deleting, selecting, attaching, detaching and observers call the item services and then rebind.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.UI
Imports DrataVia.WFWorkflow.Objects.Constantes

Imports System.Drawing.ColorTranslator
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.ItemProcesso
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.ValdaRex.Management.Settings
Partial Public Class Detalhes
    Inherits LorvavexComponentFactory

    ''' <summary>
    ''' Cache for the parent form. ParentForm fills it on first use, so later calls skip the
    ''' control-tree search.
    ''' </summary>
    Private _ParentForm As LorvavexItem

    ''' <summary>
    ''' Searches the control tree again on every call and ignores the cache. Page_Load uses it to
    ''' skip all work when the control is not hosted in a LorvavexItem, because every
    ''' ParentForm-based property needs that parent.
    ''' </summary>
    Private ReadOnly Property IsParentOK As Boolean
        Get
            Dim parentComponent As LorvavexItem = DirectCast(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            If parentComponent IsNot Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Finds the parent lazily and caches it. CurrentItem, CurrentProcess, PopUpConfig and the
    ''' other delegating properties all go through here, so each of them requires a hosting parent.
    ''' </summary>
    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            If _ParentForm Is Nothing Then
                _ParentForm = DirectCast(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            End If
            Return _ParentForm
        End Get
    End Property
    Friend ReadOnly Property CurrentItemInfo As ItemParametro.ItemPropertyValues
        Get
            Return ParentForm.CurrentItemInfo
        End Get
    End Property

    Private ReadOnly Property CurrentItem As Objects.Interfaces.IWItemProcesso
        Get
            Return ParentForm.CurrentItem
        End Get
    End Property

    Private ReadOnly Property CurrentProcess As Objects.Processo
        Get
            Return ParentForm.CurrentProcess
        End Get
    End Property

    Private ReadOnly Property CurrentStep As Objects.EtapaProcesso
        Get
            Return ParentForm.CurrentStep
        End Get
    End Property

    ''' <summary>
    ''' Zero when unset. Any nonzero value switches LoadValues to the single-step view, which hides
    ''' the grid and all management panels. It is not assigned anywhere in this control.
    ''' </summary>
    Friend Property SelectStep As Integer
        Get
            If ViewState("SelectStep") Is Nothing Then
                Return 0
            End If
            Return CInt(ViewState("SelectStep"))
        End Get
        Set(value As Integer)
            ViewState.Add("SelectStep", value)
        End Set
    End Property

    Private ReadOnly Property PopUpConfig As Objects.AreadeTrabalho.ItemPageConfig
        Get
            Return ParentForm.PopUpConfig
        End Get
    End Property


    ''' <summary>
    ''' The first read seeds ViewState from the parent's value. After that, values set by the
    ''' SELETAPAITEM command or the delete handler persist across postbacks. Zero means no step row
    ''' is selected.
    ''' </summary>
    Private Property EtapaItemId As Integer
        Get
            If ViewState("EtapaItemId") Is Nothing Then
                ViewState.Add("EtapaItemId", ParentForm.EtapaItemId)
            End If
            Return CInt(ViewState("EtapaItemId"))
        End Get
        Set(value As Integer)
            ViewState.Add("EtapaItemId", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the step-item id decoded from the STEPMGMNT request value. It stays 0 when that value
    ''' is absent.
    ''' </summary>
    Private Property ManagerEtapaItemId As Integer
        Get
            If ViewState("ManagerEtapaItemId") Is Nothing Then
                Return 0
            End If
            Return CInt(ViewState("ManagerEtapaItemId"))
        End Get
        Set(value As Integer)
            ViewState.Add("ManagerEtapaItemId", value)
        End Set
    End Property

    ''' <summary>
    ''' Computed once and then cached in ViewState, so later postbacks do not read the request
    ''' again. It is true only when the decrypted PROCESSMGMNT number equals the current item's
    ''' Item.Id. For example, a decoded 42 against item Id 42 gives True; any other number or a
    ''' missing value gives False.
    ''' </summary>
    Private ReadOnly Property ProcessManager As Boolean
        Get
            If ViewState("ProcessManager") Is Nothing Then
                If Not String.IsNullOrEmpty(Request("PROCESSMGMNT")) Then
                    If Library.Encryption.DecNumber(Request("PROCESSMGMNT")) = CurrentItem.Item.Id Then
                        ViewState.Add("ProcessManager", True)
                    Else
                        ViewState.Add("ProcessManager", False)
                    End If
                Else
                    ViewState.Add("ProcessManager", False)
                End If
            End If
            Return CBool(ViewState("ProcessManager"))
        End Get
    End Property

    Private ReadOnly Property HideId As Boolean
        Get
            Return ParentForm.HideId
        End Get
    End Property

    ''' <summary>
    ''' The labels are localized before values load, because LoadValues later overwrites some texts,
    ''' such as lblfinalizado.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsParentOK Then
            TrataRegionalization()
            LoadValues()
        End If
    End Sub
    Private Sub TrataRegionalization()


        lblCreatedByTitle.Text = MngGlossary.GetText("zuricreatedby")
        lblItemProcessCreatedDateTitle.Text = MngGlossary.GetText("itemprocesscreateddate")
        lblItemWorkflowCreatedDateTitle.Text = MngGlossary.GetText("itemworkflowcreateddate")
        lblProcessSLAStatusTitle.Text = MngGlossary.GetText("processslastatus")
        lblprioridadetit.Text = MngGlossary.GetText("priority")
        lblstatustit.Text = MngGlossary.GetText("status")
        lblobserv.Text = MngGlossary.GetText("itemobservers")
        btnobserv.Text = MngGlossary.GetText("addobservers")
        btnclearobserv.Text = MngGlossary.GetText("delobservers")
        lblmoveitem.Text = MngGlossary.GetText("movestep")
        btnatribuir.Text = MngGlossary.GetText("attach")
        btnDesvincular.Text = MngGlossary.GetText("detach")
        btnDesvinculaUser.Text = MngGlossary.GetText("detach")
        btnmover.Text = MngGlossary.GetText("chgstep")
        lblNametit.Text = MngGlossary.GetText("itemname")
        lblItemState.Text = MngGlossary.GetText("itemstate")
        lblstepDeadlinetitle.Text = MngGlossary.GetText("stepddline")
        lblProcessDeadLinetitle.Text = MngGlossary.GetText("processddline")

        '' grid
        grdEtapaItem.Columns.FindByUniqueName("NOMEPROCESSO").HeaderText = MngGlossary.GetText("process")
        ' Grid headers are found by the column UniqueName, so these names must match the grid
        ' markup.
        grdEtapaItem.Columns.FindByUniqueName("NOMEETAPA").HeaderText = MngGlossary.GetText("wfstep")
        grdEtapaItem.Columns.FindByUniqueName("GESTOR").HeaderText = MngGlossary.GetText("managers")
        grdEtapaItem.Columns.FindByUniqueName("INICIO").HeaderText = MngGlossary.GetText("stepstart")
        grdEtapaItem.Columns.FindByUniqueName("RESPONSAVEL").HeaderText = MngGlossary.GetText("attacheduser")
        grdEtapaItem.Columns.FindByUniqueName("STEPSLA").HeaderText = MngGlossary.GetText("msgsla")
        grdEtapaItem.Columns.FindByUniqueName("SUBPROCESS").HeaderText = MngGlossary.GetText("subprocess")
        grdEtapaItem.Columns.FindByUniqueName("EXCLUSAO").HeaderText = String.Empty

    End Sub
    Private Sub LoadValues()


        ' Looks up the priority by its numeric value within the item's process. When no
        ' configuration matches, it shows the raw number; a priority of 3 displays "N/A [3]".
        Dim thisPriority As Objects.Prioridade = Services.Configuration.Prioridade.GetInfobyValue(CurrentItem.Prioridade, CurrentItem.ProcessoId)

        If thisPriority IsNot Nothing Then
            lblprioridade.Text = thisPriority.Titulo
        Else
            lblprioridade.Text = String.Format("N/A [{0}]", CurrentItem.Prioridade.ToString)
        End If

        lblstatus.Text = CurrentItemInfo.Status

        lblCreatedBy.Text = Tools.GetUserName(CurrentItem.Item.UsuOwner)
        ' Reads DataInicio.Value directly, so the workflow item must have a start date.
        lblItemWorkflowCreatedDate.Text = CurrentItem.Item.DataInicio.Value.ToShortDateString() & " " & CurrentItem.Item.DataInicio.Value.ToShortTimeString()

        lblName.Text = CurrentItemInfo.Name

        '' item iniciado posteriormente ao registro no workflow
        If DateDiff(DateInterval.Minute, CurrentItem.DataInicio.Value, CurrentItem.Item.DataInicio.Value) > 1 Then

            processStart.Visible = True
            lblItemProcessCreatedDate.Text = CurrentItem.DataInicio.Value.ToShortDateString() & " " & CurrentItem.DataInicio.Value.ToShortTimeString()

        Else
            processStart.Visible = False
        End If

        Dim sla As Objects.EtapaSla

        '' SLA do processo
        If PopUpConfig.ShowStepSLA OrElse ParentForm.ListType = Objects.Constantes.ListType.Manager Then

            sla = Processo.Configuration.SLA.GetInfo(CurrentItem.SLAAtual)

            ' When no SLA is found, slaStatus keeps whatever visibility the markup gives it.
            If sla IsNot Nothing Then

                slaStatus.Visible = True

                lblProcessSLAStatus.Text = sla.Nome
                ' FromHtml turns the stored colour string, such as a hex code, into a Color for
                ' the label.
                lblProcessSLAStatus.ForeColor = FromHtml(sla.Cor)

            End If

        Else
            slaStatus.Visible = False
            grdEtapaItem.Columns.FindByUniqueName("STEPSLA").Visible = False
        End If


        ' A step-manager link supplies the manager's step. It becomes the selected row only when
        ' nothing was selected before, so an explicit selection wins.
        If Not String.IsNullOrEmpty(Request("STEPMGMNT")) Then

            ManagerEtapaItemId = Library.Encryption.DecNumber(Request("STEPMGMNT"))

            If EtapaItemId = 0 Then
                EtapaItemId = ManagerEtapaItemId
            End If


        End If

        If CurrentItem.Finalizado Then

            If CurrentItem.DataFim.HasValue Then
                ' The "finishedon" glossary text is a format string that receives the finish date.
                lblfinalizado.Text = String.Format(MngGlossary.GetText("finishedon"), CurrentItem.DataFim)
            Else
                lblfinalizado.Text = MngGlossary.GetText("finished")
            End If
        Else
            lblfinalizado.Text = MngGlossary.GetText("executing")
        End If

        ' Both deadline rows start hidden. The step deadline reappears only in the single-step
        ' branch, and the process deadline only when TrataGestorProcesso grants process
        ' management, although its label is filled here.
        stepDeadline.Visible = False

        If CurrentItem.DataLimite.HasValue Then
            lblProcessDeadLine.Text = CurrentItem.DataLimite.Value.ToShortDateString() & " " & CurrentItem.DataLimite.Value.ToShortTimeString()
        End If

        processDeadline.Visible = False

        ' List mode: the grid and item state show, and BindGrid decides the management panels.
        If SelectStep = 0 Then

            grdEtapaItem.Visible = True
            itemState.Visible = True


            BindGrid()

        Else

            ' Single-step mode loads the chosen step item only for its deadline and SLA colour;
            ' every manage panel is turned off.
            Dim cEtapaItem As Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(SelectStep, Nothing)

            If cEtapaItem IsNot Nothing AndAlso cEtapaItem.Deadline.HasValue Then

                stepDeadline.Visible = True

                lblstepDeadline.Text = cEtapaItem.Deadline.Value.ToShortDateString() & " " & cEtapaItem.Deadline.Value.ToShortTimeString()
                If cEtapaItem.EtapaSla IsNot Nothing Then
                    lblstepDeadline.ForeColor = FromHtml(cEtapaItem.EtapaSla.Cor)
                End If

            End If

            itemState.Visible = False
            pnlmanageprocess.Visible = False
            pnlmanagestep.Visible = False
            pnlUserAttach.Visible = False

            grdEtapaItem.Visible = False


        End If

    End Sub

    ''' <summary>
    ''' Each panel routine must run before the rows bind, and TrataUserVinculado must follow
    ''' TrataGestorEtapa because it reads pnlmanagestep.Visible.
    ''' </summary>
    Private Sub BindGrid()

        TrataGestorProcesso()

        TrataGestorEtapa()

        TrataUserVinculado()

        ' SemDetalhe holds roles that may not see step details. A user in those roles sees no grid
        ' unless they arrived as process manager or step manager. The early return skips binding
        ' and leaves lblfinalizado unchanged.
        If Not String.IsNullOrWhiteSpace(CurrentProcess.SemDetalhe) Then

            If Security.User.IsInRoles(CurrentProcess.SemDetalhe, True, False) Then
                If Not ProcessManager Then
                    If ManagerEtapaItemId = 0 Then
                        grdEtapaItem.Visible = False
                        Return
                    End If
                End If

            End If

        End If

        '' Se for owner, não precisa de validação
        Dim def As IEnumerable(Of Objects.Listagem.EtapaItem)
        ' The item's owner sees every step row; everyone else sees only rows that pass IsValidRow.
        If CurrentItem.Item.UsuOwner = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id Then
            def = Services.Listagens.EtapaItem.List(CurrentItem.Item.Id, CurrentProcess.Id)
        Else
            ' This query is deferred, so both the SUBPROCESS check and DataBind enumerate it. Each
            ' enumeration calls the listing service and IsValidRow again.
            def = (From e As Objects.Listagem.EtapaItem In Services.Listagens.EtapaItem.List(CurrentItem.Item.Id, CurrentProcess.Id) Where IsValidRow(e) Select e)
        End If


        ' The subprocess column shows only when at least one row belongs to a subprocess.
        grdEtapaItem.Columns.FindByUniqueName("SUBPROCESS").Visible = (From s In def Where s.SubProcessId <> 0 Select s).Any

        grdEtapaItem.MasterTableView.DataSource = def

        grdEtapaItem.DataBind()

        ' An unfinished item with no visible rows is labelled "stopped" instead of "executing".
        If grdEtapaItem.Items.Count = 0 Then

            If Not CurrentItem.Finalizado Then
                lblfinalizado.Text = MngGlossary.GetText("stopped")
            End If

            grdEtapaItem.Visible = False
        Else
            grdEtapaItem.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Main-process rows, and all rows when IsolateAttachments is off, always pass. A subprocess
    ''' row otherwise needs the current user named in the row's Gestores, equal to its Responsavel,
    ''' or in the roles of the step item's own managers.
    ''' </summary>
    Private Function IsValidRow(myItem As Objects.Listagem.EtapaItem) As Boolean
        If myItem.SubProcessId = 0 OrElse Not PopUpConfig.IsolateAttachments Then
            Return True
        End If

        '' Usuário logado é gestor da etapa do item
        If myItem.Gestores.Contains(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName) Then
            Return True
        End If

        '' Usuário logado é responsável pela etapa do item
        If AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName.Equals(myItem.Responsavel) Then
            Return True
        End If

        '' Usuário logado é gestor do processo
        Dim stepInfo = ItemProcesso.EtapaItem.GetInfo(myItem.EtapaItemId, Nothing)
        If AccessManagement.Security.IsInRoles(stepInfo.Gestores) Then
            Return True
        End If

        Return False
    End Function


    Private Sub grdEtapaItem_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdEtapaItem.ItemDataBound

        ' Only data rows are handled; header, footer and pager items return here.
        If Not e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem And Not e.Item.ItemType = Telerik.Web.UI.GridItemType.Item Then
            Return
        End If

        Dim item As Objects.Listagem.EtapaItem = DirectCast(e.Item.DataItem, Objects.Listagem.EtapaItem)

        ' The selected step row is highlighted. When none is selected, the manager's step from the
        ' request is highlighted instead.
        If item.EtapaItemId = EtapaItemId OrElse (EtapaItemId = 0 AndAlso item.EtapaItemId = ManagerEtapaItemId) Then
            e.Item.Selected = True
        End If

        If Not String.IsNullOrWhiteSpace(item.SLAName) Then
            Dim divCorEtapa As HtmlGenericControl = DirectCast(e.Item.FindControl("divCorEtapa"), HtmlGenericControl)
            Dim lblNomeSLAEtapa As Label = DirectCast(e.Item.FindControl("lblNomeSLAEtapa"), Label)
            If divCorEtapa IsNot Nothing Then
                divCorEtapa.Style.Add(HtmlTextWriterStyle.BackgroundColor, item.SLAColor)
            End If
            If lblNomeSLAEtapa IsNot Nothing Then
                lblNomeSLAEtapa.Text = item.SLAName
            End If
        End If

        Dim deletaBtn As ImageButton = DirectCast(e.Item.FindControl("btndeletapaitem"), ImageButton)

        ' The delete button is shown only to process managers. Its CommandArgument carries the
        ' step-item id that grdEtapaItem_ItemCommand reads back.
        deletaBtn.Visible = ProcessManager

        If ProcessManager Then

            deletaBtn.CommandName = "DELETAPAITEM"
            deletaBtn.CommandArgument = item.EtapaItemId
            ' The client-side confirm runs first, so cancelling it stops the postback.
            deletaBtn.Attributes.Add("onclick", "return confirm('" & String.Format(Globalization.Glossary.GetText("msgsuref", Nothing), MngGlossary.GetText("wfstep").ToLower) & "')")
            deletaBtn.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/delete.png"

        End If

        Dim sNomeEtapa As String = item.NomeEtapa

        ' For subprocess rows the subprocess name fills its column. The configured step name
        ' replaces the listed one only when the subprocess resolved to something other than the
        ' "N/A" sentinel.
        If item.SubProcessId > 0 Then

            Dim lblNomeSubprocesso As Label = DirectCast(e.Item.FindControl("lblNomeSubprocesso"), Label)
            lblNomeSubprocesso.Text = GetSubProcessName(item)
            If lblNomeSubprocesso.Text <> "N/A" Then

                sNomeEtapa = GetStepName(item, sNomeEtapa)

            End If


        End If

        Dim lblNomeEtapa As Label = DirectCast(e.Item.FindControl("lblNomeEtapa"), Label)
        lblNomeEtapa.Visible = False
        Dim lnkEtapa As LinkButton = DirectCast(e.Item.FindControl("lnkEtapa"), LinkButton)
        lnkEtapa.Visible = False

        ' Process managers get a link on every row except the selected one, and the link raises
        ' SELETAPAITEM. The selected row and all rows for other users show plain text.
        If ProcessManager AndAlso item.EtapaItemId <> EtapaItemId Then
            lnkEtapa.Visible = True
            lnkEtapa.Text = sNomeEtapa
            lnkEtapa.CommandName = "SELETAPAITEM"
            lnkEtapa.CommandArgument = item.EtapaItemId
        Else
            lblNomeEtapa.Visible = True
            lblNomeEtapa.Text = sNomeEtapa
        End If

        Dim lblResponsavel As Label = DirectCast(e.Item.FindControl("lblResponsavel"), Label)
        If lblResponsavel IsNot Nothing Then
            ' "N/A" is the listing's value for no attached user. Such rows show the localized "not
            ' attached" text and register a tooltip keyed "itemId|stepItemId", for example
            ' "15|230", unless the step-item id is 0.
            If Not item.Responsavel = "N/A" Then

                lblResponsavel.Text = item.Responsavel

            Else

                lblResponsavel.Text = MngGlossary.GetText("notattached")

                If item.EtapaItemId <> 0 Then
                    myTooltipManager.TargetControls.Add(lblResponsavel.ClientID, String.Format("{0}|{1}", CurrentItem.Item.Id, item.EtapaItemId), True)
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the name from the subprocess record. Id 7 titled "Review" gives "[7] Review". Without
    ''' a title it falls back to the Identifier with no id, and a missing record or empty fields
    ''' give "N/A", which ItemDataBound tests for.
    ''' </summary>
    Private Function GetSubProcessName(itemInfo As Objects.Listagem.EtapaItem) As String

        Dim subProcessInfo = ItemProcesso.SubProcess.GetInfo(itemInfo.SubProcessId)

        If subProcessInfo Is Nothing Then

            Return "N/A"

        ElseIf Not String.IsNullOrWhiteSpace(subProcessInfo.Title) Then

            Return String.Format("[{0}] {1}", itemInfo.SubProcessId, subProcessInfo.Title)
        ElseIf Not String.IsNullOrWhiteSpace(subProcessInfo.Identifier) Then

            Return subProcessInfo.Identifier

        Else
            Return "N/A"
        End If

    End Function


    ''' <summary>
    ''' Prefers the configured step name and keeps the listed name when the configuration is missing
    ''' or blank.
    ''' </summary>
    Private Function GetStepName(itemInfo As Objects.Listagem.EtapaItem, baseStepName As String) As String

        Dim stepInfo As Objects.EtapaProcesso = Processo.Configuration.Etapa.GetInfo(itemInfo.EtapaId)

        If stepInfo Is Nothing OrElse String.IsNullOrWhiteSpace(stepInfo.Nome) Then
            Return baseStepName
        Else
            Return stepInfo.Nome
        End If

    End Function
    ''' <summary>
    ''' Trata a exibição de gestores do processo
    ''' </summary>
    Private Sub TrataGestorProcesso()

        ' Process management needs both the PROCESSMGMNT link for this item and membership in the
        ' process's manager roles. It then reveals the process deadline, the management panel and
        ' the delete column.
        If ProcessManager AndAlso AccessManagement.Security.IsInRoles(CurrentProcess.Gestores) Then
            '' Libera gestão de processo
            processDeadline.Visible = True
            pnlmanageprocess.Visible = True
            grdEtapaItem.Columns.FindByUniqueName("EXCLUSAO").Visible = True

            ' Se processo for finalizado, não permite mover itens
            If CurrentItem.Finalizado Then

                pnlmoveitem.Visible = False

            Else

                ' Passing False keeps an already filled list across postbacks, so the user's
                ' choice in lstetapas is not reset.
                LoadSteps(False)

            End If

        Else

            pnlmanageprocess.Visible = False
            grdEtapaItem.Columns.FindByUniqueName("EXCLUSAO").Visible = False

        End If

    End Sub
    ''' <summary>
    ''' Fills the move target list. The first entry is a "0" placeholder, followed by main-scope
    ''' steps the item has not visited yet. When the process has non-main scopes, it adds every step
    ''' whose scope matches one of the item's subprocesses, even a visited one, because such a step
    ''' can run once per subprocess. Example: steps 1 and 2 in main and step 3 in scope "rev", with
    ''' step 1 visited and a "rev" subprocess, list 2 and 3 by name.
    ''' </summary>
    Private Sub LoadSteps(forceUpdate As Boolean)

        ' A filled list is kept unless a caller forces a refresh after the visited steps changed.
        If lstetapas.Items.Count > 0 AndAlso Not forceUpdate Then
            Return
        End If

        lstetapas.AutoPostBack = False
        lstSubprocessos.Visible = False

        Dim etapaProcList As IEnumerable(Of Objects.ScopedSteps) = Processo.Configuration.Etapa.ListScoped(CurrentProcess.Id)
        Dim itemEtapaList As IEnumerable(Of Objects.EtapaItem) = ItemProcesso.EtapaItem.List(CurrentItem.Id, -1, False, 0, Nothing)

        '' Itens executados não podem ser movidos
        Dim hideSteps = (From i In itemEtapaList Select i.EtapaId).Distinct
        '' Listagem de etapas permitidas
        Dim stepsList = (From s In etapaProcList Where s.Scope = "main" AndAlso Not hideSteps.Contains(s.Id) Select s.Id).ToList

        If (From s In etapaProcList Where s.Scope <> "main").Any Then

            ' AutoPostBack is on only when subprocess scopes exist, so
            ' lstetapas_SelectedIndexChanged can fill the subprocess list.
            lstetapas.AutoPostBack = True

            '' Em um processo etapa ainda pode ser executar mais de um item, dependendo do comportamento do subprocesso
            Dim subProcList As IEnumerable(Of IWSubprocess) = ItemProcesso.SubProcess.List(CurrentItem.Id, CurrentItem.Finalizado)
            Dim subProcessScopes As IEnumerable(Of String) = (From s In subProcList Select s.Scope).Distinct

            stepsList.AddRange((From s In etapaProcList Where subProcessScopes.Contains(s.Scope) Select s.Id).ToArray)

        End If

        lstetapas.Items.Clear()
        lstetapas.Items.Add(New ListItem(MngGlossary.GetText("selstep"), "0"))

        If stepsList.Any Then

            For Each i In (From s In etapaProcList Where stepsList.Contains(s.Id) Order By s.Name)
                lstetapas.Items.Add(New ListItem(String.Format("{0} [{1}]", i.Name, i.Id), i.Id.ToString))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns true when any requested id matches a subprocess in the list. For ids {4, 9} and a
    ''' list holding 9, it returns True; Nothing or an empty set returns False.
    ''' </summary>
    Private Function HasOpenSubprocess(subIds As IEnumerable(Of Integer), subList As IEnumerable(Of IWSubprocess)) As Boolean
        If subIds Is Nothing OrElse Not subIds.Any Then
            Return False
        End If

        For Each subId As Integer In subIds
            If (From s In subList Where s.Id = subId).Any Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The handler acts only when LoadSteps enabled postback. Choosing the "0" placeholder finds no
    ''' step and takes the main branch.
    ''' </summary>
    Private Sub lstetapas_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstetapas.SelectedIndexChanged
        If lstetapas.AutoPostBack Then
            '' Verifica o sub processo correto para etapas de subprocesso
            Dim myStep = (From s In Processo.Configuration.Etapa.ListScoped(CurrentProcess.Id) Where s.Id = CInt(lstetapas.SelectedValue) Select s).FirstOrDefault

            ' For a main step, the subprocess list gets a single hidden "0" entry, so
            ' btnmover_Click moves within the main process.
            If myStep Is Nothing OrElse myStep.Scope = "main" Then
                lstSubprocessos.Items.Clear()
                lstSubprocessos.Items.Add(New ListItem(MngGlossary.GetText("mainprocess"), "0"))
                lstSubprocessos.Visible = False
            Else
                lstSubprocessos.Items.Clear()
                lstSubprocessos.Visible = True
                Dim lstSP = (From s In ItemProcesso.SubProcess.List(CurrentItem.Id, CurrentItem.Finalizado) Where s.Scope = myStep.Scope Select s).ToList
                Dim lstEtapasItem = ItemProcesso.EtapaItem.List(CurrentItem.Id, -1, False, 0, Nothing)

                For Each s As IWSubprocess In (From sp In lstSP Order By sp.GetTitle)

                    ' Only subprocesses of the step's scope that have no step item for this step
                    ' yet are offered.
                    If Not (From eti In lstEtapasItem Where eti.SubProcessId = s.Id AndAlso eti.EtapaId = CInt(lstetapas.SelectedValue)).Any Then

                        lstSubprocessos.Items.Add(New ListItem(String.Format("{0} [{1}]", s.GetTitle, s.Id), s.Id.ToString))

                    End If

                Next
            End If

        End If

    End Sub

    Private Sub btnmover_Click(sender As Object, e As System.EventArgs) Handles btnmover.Click

        ' Index 0 is the placeholder, so a real step must be picked.
        If lstetapas.SelectedIndex > 0 Then

            Try
                ' Verifica se já foi executado

                Dim etapaId As Integer = 0
                Dim subProcessId As Integer = 0

                If Not String.IsNullOrWhiteSpace(lstetapas.SelectedValue) Then
                    etapaId = CInt(lstetapas.SelectedValue)
                End If

                ' When the subprocess list is visible, a subprocess must be chosen before moving.
                If lstSubprocessos.Visible AndAlso String.IsNullOrWhiteSpace(lstSubprocessos.SelectedValue) Then
                    SetModuleStartupScript("Error", String.Format("alert('{0} !');", MngGlossary.GetText("selsubprocess")))
                    Exit Sub
                ElseIf lstSubprocessos.Visible Then
                    subProcessId = CInt(lstSubprocessos.SelectedValue)

                End If

                ' A move that would duplicate an existing step item for the same step and
                ' subprocess is silently ignored.
                If (From s In ItemProcesso.EtapaItem.List(CurrentItem.Id, -1, False, 0, Nothing) Where s.SubProcessId = subProcessId AndAlso s.EtapaId = etapaId).Any Then
                    Exit Sub
                End If

                ItemProcesso.MoveItemParaEtapa(CurrentItem, etapaId, subProcessId, AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id)

                ' After the move the grid is rebound and the step list is force-reloaded, because
                ' the visited steps changed.
                BindGrid()

                LoadSteps(True)

            Catch ex As Exception

                ' Failures are logged as critical monitoring events and reported with a generic
                ' update-error alert.
                Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "Item Steps", ex.ToString, Monitoring.EventCodes.ItemStepsProcessError, Nothing)

                SetModuleStartupScript("Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("item")) & "');")
            End Try

        Else
            SetModuleStartupScript("Error", String.Format("alert('{0} !');", MngGlossary.GetText("selstep")))
        End If

    End Sub

    Private Sub grdEtapaItem_ItemCommand(sender As Object, e As Telerik.Web.UI.GridCommandEventArgs) Handles grdEtapaItem.ItemCommand
        If e.CommandName = "DELETAPAITEM" Then

            Dim myItem As Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            If myItem IsNot Nothing AndAlso myItem.Id > 0 Then

                ' Deleting the selected row clears the selection so later panels do not point at a
                ' removed step item.
                If EtapaItemId = myItem.Id Then
                    EtapaItemId = 0
                End If

                ' The step configuration is read before the delete so its name can go into the
                ' history message.
                Dim etapaConfig = Processo.Configuration.Etapa.GetInfo(myItem.EtapaId)

                ItemProcesso.EtapaItem.Delete(myItem.Id)

                ' The history entry records the value currently chosen in lstetapas.
                ItemWorkflow.Historico.Create(myItem, CurrentItem, String.Format(MngGlossary.GetText("removedstep"), etapaConfig.Nome), HistoryLogLevel.Error,
                ComponenteProcesso.ItemEtapa, CInt(lstetapas.SelectedValue), 0, ValdaRex.Management.Settings.CurrentUser.Id)
            End If

            ' The step list is force-reloaded because a removed main step becomes a valid target
            ' again.
            LoadSteps(True)
            BindGrid()
        ElseIf e.CommandName = "SELETAPAITEM" Then

            Dim myItem As Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            If myItem IsNot Nothing AndAlso myItem.Id > 0 Then

                ' Selecting a row and rebinding reruns TrataGestorEtapa for the newly chosen step
                ' item.
                EtapaItemId = myItem.Id
                BindGrid()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Trata a exibição de gestores da etapa
    ''' </summary>
    Private Sub TrataGestorEtapa()

        ' Step management needs a selected step item and either the process-manager link or a
        ' selection equal to the manager's step from the request.
        pnlmanagestep.Visible = False

        ' Gestão de etapa sendo feita pelo gestor do processo ou gestor da etapa
        If (EtapaItemId > 0 AndAlso ProcessManager) OrElse (EtapaItemId > 0 AndAlso EtapaItemId = ManagerEtapaItemId) Then
            Dim etapaItemInfo = ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)

            If etapaItemInfo IsNot Nothing AndAlso etapaItemInfo.Id <> 0 Then

                Dim etapaInfo = Processo.Configuration.Etapa.GetInfo(etapaItemInfo.EtapaId)

                If etapaInfo IsNot Nothing AndAlso etapaInfo.Id <> 0 Then

                    ' Gestão de etapa sendo feita pelo gestor do processo ou gestor da etapa
                    Dim gestores As String = etapaItemInfo.Gestores

                    ' Managers set on the step item override those in the step configuration; the
                    ' configuration applies only when the item's list is blank.
                    If String.IsNullOrWhiteSpace(gestores) Then
                        gestores = etapaInfo.Gestores
                    End If

                    If ProcessManager OrElse AccessManagement.Security.IsInRoles(gestores) Then

                        Dim stepName As String = etapaInfo.Nome
                        If etapaItemInfo.SubProcessId <> 0 Then
                            Dim subProcessInfo = ItemProcesso.SubProcess.GetInfo(etapaItemInfo.SubProcessId)
                            If subProcessInfo IsNot Nothing Then
                                ' Subprocess steps are titled "subprocess/step" in the assignment
                                ' label.
                                stepName = String.Format("{0}/{1}", subProcessInfo.Title, etapaInfo.Nome)
                            End If
                        End If

                        lblattribuser.Text = String.Format(MngGlossary.GetText("attribuser"), stepName)
                        pnlmanagestep.Visible = True
                    End If

                    ' The detach button follows whether a user is attached, even when the
                    ' management panel stays hidden.
                    If etapaItemInfo.UsuVinculado = 0 Then
                        btnDesvincular.Visible = False
                    Else
                        btnDesvincular.Visible = True
                    End If

                End If

            End If

        End If

    End Sub

    Private Sub btnatribuir_Click(sender As Object, e As System.EventArgs) Handles btnatribuir.Click

        ' A selected value of 0 means no user was chosen.
        If CInt(attribUser.SelectedValue) = 0 Then
            Return
        End If

        Try

            Dim myStepItem As Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)

            ' The attachment goes to the currently selected step item, so EtapaItemId must point
            ' at an existing row.
            myStepItem.UsuVinculado = CInt(attribUser.SelectedValue)

            ItemProcesso.EtapaItem.Update(myStepItem)


            ' attribUser is cast to RadComboBox to read the chosen user's display text for the
            ' history message.
            ItemWorkflow.Historico.Create(myStepItem, CurrentItem, String.Format(MngGlossary.GetText("assignedstep"), CType(attribUser, Telerik.Web.UI.RadComboBox).SelectedItem.Text), HistoryLogLevel.Error,
                    ComponenteProcesso.ItemDetails, 0, 0, ValdaRex.Management.Settings.CurrentUser.Id)

            BindGrid()

        Catch ex As Exception
            SetModuleStartupScript("Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("item")) & "');")

        End Try

    End Sub

    Private Sub btnDesvincular_Click(sender As Object, e As System.EventArgs) Handles btnDesvincular.Click

        Engine.DesvinculaItem(EtapaItemId, ValdaRex.Management.Settings.CurrentUser.Id)

        ' This binds the full unfiltered listing, but BindGrid at the end rebinds with the owner
        ' and IsValidRow filtering, so that second binding is what is finally shown.
        grdEtapaItem.MasterTableView.DataSource = Services.Listagens.EtapaItem.List(CurrentItem.Item.Id, -1)

        grdEtapaItem.DataBind()

        ' The step item is read after detaching, so the history entry records its post-detach
        ' state.
        ItemWorkflow.Historico.Create(ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing), CurrentItem,
        MngGlossary.GetText("detachedstep"), HistoryLogLevel.Error,
        ComponenteProcesso.ItemDetails, 0, 0, ValdaRex.Management.Settings.CurrentUser.Id)

        BindGrid()

    End Sub


    ''' <summary>
    ''' Trata se o usuário logado está vinculado na etapa
    ''' </summary>
    Private Sub TrataUserVinculado()

        ' The self-detach panel shows only when the management panel is hidden and the current
        ' user is the attached user, so the two panels are never both visible.
        pnlUserAttach.Visible = False

        '' Evita que ambos os controles fiquem visíveis
        If Not pnlmanagestep.Visible Then

            Dim etapaItemInfo = ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)

            If etapaItemInfo IsNot Nothing AndAlso etapaItemInfo.Id <> 0 AndAlso
                        etapaItemInfo.UsuVinculado <> 0 AndAlso
                        etapaItemInfo.UsuVinculado = ValdaRex.Management.Settings.CurrentUser.Id Then

                pnlUserAttach.Visible = True

            End If

        End If
    End Sub


    Private Sub btnDesvinculaUser_Click(sender As Object, e As System.EventArgs) Handles btnDesvinculaUser.Click

        ' Detaches the current user's attachment from the selected step item, logs it with the
        ' user's name, then rebinds so the panel disappears.
        Engine.DesvinculaItem(EtapaItemId, ValdaRex.Management.Settings.CurrentUser.Id)

        ItemWorkflow.Historico.Create(ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing), CurrentItem,
                        String.Format(MngGlossary.GetText("detacheduser"), ValdaRex.Management.Settings.CurrentUser.FullName), HistoryLogLevel.Error,
                        ComponenteProcesso.ItemDetails, 0, 0, ValdaRex.Management.Settings.CurrentUser.Id)

        BindGrid()

    End Sub


#Region "OBSERVERS"
    Private Sub btnobserv_Click(sender As Object, e As EventArgs) Handles btnobserv.Click
        ' A role value of 0 means none was chosen. The selected role is added as a reader of the
        ' item, and an alert confirms it.
        If CInt(observerRole.SelectedValue) <> 0 Then
            ItemProcesso.AddReaders(CurrentItem, observerRole.SelectedValue)
            SetModuleStartupScript("EXECOK", String.Format("alert('{0}');", MngGlossary.GetText("msgokobserver")))
        End If
    End Sub

    Private Sub btnclearobserv_Click(sender As Object, e As EventArgs) Handles btnclearobserv.Click
        ' Removes every observer of the item with no confirmation step, then shows a success
        ' alert.
        ItemProcesso.ClearReaders(CurrentItem)
        SetModuleStartupScript("EXECOK", String.Format("alert('{0}');", MngGlossary.GetText("msgokdelobs")))
    End Sub
#End Region
End Class
