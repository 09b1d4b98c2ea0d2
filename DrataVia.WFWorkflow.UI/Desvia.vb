' Moves a workflow item to another step, whose id is kept in the activity's "etapaid" setting. On
' import, GravaConfig remaps that id. At run time PrepareExec resolves it to a string, and
' ExecMethod takes such a string and builds an execution context around the target step.
' ExecMethod then asks the engine to change the path and logs the change in the item history
' unless the engine reports an error.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports dep = DrataVia.WFWorkflow.Services.UI


<Serializable>
Public Class Desvia
Inherits dep.LorvavexComponentFactory
Implements IWFLModule, IWFLDueExec

#Region "Events"

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements Interfaces.IWFLModule.ReturnItem

#End Region

    Public ReadOnly Property IsInteractive As Boolean Implements Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "B190949D-2519-4A59-BE72-3DD0F1033810"
        End Get
    End Property

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
        Return True
    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As [String] Implements Interfaces.IWFLModule.RecuperaConfig
        ' The markup is the same for every activity id, because the target step id is stored in
        ' the activity configuration.
        Return "<Desvia />"
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
        Dim ativ As Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        ' The stored step id (0 when absent) is translated through the MDE import mapping and
        ' saved back to the activity.
        ativ.GravaConfiguracao("etapaid", Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.MDE, ativ.LeConfiguracao(Of Integer)("etapaid", 0)))
        Services.Processo.Configuration.Atividade.Update(ativ)
    End Sub

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public Function PrepareExec(ByRef itemParams As Execucao.ItemParametro) As [String] Implements IWFLDueExec.PrepareExec
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
        Return String.Format("{0}", Tools.TrataCamposDinamicos(atividade.LeConfiguracao("etapaid", String.Empty), itemParams))
    End Function

    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        ' Implicit conversion: "15" becomes 15, while a non-numeric or empty string throws before
        ' any lookup.
        Dim stepId As Integer = executeParams

        Dim iProc As IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim eItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)
        ' The context is built on the target step and that step's process, not on the step item's
        ' own step.
        Dim [step] = Services.Processo.Configuration.Etapa.GetInfo(stepId)
        Dim proc = Services.Processo.GetInfo([step].ProcessoId)
        Dim itemParam As New Execucao.ItemParametro(Services.ItemProcesso.GetInfo(itemProcessoId), eItem, proc, [step])

        Dim execParams As New Execucao.ExecParametros(itemParam, Constantes.ComponenteProcesso.DesvioCaminho,
                                                     stepId, False, Constantes.InterfaceType.PORTALWF, userId)
        ' Only Erro counts as failure. Any other result, pending ones included, is logged as a
        ' completed step change with the target step id.
        If Engine.RunProcess(execParams).Retorno = Objects.Execucao.RetornoExecucao.TpRetorno.Erro Then
            Throw New Exception("Error on item redirection - exec workflow returned error")
        Else
            Services.ItemWorkflow.Historico.Create(eItem, iProc, String.Format(MngGlossary.GetText("stepchanged"), stepId), Constantes.HistoryLogLevel.Process, userId:=userId)
        End If
    End Sub

End Class
