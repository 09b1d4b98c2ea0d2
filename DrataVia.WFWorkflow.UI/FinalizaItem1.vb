' Implements a non-interactive workflow step that marks process items as finished. The
' blind-execution ExecMethod passes its parameters to the due-execution overload. That overload
' reads the activity's "propagacao" setting. When it is on, the GetRelatedItems overloads walk
' workflow items through their children and origin links, collecting ids in the _relatedItems
' field, and then map them to process items. Each related process item is finalized first and the
' main one last. FinalizaItem clears an item's waiting steps, flags it finished, writes history
' and hands off to the engine.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo.Configuration

Public Class FinalizaItem1 : Inherits LorvavexComponentFactory : Implements IWFLModule
    Implements IWFLBlindExec, IWFLDueExec

  Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

  Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
    Get
      Return "D7841B5B-FDFE-40B8-9A4B-2B01935236C6"
    End Get
  End Property

  Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
    Return True
  End Function

  Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
    Return String.Empty
  End Function

  Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
    Return Nothing
  End Function

  Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
  End Sub

  Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
    Get
      Return False
    End Get
  End Property

  Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute
    Return True
  End Function

  Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

  End Sub

  Public Function ExecMethod(ByRef ExecParams As DrataVia.WFWorkflow.Objects.Execucao.ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements IWFLBlindExec.ExecMethod
    ' The result of the step is not checked: the item is finalized with an empty executeParams,
    ' and OK is returned whatever happens.
    ExecMethod(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, String.Empty)

    Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.OK
  End Function

  Public Function PrepareExec(ByRef itemParams As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro) As String Implements IWFLDueExec.PrepareExec
    Return String.Empty
  End Function

  ''' <summary>
  ''' Holds the workflow item ids found so far and doubles as the visited set that stops the
  ''' recursion. Nothing here clears it, so ids from earlier runs on the same instance stay in it.
  ''' </summary>
  Private _relatedItems As List(Of Integer) = New List(Of Integer)

  Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer,
                        userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
    'Verifica a configuração de propagação da finalização para itens relacionados
    Dim _atividadeInfo As Objects.Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
    ' A missing setting reads as False, so by default only the given item is finalized.
    Dim _bPropagar As Boolean = _atividadeInfo.LeConfiguracao(Of System.Boolean)("propagacao", False)
    If Not _bPropagar Then
      FinalizaItem(etapaItemId, itemProcessoId, userId)
      Exit Sub
    End If
    ' This local hides the field of the same name and holds process item ids, not workflow item
    ' ids.
    Dim _relatedItems As List(Of Integer) = GetRelatedItems(itemProcessoId)
    For i As Integer = 0 To _relatedItems.Count - 1 'Uma etapa para cada processo à serem associados
      ' The main item is skipped here so it is finalized after all its relations. For example,
      ' with ids [5, 9, 12] and main id 9, the order is 5, 12, then 9.
      If _relatedItems(i) <> itemProcessoId Then FinalizaItem(etapaItemId, _relatedItems(i), userId)
    Next
    'Distribui para o processo principal, não associado
    FinalizaItem(etapaItemId, itemProcessoId, userId)
  End Sub

  Private Sub FinalizaItem(etapaItemId As Integer, itemProcessoId As Integer, userId As Integer)
    Dim itemProcessoInfo As IWItemProcesso = WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)

    ' An item that is already finished is left alone. Repeated or overlapping calls therefore add
    ' no duplicate history or engine calls.
    If itemProcessoInfo.Finalizado Then Exit Sub

    'Recupera os dados do item
    Dim etapaItemInfo As EtapaItem = WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)

    'Recupera todos os itens que estão aguardando
    Dim waitingItems As IEnumerable(Of EtapaItem) = WFWorkflow.Services.ItemProcesso.EtapaItem.List(itemProcessoId)

    ' Every pending step of the item is deleted, which can include etapaItemId itself. That is why
    ' etapaItemInfo is read before this loop.
    For i As Integer = 0 To waitingItems.Count - 1
      'Remove o item da lista de itens aguardando
      DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.Delete(waitingItems.ElementAtOrDefault(i).Id)
    Next

    ' The item is read again and then updated. The history entry below still receives the copy
    ' read at the start.
    Dim iteminfo As IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
    iteminfo.Finalizado = True
    DrataVia.WFWorkflow.Services.ItemProcesso.Update(iteminfo)

    'Grava o item como finalizado
    WFWorkflow.Services.ItemWorkflow.Historico.Create(etapaItemInfo, itemProcessoInfo,
                                             MngGlossary.GetText("actionended"), WFWorkflow.Objects.Constantes.HistoryLogLevel.Debugger,
                                             WFWorkflow.Objects.Constantes.ComponenteProcesso.Atividade, 0, 0, userId)

    'Recupera as informações do processo
    Dim processoInfo As WFWorkflow.Objects.Processo = WFWorkflow.Services.Processo.GetInfo(iteminfo.ProcessoId)

    'Recupera as informações da etapa
    Dim etapaInfo As EtapaProcesso = WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(etapaItemInfo.EtapaId)

    'Finaliza o item
    Dim execParams As New WFWorkflow.Objects.Execucao.ExecParametros(New WFWorkflow.Objects.Execucao.ItemParametro(iteminfo, etapaItemInfo, processoInfo, etapaInfo), WFWorkflow.Objects.Constantes.ComponenteProcesso.FinalizaItem, 0, False)

    ' The engine gets an ItemParametro built from the updated item, the step, the process and the
    ' stage, tagged as the FinalizaItem component.
    WFWorkflow.Services.Engine.FinalizaItem(execParams)
  End Sub

  ''' <summary>
  ''' Fills _relatedItems from the item's workflow item, then gathers the process item ids of every
  ''' collected workflow item without duplicates.
  ''' </summary>
  Private Function GetRelatedItems(itemProcessoId As Integer) As List(Of Integer)
    Dim itemProcessoInfo As IWItemProcesso = WFWorkflow.Services.ItemProcesso.GetInfo(itemProcessoId)
    Dim itemInfo As IWItemWorkflow = itemProcessoInfo.Item
    GetRelatedItems(itemInfo)
    'Recupera todos os item processo
    Dim itemsProcessoList As New List(Of Integer)
    ' The loop runs over the whole field, including any ids left over from earlier calls.
    For indexItem As Integer = 0 To _relatedItems.Count - 1
      Dim itensProcessosInfo As IEnumerable(Of IWItemProcesso) = WFWorkflow.Services.ItemProcesso.List(_relatedItems(indexItem))
      If Not itensProcessosInfo Is Nothing Then
        For indexIP As Integer = 0 To itensProcessosInfo.Count - 1
          If Not itemsProcessoList.Contains(itensProcessosInfo.ElementAtOrDefault(indexIP).Id) Then itemsProcessoList.Add(itensProcessosInfo.ElementAtOrDefault(indexIP).Id)
        Next
      End If
    Next

    Return itemsProcessoList
  End Function

  ''' <summary>
  ''' Adds the item, descends into its children, then adds its origin and descends into the origin's
  ''' children. The origin itself is never passed to this overload, so the origin's own origin is
  ''' not followed.
  ''' </summary>
  Private Sub GetRelatedItems(itemWorkFlowInfo As IWItemWorkflow)
    'Coloca o item no array de itens deste processo
    If Not _relatedItems.Contains(itemWorkFlowInfo.Id) Then _relatedItems.Add(itemWorkFlowInfo.Id)

    'Recupera os itens relacionados
    GetRelatedItems(WFWorkflow.Services.ItemWorkflow.ListChildren(itemWorkFlowInfo.Id))

    'Caso exista item de origem recupera os itens deste itens 
    If itemWorkFlowInfo.ItemOrigem <> 0 AndAlso Not _relatedItems.Contains(itemWorkFlowInfo.ItemOrigem) Then
      'Recupera o item relacionado
      If Not _relatedItems.Contains(itemWorkFlowInfo.ItemOrigem) Then
        _relatedItems.Add(itemWorkFlowInfo.ItemOrigem)
      End If

      GetRelatedItems(WFWorkflow.Services.ItemWorkflow.ListChildren(itemWorkFlowInfo.ItemOrigem))
    End If
  End Sub

  ''' <summary>
  ''' A null list counts as having no items. The Contains check skips ids already collected, which
  ''' keeps cyclic links from recursing without end.
  ''' </summary>
  Private Sub GetRelatedItems(relatedList As IEnumerable(Of IWItemWorkflow))
    If Not relatedList Is Nothing Then
      For i As Integer = 0 To relatedList.Count - 1
        If Not _relatedItems.Contains(relatedList.ElementAtOrDefault(i).Id) Then GetRelatedItems(relatedList.ElementAtOrDefault(i))
      Next
    End If
  End Sub
End Class
