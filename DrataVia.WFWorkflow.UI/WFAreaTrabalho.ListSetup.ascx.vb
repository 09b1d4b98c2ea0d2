' Builds the query parameters for the work-area item list from the current list type, the module
' configuration and the on-page filter controls. It also decides whether every row matching the
' filter must be loaded, and on the first request it registers a startup script that opens a
' requested item. GetItemCommand reads CurrentItemType, which GetFilterParams fills with a default
' when it is blank. Grid commands change the chosen step item and reload through BindList(False).
' Column order is set to the configured field order, and tooltip targets gathered in _targets are
' attached before the grid renders.
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.BaseModules.UI
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

#Region "Controles do ASCX"

#End Region

    Private Function GetFilterParams(ByVal exportMode As Boolean) As ListParameters

        Dim csValue As New ListParameters

        'Define o valor padrão da lista (em geral, INBOX e OBSERVERS)

        If String.IsNullOrWhiteSpace(CurrentItemType) Then
            ' If AcaoInicial matches none of these three cases, CurrentItemType stays blank and
            ' the Case Else below returns a ListType.None result.
            Select Case ItemConfig.AcaoInicial
                Case TipoAcaoInicial.Itens
                    CurrentItemType = "INBOX"
                Case TipoAcaoInicial.MeusItens
                    CurrentItemType = "MYITEMS"
                Case TipoAcaoInicial.Observando
                    CurrentItemType = "OBSERVERS"
            End Select

            ' MontaProcesso runs only on this defaulting pass, that is, when no item type had been
            ' set yet.
            If lstprocesso.Visible Then
                MontaProcesso()
            End If
        End If

        With csValue
            Select Case CurrentItemType
                Case "INBOX"
                    .ListType = ListType.Inbox
                Case "MYITEMS"
                    .ListType = ListType.MyItems
                    ' Only MYITEMS and OBSERVERS copy the grouping setting; INBOX leaves
                    ' GroupItems at its default.
                    .GroupItems = ItemConfig.AgruparItens
                Case "OBSERVERS"
                    .ListType = ListType.Observers
                    .GroupItems = ItemConfig.AgruparItens
                Case Else
                    .ListType = ListType.None
                    ' The early return means an unrecognised type gets no process, date, sort or
                    ' marker filters at all.
                    Return csValue
            End Select

            ' SetCurrentProcessId must run before CurrentProcessId is read on the next line.
            SetCurrentProcessId()

            .ProcessId = CurrentProcessId
            .FilterProcessStep = ItemConfig.FilterProcessStep

            ' A selected process above 0 overrides CurrentProcessId. A "PROCESS" entry in
            ' ListFilters later overrides both.
            If lstprocesso.SelectedItem IsNot Nothing AndAlso CInt(lstprocesso.SelectedValue) > 0 Then
                .ProcessId = CInt(lstprocesso.SelectedValue)
            End If

            If lstetapa.SelectedItem IsNot Nothing Then
                .StepId = CInt(lstetapa.SelectedValue)
            End If

            .ItemName = txtitemname.Text

            ' IsNumeric also accepts decimals such as "12.7", which CInt rounds to 13.
            If Not String.IsNullOrWhiteSpace(txtitemid.Text) AndAlso IsNumeric(txtitemid.Text) Then
                .ItemId = CInt(txtitemid.Text)
            End If

            'Datas da etapa não são filtradas
            If Not String.IsNullOrWhiteSpace(datefrom.Text) AndAlso IsDate(datefrom.Text) Then
                .StartDate = CDate(datefrom.Text)
            End If

            If Not String.IsNullOrWhiteSpace(dateto.Text) AndAlso IsDate(dateto.Text) Then
                .EndDate = CDate(dateto.Text)
                ' The end date is pushed to 23:59:59 so the whole chosen day is included, e.g.
                ' 10/03 becomes 10/03 23:59:59.
                .EndDate = New Date(.EndDate.Year, .EndDate.Month, .EndDate.Day, 23, 59, 59)
            End If

            .ItemOwner = UserPicker.SelectedValue
            ' The search box is taken from txtBusca2 when the content filter panel is visible,
            ' otherwise from txtBusca.
            .SearchText = If(flConteudo.Visible, txtBusca2.Text, txtBusca.Text)
            .CurrentUser = UserInfoManager.CurrentUser.Id
            .ExecuteBatch = ItemConfig.HabilitarLote

            ' If neither sort source is set, SortFields stays Nothing rather than becoming an
            ' empty list.
            Dim sortFields As List(Of String) = Nothing

            If Not String.IsNullOrWhiteSpace(ItemConfig.SortColumn) OrElse Not String.IsNullOrWhiteSpace(SortField) Then
                sortFields = New List(Of String)()
            End If

            ' The grid's own SortField is added before the configured SortColumn, so it comes
            ' first in the list.
            If Not String.IsNullOrWhiteSpace(SortField) Then
                sortFields.Add(SortField)
            End If

            If Not String.IsNullOrWhiteSpace(ItemConfig.SortColumn) Then
                sortFields.Add(ItemConfig.SortColumn)
            End If

            .SortFields = sortFields

            ' Finished items are included when either of the two checkboxes is checked.
            .AddFinished = chkfinished.Checked Or chkFinished2.Checked
            ' Blank parameter boxes become Nothing; any other value is trimmed.
            .ItemParam1 = If(String.IsNullOrWhiteSpace(txtParam1.Text), Nothing, txtParam1.Text.Trim)
            .ItemParam2 = If(String.IsNullOrWhiteSpace(txtParam2.Text), Nothing, txtParam2.Text.Trim)
            .ItemParam3 = If(String.IsNullOrWhiteSpace(txtParam3.Text), Nothing, txtParam3.Text.Trim)
            .ItemParam4 = If(String.IsNullOrWhiteSpace(txtParam4.Text), Nothing, txtParam4.Text.Trim)
            .ItemParam5 = If(String.IsNullOrWhiteSpace(txtParam5.Text), Nothing, txtParam5.Text.Trim)
            .ItemParam6 = If(String.IsNullOrWhiteSpace(txtParam6.Text), Nothing, txtParam6.Text.Trim)
            .ItemParam7 = If(String.IsNullOrWhiteSpace(txtParam7.Text), Nothing, txtParam7.Text.Trim)
            .ItemParam8 = If(String.IsNullOrWhiteSpace(txtParam8.Text), Nothing, txtParam8.Text.Trim)
            .ItemParam9 = If(String.IsNullOrWhiteSpace(txtParam9.Text), Nothing, txtParam9.Text.Trim)
            .ItemParam10 = If(String.IsNullOrWhiteSpace(txtParam10.Text), Nothing, txtParam10.Text.Trim)

            Select Case FilterType
                Case FilterType.NoShow
                    .Attached = True
                    ' Comparing with Nothing treats the default value of SLAFilterValue as no SLA
                    ' filter, so no dictionary is created.
                    If SLAFilterValue <> Nothing Then
                        .FilterFields = New Dictionary(Of String, String)
                        .FilterFields.Add("SLAPROCESS", SLAFilterValue.ToString)
                    End If
                Case FilterType.Unknow
                    .Attached = False
                    If SLAFilterValue <> Nothing Then
                        .FilterFields = New Dictionary(Of String, String)
                        .FilterFields.Add("SLAPROCESS", SLAFilterValue.ToString)
                    End If
                Case FilterType.MyFiles
                    'Meus Arquivos
                    .ItemOwner = UserInfoManager.CurrentUser.Id
                Case FilterType.MyFilesToday
                    ' StepEndDate is the end of today minus seven days, e.g. on the 15th it is the
                    ' 8th at 23:59:59.
                    .StepEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59).AddDays(-7)
                Case FilterType.Overdue
                    .DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                    .DueEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
                Case FilterType.WeekToComplete
                    .DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                    ' 7 - DayOfWeek reaches the coming Sunday, since Sunday is 0. On Wednesday (3)
                    ' that adds 4 days. On Sunday itself it adds 7, reaching the next Sunday.
                    .DueEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59).AddDays(7 - Now.DayOfWeek)
                Case FilterType.MonthToComplete
                    .DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                    ' Day 0 of next month is the last day of the current month, taken at 23:59:59. In
                    ' December, month 13 rolls over into January of the next year.
                    .DueEndDate = DateSerial(Now.Year, Now.Month + 1, 0).Add(New TimeSpan(23, 59, 59))
                Case FilterType.LateStart
                    ' LateStart sets only an upper due bound, the current moment, with no start
                    ' bound.
                    .DueEndDate = Now
            End Select


            ' This may be replaced below by the first part of FiltrarMarcador when the grid has no
            ' marker filters.
            .LoadMarkerValues = ItemConfig.AgruparMarcador

            'Se houver algum filtro (marcadores) na grade, habilito a coleção de filtros
            If ListFilters IsNot Nothing Then

                ' FilterFields may already hold SLAPROCESS from the FilterType step, so it is only
                ' created when still Nothing.
                If .FilterFields Is Nothing Then
                    .FilterFields = New Dictionary(Of String, String)
                End If

                ' PROCESS is not a field filter: it overrides the process id, and the loop skips
                ' it.
                If ListFilters.ContainsKey("PROCESS") Then
                    .ProcessId = CInt(ListFilters("PROCESS"))
                End If

                For Each filter As String In ListFilters.Keys

                    If filter = "PROCESS" Then Continue For

                    Dim strValor As String = ListFilters(filter)
                    ' "N/A" is treated as blank, so that marker adds no filter.
                    If strValor = "N/A" Then strValor = String.Empty

                    If Not String.IsNullOrWhiteSpace(strValor) Then
                        If filter = "FIELD" Then
                            ' The FIELD value is joined to the configured grouping field with a þ
                            ' separator, e.g. field "Campo" and value "X" give "CampoþX".
                            .FilterFields.Add(filter, String.Format("{0}þ{1}", ItemConfig.AgruparCampo, strValor))
                        Else 'Evita incluir marcadores duplicados
                            ' A key already present, such as SLAPROCESS, keeps its earlier value.
                            If Not .FilterFields.ContainsKey(filter) Then
                                .FilterFields.Add(filter, strValor)
                            End If
                        End If
                    End If
                Next

            Else
                ' The configured marker is used only when the grid supplies no ListFilters. The
                ' text before the first þ becomes LoadMarkerValues and the text after it becomes
                ' the MARKER filter. For "AþB" that gives "A" and "B"; any further parts are
                ' ignored.
                If Not String.IsNullOrWhiteSpace(ItemConfig.FiltrarMarcador) AndAlso ItemConfig.FiltrarMarcador.Contains("þ") Then
                    If .FilterFields Is Nothing Then
                        .FilterFields = New Dictionary(Of String, String)
                    End If

                    .LoadMarkerValues = ItemConfig.FiltrarMarcador.Split(New Char() {"þ"c})(0)
                    .FilterFields.Add("MARKER", ItemConfig.FiltrarMarcador.Split(New Char() {"þ"c})(1))
                End If

            End If

            .FilterSubProcess = LorvavexLoader.PopUpConfig.IsolateAttachments
            .FiltrarCampo = ItemConfig.FiltrarCampo

        End With

        Return csValue

    End Function

