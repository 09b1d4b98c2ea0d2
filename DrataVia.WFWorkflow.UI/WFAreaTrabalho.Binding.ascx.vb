' Sets up the work-area search filters and binds the item grid. InicializaFiltros shows the simple
' and advanced search panels and calls AjustaFiltro once per field identifier, so visibility and
' labels come from ItemConfig.Campos. CarregaLista resets to the first page and the filters, then
' calls BindList. BindList builds the filter parameters, has PreparaListagem set up the columns,
' asks the listing service for a count and a page of items, and can regroup children under their
' parents. It then sets paging, binds the grid and builds the grouping. Each method logs its
' exceptions through Monitoring.Events.Raise and does not rethrow them.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Listagens
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Services.Extensions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.BaseProviders


Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

    Private Sub InicializaFiltros()
        Try
            Me.pnlBuscaSimples.Visible = ItemConfig.PermitirBuscaSimples
            Me.pnlBuscaAvancada.Visible = ItemConfig.PermitirBuscaAvancada

            ' The field containers are only adjusted when at least one search panel is shown;
            ' otherwise they keep their markup defaults.
            If Not Me.pnlBuscaSimples.Visible And Not Me.pnlBuscaAvancada.Visible Then Exit Sub

            Me.lnkAvancada.Visible = ItemConfig.PermitirBuscaAvancada
            Me.lblLinkAvancada.Text = MngGlossary.GetText("advsearch")

            If ItemConfig.PermitirBuscaAvancada Then

                Me.AjustaFiltro("ITEMID", Me.flItemId, Me.lblitemid)

                Me.AjustaFiltro("NOMEITEM", Me.flItemName, Me.lblitemname)
                Me.pnlProcessos.Visible = False
                ' The step filter needs a process, so an enabled ETAPA filter also turns on the
                ' process selector and its container even when PROCESSO itself is not filterable.
                Dim permiteProcesso = Me.AjustaFiltro("PROCESSO", Me.flProcesso, Me.lblprocesso)
                Dim permiteEtapa = Me.AjustaFiltro("ETAPA", Me.flEtapa, Me.lbletapa)
                If permiteEtapa Then permiteProcesso = True
                If permiteEtapa Then Me.flProcesso.Visible = True

                Me.lstprocesso.Visible = permiteProcesso
                If permiteEtapa Then
                    ' With the step filter shown, changing the process posts back at once.
                    Me.lstprocesso.AutoPostBack = True
                End If
                Me.pnlProcessos.Visible = permiteProcesso Or permiteEtapa

                Me.AjustaFiltro("INICIO", Me.flData, Me.lblcriacao)

                Me.AjustaFiltro("GERADOR", Me.flSolicitante, Me.lblsolic)

                Me.AjustaFiltro("ITEMPARAM1", Me.flItemParam1, Me.lblParam1)
                Me.AjustaFiltro("ITEMPARAM2", Me.flItemParam2, Me.lblParam2)
                Me.AjustaFiltro("ITEMPARAM3", Me.flItemParam3, Me.lblParam3)
                Me.AjustaFiltro("ITEMPARAM4", Me.flItemParam4, Me.lblParam4)
                Me.AjustaFiltro("ITEMPARAM5", Me.flItemParam5, Me.lblParam5)
                Me.AjustaFiltro("ITEMPARAM6", Me.flItemParam6, Me.lblParam6)
                Me.AjustaFiltro("ITEMPARAM7", Me.flItemParam7, Me.lblParam7)
                Me.AjustaFiltro("ITEMPARAM8", Me.flItemParam8, Me.lblParam8)
                Me.AjustaFiltro("ITEMPARAM9", Me.flItemParam9, Me.lblParam9)
                Me.AjustaFiltro("ITEMPARAM10", Me.flItemParam10, Me.lblParam10)

                Me.flConteudo.Visible = Not Me.pnlBuscaSimples.Visible 'se tem busca simples, nao mostra conteudo (senao fica confuso)
                If Me.pnlBuscaSimples.Visible AndAlso Me.pnlBuscaAvancada.Visible Then
                    Me.flConteudo.Visible = False
                End If

                ' When the advanced panel stands alone, its "wabusca-avancada" class is removed
                ' from its CssClass.
                Me.flFinished2.Visible = Not Me.pnlBuscaSimples.Visible
                If Not Me.pnlBuscaSimples.Visible Then
                    Me.pnlBuscaAvancada.CssClass = Me.pnlBuscaAvancada.CssClass.Replace("wabusca-avancada", String.Empty)
                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "WFAreaTrabalho.InicializaFiltros", ex.Message.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Takes the first configured campo whose Identificador matches. If there is none, it returns
    ''' False and leaves the control's visibility as it is. Otherwise the control is shown only when
    ''' campo.Filtrar is set, the label gets TituloCampo, and Filtrar is returned. An exception also
    ''' gives False.
    ''' </summary>
    Private Function AjustaFiltro(identificador As String, ByVal controle As HtmlGenericControl, ByVal labelControl As ITextControl) As Boolean
        Try
            Dim campos = From c In Me.ItemConfig.Campos Where c.Identificador = identificador
            Dim campo = (From c In campos Select c).FirstOrDefault

            If campo Is Nothing Then
                Return False
            End If

            Dim filtrar As Boolean = False
            If campo.Filtrar Then
                filtrar = True
                controle.Visible = True
            Else
                controle.Visible = False
            End If

            If labelControl IsNot Nothing Then
                labelControl.Text = campo.TituloCampo
            End If

            Return filtrar

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "WFAreaTrabalho.AjustaFiltro", ex.Message.ToString())
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Page index, hidGrafico and the filters are reset before binding, so a new search always
    ''' starts from page 0. The advanced panel is then forced to display:block so it stays open
    ''' after the postback.
    ''' </summary>
    Public Sub CarregaLista(sender As Object, e As System.EventArgs)
        grdListagem.CurrentPageIndex = 0
        hidGrafico.Value = String.Empty

        ResetFilters()
        BindList(False)

        pnlBuscaAvancada.Attributes.Add("style", "display:block;")
    End Sub
    Private Sub BindList(exportMode As Boolean)
        Try
            ' The flag is set before any work, so it stays True even if binding later fails.
            listBound = True

            Dim params As Objects.AreadeTrabalho.ListParameters = GetFilterParams(exportMode)
            PreparaListagem(params.ListType)
            grdListagem.DataSource = Nothing
            ' For an empty list type the grid is cleared and only the listing-type selector is
            ' initialized; the listing service is not called.
            If params.ListType = Constantes.ListType.Lista_Vazia Then
                InicializaTiposListagem()
                Return
            End If

            AdjustColumnProvidersVisibility(grdListagem, params.ListType)

            params.TamanhodaPagina = Me.ItemConfig.TamanhodaPagina
            ' The total is fetched separately from the page of items because custom paging needs
            ' it for VirtualItemCount.
            Dim totalRecords As Integer = Services.Listagens.AreadeTrabalho.Count(params)

            Dim completeList As IEnumerable(Of WFWorkflow.Objects.Listagem.Item) = Services.Listagens.AreadeTrabalho.List(params)

            CheckOpenOnLoad(completeList)

            If Me.ItemConfig.AgruparOrigem Then
                ' parentIds holds the distinct origin ids of items that are children, meaning
                ' ItemOrigem differs from their own id.
                parentIds = (From i In completeList Where i.ItemOrigem <> i.ItemWorkflowId Select i.ItemOrigem).Distinct
                completeList = GroupbyParents(completeList)
            End If

            grdListagem.DataSource = completeList

            ' Export mode turns paging off. Otherwise: with 1200 records and a page size of 50,
            ' custom paging gives 24 pages. With no count, a positive page size keeps standard
            ' paging. With neither, 301 items give pages of 250, while 300 or fewer are shown
            ' unpaged.
            If exportMode Then
                grdListagem.AllowPaging = False
                grdListagem.AllowCustomPaging = False
            Else
                If totalRecords > 0 Then
                    grdListagem.AllowPaging = True
                    grdListagem.AllowCustomPaging = True 'evitar que telerik busque todos os registros
                    grdListagem.PageSize = Me.ItemConfig.TamanhodaPagina
                    grdListagem.VirtualItemCount = totalRecords
                Else
                    If Me.ItemConfig.TamanhodaPagina > 0 Then
                        grdListagem.AllowPaging = True
                        grdListagem.AllowCustomPaging = False
                    Else
                        If grdListagem.DataSource IsNot Nothing AndAlso completeList.Count > 300 Then
                            grdListagem.AllowPaging = True
                            grdListagem.PageSize = 250
                        Else
                            grdListagem.AllowPaging = False
                            grdListagem.AllowCustomPaging = False
                        End If
                    End If
                End If
            End If

            ' Paging must be set before DataBind because the grid reads it while binding.
            grdListagem.DataBind()

            ' An export binds only the rows and skips ordering, buttons and grouping.
            If exportMode Then Exit Sub

            AjustaOrdem()
            AjustaBotoes()

            InicializaTiposListagem()

            If TemAgrupadores() Then
                If params.MaximumRows > 0 Then
                    ' The bound page may not hold every row when it is not the first page or is
                    ' nearly full. For example, with MaximumRows 50, a first page of 49 items
                    ' passes (49 >= 49) but 30 items do not. Then the groups are built from a
                    ' wider query instead of the page.
                    If Me.grdListagem.CurrentPageIndex > 0 OrElse completeList.Count >= params.MaximumRows - 1 Then
                        If NeedsFullList() Then
                            ' The same filter parameters are reused with the row window cleared,
                            ' so the field or tag grouping sees every matching item.
                            params.MaximumRows = 0
                            params.StartRowIndex = 0

                            Dim grupos = Services.Listagens.AreadeTrabalho.List(params)
                            InicializaAgrupamentos(grupos)
                            Exit Sub
                        Else
                            ' Process and SLA grouping only need the grouped values, which
                            ' ListGroupValues supplies from the same parameters.
                            Dim grupos = ListGroupValues(params, Me.ItemConfig.AgruparProcesso, Me.ItemConfig.AgruparSLAProcesso, Me.ItemConfig.AgruparSLAEtapa)
                            InicializaAgrupamentos(grupos)
                            Exit Sub
                        End If
                    End If
                End If
                ' Reached when the bound page can be taken as complete, so the groups come from
                ' it.
                InicializaAgrupamentos(completeList)
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "WFAreaTrabalho.BindList", ex.Message.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Keeps root items (ItemOrigem equals their own id) and items whose parent is not in the list.
    ''' Children whose parent is present are dropped, except those of CurrentParentSelected. For
    ''' example, with parent 10 and children 11 and 12 (origin 10), only 10 remains unless 10 is the
    ''' selected parent.
    ''' </summary>
    Private Function GroupbyParents(fullList As IEnumerable(Of WFWorkflow.Objects.Listagem.Item)) As IEnumerable(Of WFWorkflow.Objects.Listagem.Item)

        Dim parids = (From i In fullList Select i.ItemWorkflowId).Distinct

        Dim others = (From i In fullList Where i.ItemOrigem = i.ItemWorkflowId OrElse Not parids.Contains(i.ItemOrigem) Select i)

        ' Re-inserts the selected parent's children right after the first kept item whose
        ' ItemWorkflowId equals CurrentParentSelected; only that first match gets them.
        If CurrentParentSelected > 0 Then
            Dim newfullist = others.ToList
            Dim children = From i In fullList Where i.ItemOrigem <> i.ItemWorkflowId AndAlso i.ItemOrigem = CurrentParentSelected Select i

            For j = 0 To newfullist.Count - 1
                If newfullist(j).ItemWorkflowId = CurrentParentSelected Then
                    ' Each child is inserted at j + 1, so each one lands ahead of those already
                    ' inserted. Children enumerated as A, B, C end up as parent, C, B, A.
                    For Each child In children
                        newfullist.Insert(j + 1, child)
                    Next
                    Exit For
                End If
            Next
            others = newfullist
        End If

        Return others
    End Function

    Private Function TemAgrupadores() As Boolean
        If Me.ItemConfig.AgruparProcesso AndAlso ItemConfig.FiltrarProcesso = Constantes.RadioProcesso.TODOS Then
            Return True
        ElseIf Me.ItemConfig.AgruparSLAProcesso Then
            Return True
        ElseIf Me.ItemConfig.AgruparSLAEtapa Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(Me.ItemConfig.AgruparCampo) Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(Me.ItemConfig.AgruparMarcador) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Grouping by a field or tag needs the full item list. Process and SLA grouping can use the
    ''' lighter ListGroupValues query in BindList.
    ''' </summary>
    Private Function NeedsFullList() As Boolean
        If Not String.IsNullOrWhiteSpace(Me.ItemConfig.AgruparCampo) Then
            Return True
        ElseIf Not String.IsNullOrWhiteSpace(Me.ItemConfig.AgruparMarcador) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub PreparaListagem(listType As Constantes.ListType)
        Try

            ' Column 0 is the row-selector column. Its visibility is decided further down.
            grdListagem.Columns.Item(0).ItemStyle.CssClass = "rowselector"

            ' Each field marked Mostrar gets its column shown, titled with TituloCampo and styled
            ' with the lower-cased identifier as CSS class.
            For Each campo In From c In Me.ItemConfig.Campos Where c.Mostrar Select c
                grdListagem.Columns.FindByUniqueName(campo.Identificador).Visible = True
                grdListagem.Columns.FindByUniqueName(campo.Identificador).HeaderText = campo.TituloCampo
                grdListagem.Columns.FindByUniqueName(campo.Identificador).ItemStyle.CssClass = campo.Identificador.ToLower

            Next

            ' Scrolling is reset to off on each bind and turned on only when a height or width is
            ' configured.
            grdListagem.ClientSettings.Scrolling.AllowScroll = False
            If Me.ItemConfig.AlturaLista > 0 Then
                grdListagem.ClientSettings.Scrolling.AllowScroll = True
                grdListagem.Height = Me.ItemConfig.AlturaLista
            End If
            If Me.ItemConfig.LarguraLista > 0 Then
                grdListagem.ClientSettings.Scrolling.AllowScroll = True
                grdListagem.Width = Me.ItemConfig.LarguraLista
            End If

            ' The selector is needed for deletion, or for batch actions in the INBOX view.
            If Me.ItemConfig.PermitirExclusao OrElse (itemConfig.HabilitarLote AndAlso Me.CurrentItemType = "INBOX") Then
                grdListagem.Columns.Item(0).Visible = True
            Else
                grdListagem.Columns.Item(0).Visible = False
            End If

            ' The decisions column appears only for batch mode on open processes.
            If Me.ItemConfig.HabilitarLote AndAlso listType = Constantes.ListType.Processos_Abertos Then
                grdListagem.Columns.FindByUniqueName("DECISOES").Visible = True
            Else
                grdListagem.Columns.FindByUniqueName("DECISOES").Visible = False
            End If

            ' The package link stays only if the field configuration showed it, the view is not
            ' INBOX and a finished checkbox is ticked.
            If grdListagem.Columns.FindByUniqueName("LINKPACOTE").Visible Then
                If Me.CurrentItemType = "INBOX" OrElse Not (chkfinished.Checked Or chkFinished2.Checked) Then
                    grdListagem.Columns.FindByUniqueName("LINKPACOTE").Visible = False
                End If
            End If

            If Me.ItemConfig.PermitirImportant AndAlso Me.CurrentItemType = "INBOX" Then
                grdListagem.Columns.FindByUniqueName("USERTAG").Visible = True
            Else
                grdListagem.Columns.FindByUniqueName("USERTAG").Visible = False
            End If

            If Me.ItemConfig.MostrarVinculo AndAlso Me.CurrentItemType = "INBOX" Then
                grdListagem.Columns.FindByUniqueName("USERATTACH").Visible = True
            Else
                grdListagem.Columns.FindByUniqueName("USERATTACH").Visible = False
            End If

            ' The children column goes with AgruparOrigem, which makes BindList regroup items by
            ' parent.
            If Me.ItemConfig.AgruparOrigem Then
                grdListagem.Columns.FindByUniqueName("ITEMCHILDREN").Visible = True
            Else
                grdListagem.Columns.FindByUniqueName("ITEMCHILDREN").Visible = False
            End If

            If Me.ItemConfig.PermitirTrocaPrioridadeInbox OrElse Me.ItemConfig.PermitirTrocaPrioridadeObs Then
                ' When priority can be changed but no shown field has the PRIORIDADE identifier,
                ' the column is added with a glossary header so the priority stays visible.
                Dim campos = From c In Me.ItemConfig.Campos Where c.Mostrar And c.Identificador = "PRIORIDADE"
                If Not (From c In campos Select c).Any Then
                    grdListagem.Columns.FindByUniqueName("PRIORIDADE").Visible = True
                    grdListagem.Columns.FindByUniqueName("PRIORIDADE").HeaderText = GetText("priority")
                    grdListagem.Columns.FindByUniqueName("PRIORIDADE").ItemStyle.CssClass = "prioridade"

                End If
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "WFAreaTrabalho.PreparaListagem", ex.Message.ToString())
        End Try

    End Sub

End Class
