' Reassigns the editors of a workflow step item to the users named by the semicolon-separated list
' in the activity's "selroles" setting. Both execution entry points end in ExecutaItem. The blind
' ExecMethod reads and resolves the setting itself and maps the outcome to Sucesso or Erro. The
' due-execution ExecMethod receives an already resolved list, in the form PrepareExec returns, and
' throws on failure. RelatedItems exposes the same list as MDG mapping entries.
Imports System.Text

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports dep = DrataVia.WFWorkflow.Services.UI


Public Class DelegaGrupo1
Inherits dep.LorvavexComponentFactory
Implements IWFLModule, IWFLBlindExec, IWFLDueExec

#Region "Events"

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements Interfaces.IWFLModule.ReturnItem

#End Region

    Public ReadOnly Property IsInteractive As Boolean Implements Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As [String] Implements Interfaces.IWFLModule.ModuleGuid
        Get
            Return "EA548DB4-4A99-469A-B932-460ADB345D18"
        End Get
    End Property

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
        Return True
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As [String] Implements Interfaces.IWFLModule.RecuperaConfig
        ' Builds a per-activity key; for example, activity 42 gives "DELEGAGRUPO_42".
        Return String.Format("DELEGAGRUPO_{0}", AtividadeId)
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        ' Returns Nothing when the setting is missing or blank, and otherwise one MDG entry per
        ' non-blank entry: "a;;b;" yields entries for "a" and "b" only.
        Dim selroles As String = Services.Processo.Configuration.Atividade.GetInfo(atividadeId).LeConfiguracao("selroles", String.Empty)
        If String.IsNullOrWhiteSpace(selroles) Then
            Return Nothing
        End If

        Dim items As New List(Of String)
        items.AddRange(selroles.Split(";"c))
        Dim arrItems As New List(Of RelatedItemsInfo)
        For i = 0 To items.Count - 1
            If Not String.IsNullOrWhiteSpace(items(i)) Then
                arrItems.Add(New RelatedItemsInfo(Constantes.Importacao.TipoMapeamento.MDG, items(i)))
            End If
        Next
        Return arrItems
    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
    End Sub

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize

    End Sub

    Public Function ExecMethod(ByRef ExecParams As Execucao.ExecParametros) As [Constantes].RetornoAtividade Implements IWFLBlindExec.ExecMethod
        Dim roles As String = Tools.TrataCamposDinamicos(Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId).LeConfiguracao("selroles", String.Empty), ExecParams.ItemInfo)
        ' ExecutaItem signals failure by returning False after raising its own failure event, so
        ' Erro here carries no exception.
        Return If(ExecutaItem(ExecParams.ItemInfo.AtividadeId, ExecParams.ItemInfo.EtapaItem.Id, ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.UserId, roles) = True, RetornoAtividade.Sucesso, RetornoAtividade.Erro)
    End Function

    Public Function PrepareExec(ByRef itemParams As Objects.Execucao.ItemParametro) As [String] Implements IWFLDueExec.PrepareExec
        Return Tools.TrataCamposDinamicos(Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId).LeConfiguracao("selroles", String.Empty), itemParams)
    End Function

    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        ' On this path the same failure becomes an exception, raised after ExecutaItem has already
        ' logged its failure event.
        If ExecutaItem(atividadeId, etapaItemId, itemProcessoId, userId, executeParams) = False Then
            Throw New Exception("WFWorkflow DelegateRole module error")
        End If
    End Sub

    Private Function ExecutaItem(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) As Boolean
        Dim listaEdicao As String = executeParams

        ' These lookups run outside the Try, so a failure while loading the item process or step
        ' item reaches the caller instead of producing False.
        Dim iProc As IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim eItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, True)
        Try
            'limpa lista existente
            For i = 0 To eItem.Users.Count - 1
                Services.ItemProcesso.EtapaItem.DeleteEditor(eItem.Users(i).Id)
            Next

            eItem.Users = New List(Of EtapaItemEditors)

            'atribui nova lista
            Dim uids As List(Of Integer) = Tools.GetAllUserIds(listaEdicao)

            ' If one user is resolved, that user becomes the linked user: [7] sets UsuVinculado to
            ' 7. Several users, such as [7, 9], set it to 0. If none are resolved, the code falls
            ' back to the step's managers with a warning and leaves UsuVinculado as it was.
            If uids.Count = 1 Then
                eItem.UsuVinculado = uids(0)
            ElseIf uids.Count = 0 Then
                Dim [step] = Services.Processo.Configuration.Etapa.GetInfo(eItem.EtapaId)
                uids = Tools.GetAllUserIds([step].Gestores)
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Role Add Exec", String.Format("Could not find any active user for the access list [{0}] on step {1} / Process {2} ", listaEdicao, [step].Nome, [step].ProcessoId))
            Else
                eItem.UsuVinculado = 0
            End If

            ' The original list is stored even when the editors came from the managers fallback.
            eItem.ListaEdicao = listaEdicao

            ' Editors are added before the item is updated, and the history entry is written only
            ' after both calls return.
            Services.ItemProcesso.EtapaItem.AddEditors(eItem, uids)

            'Atualiza o item
            Services.ItemProcesso.EtapaItem.Update(eItem)


            'log da ação para o histórico do item workflow
            Services.ItemWorkflow.Historico.Create(eItem, iProc, String.Format(MngGlossary.GetText("itemdelegated"), listaEdicao), Constantes.HistoryLogLevel.Activity, userId:=userId)

            Return True
        Catch ex As Exception

            Dim msg As New StringBuilder
            msg.AppendLine("WFWorkflow File Module Error")
            msg.AppendFormat("ItemName : {0} ", iProc.Item.Nome)
            msg.AppendFormat("ItemWorkflowID : {0} ", iProc.Item.Id)
            msg.AppendFormat("ItemProcessoID : {0} ", iProc.Id)
            msg.AppendFormat("CounterID : {0} ", iProc.CounterId)
            msg.AppendLine("")
            msg.AppendLine(ex.ToString())

            Monitoring.Events.Raise(Monitoring.EventTypes.Failure, "WFWorkflow DelegateRole Module", msg.ToString)
            Return False
        End Try
    End Function

End Class