#Region "Preparar o Carregamento da Lista"

    'Verifica se o código da etapa foi informado para carregamento direto do item
    Private Sub CheckOpenOnLoad(ByVal listItems As IEnumerable(Of Listagem.Item))

        ' The item is opened only on the first GET, so postbacks never re-open it.
        If Page.IsPostBack Then Exit Sub
        If (OpenItemStepId < 1) AndAlso (OpenItemId < 1) Then
            Exit Sub
        End If

        ' A step id takes precedence over an item id when both are given.
        If OpenItemStepId > 0 Then
            ' Rows with a blank EtapaItemId are skipped before CInt, and the first match wins.
            Dim itemInfo As Listagem.Item = (From i As Listagem.Item In listItems Where Not String.IsNullOrWhiteSpace(i.EtapaItemId) AndAlso CInt(i.EtapaItemId) = OpenItemStepId).Select(Function(i) i).FirstOrDefault

            If itemInfo IsNot Nothing Then
                ' Both branches register under the same "OpenItem" key, so only one open script is
                ' registered per page type.
                Page.ClientScript.RegisterStartupScript(Page.GetType, "OpenItem", GetItemCommand(itemInfo), True)
            End If
        ElseIf OpenItemId > 0 Then
            Dim itemInfo As Listagem.Item = (From i As Listagem.Item In listItems Where i.ItemWorkflowId = OpenItemId).Select(Function(i) i).FirstOrDefault

            If itemInfo IsNot Nothing Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "OpenItem", GetItemCommand(itemInfo), True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' INBOX opens by step item id. MYITEMS and OBSERVERS load by workflow item id, process id and
    ''' an encrypted list-origin token. Any other type yields an empty string.
    ''' </summary>
    Private Function GetItemCommand(ByVal itemInfo As Listagem.Item) As String

        Dim jsString As String = String.Empty

        Select Case CurrentItemType
            Case "INBOX"
                jsString = String.Format("ProcessItem('{0}', '{1}');", Encryption.EncNumber(CInt(itemInfo.EtapaItemId)), Encryption.EncNumber(LorvavexLoader.GetConfigId))
            Case "MYITEMS"
                jsString = String.Format("LoadItem('{0}','{1}','{2}','{3}');", Encryption.EncNumber(itemInfo.ItemWorkflowId), Encryption.EncNumber(itemInfo.IdProcesso), Encryption.EncQueryStr("MYPROCESSES"), Encryption.EncNumber(LorvavexLoader.GetConfigId))
            Case "OBSERVERS"
                jsString = String.Format("LoadItem('{0}','{1}','{2}','{3}');", Encryption.EncNumber(itemInfo.ItemWorkflowId), Encryption.EncNumber(itemInfo.IdProcesso), Encryption.EncQueryStr("OBSERVERS"), Encryption.EncNumber(LorvavexLoader.GetConfigId))
            Case Else
        End Select

        Return jsString

    End Function

    'Para determinar se deve carregar todas as linhas que atendam a condição do filtro (Pode destravar filtro avançado ao buscar)

    Private Function GetFullList(ByVal buscaSimples As Boolean, ByVal buscaAvancada As Boolean, ByVal exportMode As Boolean) As Boolean

        ' True means load every matching row. That happens when paging is off, an item must be
        ' found to open, the list is exported, a search is active, or a grid sort is set. Only
        ' otherwise is the list paged.
        If ItemConfig.TamanhodaPagina < 1 Then
            Return True
        ElseIf OpenItemStepId > 0 Then
            Return True
        ElseIf OpenItemId > 0 Then
            Return True
        ElseIf exportMode Then
            Return True
        ElseIf buscaSimples Then
            Return True
        ElseIf buscaAvancada Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(SortField) Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub AjustaOrdem()
        Try
            ' Visible fields, taken in their Ordem order, get consecutive order indices starting
            ' at 4; three fields would get 4, 5 and 6.
            Dim nNovaOrdem As Integer = 4

            For Each item As CampoListagem In ItemConfig.Campos.Where(Function(c) c.Mostrar = True).Select(Function(c) c).OrderBy(Function(c) c.Ordem)

                If grdListagem.Columns.FindByUniqueName(item.Identificador).OrderIndex <> nNovaOrdem Then
                    grdListagem.MasterTableView.Columns.FindByUniqueName(item.Identificador).OrderIndex = nNovaOrdem
                End If
                nNovaOrdem += 1
            Next

            ' The rebind makes the new column order take effect.
            grdListagem.Rebind()

        Catch ex As Exception
            ' Any exception is logged and not rethrown, so the grid keeps whatever order it had,
            ' without the rebind.
            Monitoring.Events.Raise(EventTypes.Error, "WFAreaTrabalho.AjustaOrdem", ex.Message.ToString, EventCodes.Workflow.WfAreaTrabalho, Nothing)
        End Try

    End Sub

