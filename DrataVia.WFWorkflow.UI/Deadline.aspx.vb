' Lists the items of one process that have no deadline yet, computes each item's deadline from SLA
' metadata and writes those deadlines back on request. btnListar validates the process id and
' start date, calls ListarItensProcesso and binds the result to the grid. It keeps the accepted
' inputs in ViewState so that btnAtualizar can rebuild the same list and save each deadline to the
' active or finished item store. Limpar returns the page to its input state, with only the list
' button showing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Partial Public Class Deadline
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Returns only the items whose deadline could be computed, an empty list when no SLA step
    ''' exists, and Nothing when any exception occurs; both callers test for Nothing.
    ''' </summary>
    Private Function ListarItensProcesso(processoId As Integer, dataInicio As Date) As IEnumerable(Of ItemProcesso)
        Dim itens As New List(Of ItemProcesso)
        Try
            Dim primeiraEtapa = Domain.EtapaSla.List().FirstOrDefault()

            If Not primeiraEtapa Is Nothing Then

                ' The first SLA step flagged GeraAtraso is the only one used; its Id builds the
                ' metadata keys read below.
                Dim SLA = Domain.EtapaSla.List().Where(Function(s) s.GeraAtraso).Select(Function(s) s).FirstOrDefault()

                If Not SLA Is Nothing Then

                    Dim processoAtual = Domain.Processo.GetInfo(processoId)
                    ' The initial step's configuration supplies the SLA settings for items that
                    ' carry none of their own.
                    Dim linhaDefault = Domain.EtapaProcesso.GetInfo(processoAtual.EtaInicial, Nothing)
                    ' Stands in for the item's step in the action parameters, since the deadline
                    ' is computed from the process's initial step.
                    Dim etapaItemVazio As New Objects.EtapaItem() With {.Id = 0}

                    Dim itensAtivo = Domain.ItemProcessoAtivo.List(0, processoId, -1, "")
                    Dim itensFinalizado = Domain.ItemProcessoFinalizado.List(0, processoId, -1, "")

                    Dim itensDeadline As New List(Of ItemProcesso)

                    If Not (itensAtivo Is Nothing) AndAlso itensAtivo.Any Then
                        ' Keeps items with no deadline that started on or after the chosen date;
                        ' an item with no DataInicio throws here and ends in the Catch.
                        itensAtivo = itensAtivo.Where(Function(x) Not x.DataLimite.HasValue AndAlso x.DataInicio.Value >= dataInicio)

                        ' Active and finished records are copied into one ItemProcesso type, so a
                        ' deadline set below changes only the copy until btnAtualizar saves it.
                        itensDeadline.AddRange(itensAtivo.Select(Function(x) New ItemProcesso With {.Id = x.Id, .ProcessoId = x.ProcessoId, .CounterId = x.CounterId, .Prioridade = x.Prioridade, .Localidade = x.Localidade, .DataInicio = x.DataInicio, .StatusColor = x.StatusColor, .ListaAcesso = x.ListaAcesso, .Finalizado = x.Finalizado, .SLAAtual = x.SLAAtual, .DataLimite = x.DataLimite, .Metadados = x.Metadados, .Item = x.Item}))
                    End If

                    If Not (itensFinalizado Is Nothing) AndAlso itensFinalizado.Any Then
                        itensFinalizado = itensFinalizado.Where(Function(x) Not x.DataLimite.HasValue AndAlso x.DataInicio.Value >= dataInicio)

                        itensDeadline.AddRange(itensFinalizado.Select(Function(x) New ItemProcesso With {.Id = x.Id, .ProcessoId = x.ProcessoId, .CounterId = x.CounterId, .Prioridade = x.Prioridade, .Localidade = x.Localidade, .DataInicio = x.DataInicio, .StatusColor = x.StatusColor, .ListaAcesso = x.ListaAcesso, .Finalizado = x.Finalizado, .SLAAtual = x.SLAAtual, .DataLimite = x.DataLimite, .Metadados = x.Metadados, .Item = x.Item}))
                    End If

                    For Each item In itensDeadline
                        Dim actionParams As New Execucao.ItemParametro() With {.ItemProcesso = CType(item, Interfaces.IWItemProcesso), .EtapaItem = etapaItemVazio}

                        ' "-1" is the default used when a key is missing; for SLA.Id = 3 the keys
                        ' are "SLA_3" and "SLA_3_TYPE".
                        Dim slaId As String = item.GetMetaValue(String.Format("SLA_{0}", SLA.Id), "-1")
                        Dim slaType As String = item.GetMetaValue(String.Format("SLA_{0}_TYPE", SLA.Id), "-1")

                        If slaId <> "-1" AndAlso slaType <> "-1" Then
                            item.DataLimite = Engine.Acao.GetDateTimeExec(actionParams, processoAtual.EtaInicial, SLA.Id, slaId, CType(CShort(slaType), Constantes.TipoPrazo), "SLA", item.DataInicio, Nothing)
                        Else
                            ' Falls back to the initial step only when the item lacks either key;
                            ' a type that does not parse as a Short throws and ends in the Catch.
                            slaId = linhaDefault.GetMetaValue(String.Format("SLA_{0}", SLA.Id), "-1")
                            slaType = linhaDefault.GetMetaValue(String.Format("SLA_{0}_TYPE", SLA.Id), "-1")

                            If slaId <> "-1" AndAlso slaType <> "-1" Then
                                item.DataLimite = Engine.Acao.GetDateTimeExec(actionParams, processoAtual.EtaInicial, SLA.Id, slaId, CType(CShort(slaType), Constantes.TipoPrazo), "SLA", item.DataInicio, Nothing)
                            End If
                        End If

                        ' Items with no SLA settings in either place keep no deadline and are left
                        ' out.
                        If item.DataLimite.HasValue Then itens.Add(item)
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure discards the items gathered so far instead of returning part of the
            ' list.
            Return Nothing
        End Try

        Return itens

    End Function

    ''' <summary>
    ''' Restores the state the page starts in before a search, clearing the grid and both inputs.
    ''' </summary>
    Private Sub Limpar()
        btnListar.Visible = True
        btnLimpar.Visible = False
        btnAtualizar.Visible = False
        gridItens.Visible = False

        gridItens.DataSource = Nothing
        gridItens.DataBind()
        txtProcesso.Text = ""
        txtDataInicio.Text = ""
    End Sub

    Protected Sub btnListar_Click(sender As Object, e As EventArgs)
        Dim processoId As Integer = 0
        Dim dataInicio As Date = Now

        ' The id is checked before the date, so only one alert is shown per click.
        If String.IsNullOrWhiteSpace(txtProcesso.Text) OrElse Not Integer.TryParse(txtProcesso.Text, processoId) Then
            ScriptManager.RegisterStartupScript(Me, [GetType](), "ErrorMsg", "alert('Id de Processo inválido!')", True)
        ElseIf String.IsNullOrWhiteSpace(txtDataInicio.Text) OrElse Not Date.TryParse(txtDataInicio.Text, dataInicio) Then
            ScriptManager.RegisterStartupScript(Me, [GetType](), "ErrorMsg", "alert('Data de inicio inválida!')", True)
        Else
            Dim itens = ListarItensProcesso(processoId, dataInicio)

            ' ViewState is set only when items are found, so btnAtualizar always works from the
            ' last search that produced a grid.
            If itens IsNot Nothing AndAlso itens.Any Then
                btnListar.Visible = False
                btnLimpar.Visible = True
                btnAtualizar.Visible = True
                gridItens.Visible = True

                gridItens.DataSource = itens
                gridItens.DataBind()
                ViewState("ProcessoId") = processoId
                ViewState("DataInicio") = dataInicio
            Else
                ScriptManager.RegisterStartupScript(Me, [GetType](), "AlerMsg", "alert('Nenhum processo encontrado!')", True)
            End If
        End If
    End Sub

    Protected Sub btnAtualizar_Click(sender As Object, e As EventArgs)
        ' The list is rebuilt instead of read from the grid, using the values btnListar accepted,
        ' kept in ViewState, so later edits to the text boxes are not used here.
        Dim itens = ListarItensProcesso(CInt(ViewState("ProcessoId")), CDate(ViewState("DataInicio")))

        If itens IsNot Nothing Then
            Dim count = 0

            For Each item In itens
                ' Finalizado chooses the store the item was read from, so each record is reloaded
                ' and saved through the same type.
                If Not item.Finalizado Then
                    Dim itemAtualizado = Domain.ItemProcessoAtivo.GetInfo(item.Id, Nothing)
                    itemAtualizado.DataLimite = item.DataLimite
                    Domain.ItemProcessoAtivo.Update(itemAtualizado)
                Else
                    Dim itemAtualizado = Domain.ItemProcessoFinalizado.GetInfo(item.Id, Nothing)
                    itemAtualizado.DataLimite = item.DataLimite
                    Domain.ItemProcessoFinalizado.Update(itemAtualizado)
                End If
                ' Counts every item saved, including any whose deadline matches what the grid
                ' showed.
                count += 1
            Next

            Limpar()
            ' The success alert is registered after Limpar, so it appears over the reset page;
            ' when the rebuild returns Nothing, no alert is shown and the grid stays.
            ScriptManager.RegisterStartupScript(Me, [GetType](), "SuccessMsg", $"alert('{count} processos foram atualizados!')", True)
        End If
    End Sub

    Protected Sub btnLimpar_Click(sender As Object, e As EventArgs)
        Limpar()
    End Sub
End Class