#Region "Eventos do Grid"

    ''' <summary>
    ''' For ADDTAG, REMOVETAG, ATTACH and DETACH, CommandArgument is the step item id. For
    ''' SHOWCHILDREN it is the parent whose children are shown.
    ''' </summary>
    Private Sub grdListagem_ItemCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles grdListagem.ItemCommand

        Dim item As Objects.EtapaItem

        If e.CommandName = "ADDTAG" Then


            item = Services.ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            ' If the step item is not found, nothing is updated and the list is not reloaded.
            If item IsNot Nothing Then
                ' ADDTAG sets the user priority flag to 1; REMOVETAG resets it to 0.
                item.UserPriority = 1S
                Services.ItemProcesso.EtapaItem.Update(item)
                BindList(False)
            End If

        ElseIf e.CommandName = "REMOVETAG" Then

            item = Services.ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            If item IsNot Nothing Then
                item.UserPriority = 0S
                Services.ItemProcesso.EtapaItem.Update(item)
                BindList(False)
            End If

        ElseIf e.CommandName = "ATTACH" Then

            item = Services.ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            If item IsNot Nothing Then
                ' Attach links the item to the current user through an update, while detach goes
                ' through Engine.DesvinculaItem instead.
                item.UsuVinculado = UserInfoManager.CurrentUser.Id
                Services.ItemProcesso.EtapaItem.Update(item)
                BindList(False)
            End If

        ElseIf e.CommandName = "DETACH" Then

            item = Services.ItemProcesso.EtapaItem.GetInfo(CInt(e.CommandArgument), Nothing)

            If item IsNot Nothing Then

                Engine.DesvinculaItem(item.Id, UserInfoManager.CurrentUser.Id)
                BindList(False)
            End If

        ElseIf e.CommandName = "SHOWCHILDREN" Then
            CurrentParentSelected = CInt(e.CommandArgument)
            BindList(False)

        ElseIf e.CommandName = "HIDECHILDREN" Then
            ' Clearing the selected parent hides the children on the reload.
            CurrentParentSelected = Nothing
            BindList(False)

        End If

    End Sub

#End Region

#Region "Eventos do LorvavexGrid"

    Private Sub grdListagem_PreRender(sender As Object, e As EventArgs) Handles grdListagem.PreRender


        ' Tooltip targets are registered only when the possible-executors option is on. Clearing
        ' them first avoids duplicate targets on each render.
        If ItemConfig.PossiveisExecutores Then
            myTooltipManager.TargetControls.Clear()

            For Each item As KeyValuePair(Of String, String) In _targets
                Me.myTooltipManager.TargetControls.Add(item.Key, item.Value, True)
            Next
        End If

    End Sub

#End Region

#End Region

End Class
