' A non-interactive workflow decision module that keeps a decision id in the activity
' configuration and hands it to the workflow engine. On process import, GravaConfig remaps the
' stored id. At run time PrepareExec resolves that id into a string, and ExecMethod takes such a
' string as executeParams. ExecMethod then builds the execution context from the step item and
' runs the engine with it.
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports dep = DrataVia.WFWorkflow.Services.UI


<Serializable>
Public Class Decision
Inherits UserControl
Implements IWFLModule, IWFLDueExec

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
            Return "5E1B5704-9A42-48B6-9DC0-A8625CFEB7B1"
        End Get
    End Property

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' The markup is the same for every activity id, because the per-activity decision id is kept
    ''' in the activity's "decisionid" setting instead.
    ''' </summary>
    Public Function RecuperaConfig(AtividadeId As Integer) As [String] Implements Interfaces.IWFLModule.RecuperaConfig
        Return "<Decision />"
    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems
        Return Nothing
    End Function


    ''' <summary>
    ''' Reads the stored decision id (0 when absent) and translates it through the MD import mapping
    ''' for importIdentifier. It then saves the activity so that it refers to the mapped id.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements Interfaces.IWFLModule.GravaConfig
        Dim ativ As Atividade = Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        ativ.GravaConfiguracao("decisionid", Services.Processo.Import.GetMappedValue(importIdentifier, Constantes.Importacao.TipoMapeamento.MD, ativ.LeConfiguracao(Of Integer)("decisionid", 0)))
        Services.Processo.Configuration.Atividade.Update(ativ)
    End Sub

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize

    End Sub

    Public Function PrepareExec(ByRef itemParams As Objects.Execucao.ItemParametro) As [String] Implements IWFLDueExec.PrepareExec
        Dim atividade = Services.Processo.Configuration.Atividade.GetInfo(itemParams.AtividadeId)
        ' Dynamic fields in the configured value are resolved against the current item. An absent
        ' setting starts from the empty string.
        Return String.Format("{0}", Tools.TrataCamposDinamicos(atividade.LeConfiguracao("decisionid", String.Empty), itemParams))
    End Function

    Public Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String) Implements IWFLDueExec.ExecMethod
        ' Implicit conversion: "12" becomes 12, while a non-numeric or empty string throws before
        ' anything is loaded or logged.
        Dim decisionId As Integer = executeParams

        Dim iProc As IWItemProcesso = Services.ItemProcesso.GetInfo(itemProcessoId)
        Dim eItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)
        ' The context is built from the step that the step item belongs to and from that step's
        ' process.
        Dim [step] = Services.Processo.Configuration.Etapa.GetInfo(eItem.EtapaId)
        Dim proc = Services.Processo.GetInfo([step].ProcessoId)
        Dim itemParam As New Execucao.ItemParametro(iProc, eItem, proc, [step])

        Dim execParams As New Execucao.ExecParametros(itemParam, Constantes.ComponenteProcesso.Decisao,
                                                     decisionId, False, Constantes.InterfaceType.PORTALWF)

        ' The history entry is written before the engine runs, not after it succeeds.
        Services.ItemWorkflow.Historico.Create(eItem, iProc, String.Format(MngGlossary.GetText("decisiontaken"), [step].Id), Constantes.HistoryLogLevel.Process, userId:=userId)

        Dim execDecision = Engine.RunProcess(execParams)

        ' Pending actions and errors end the call with an exception. A chained error is only
        ' reported as an information event, and the method returns normally, as it does for any
        ' other result.
        Select Case execDecision.Retorno
            Case Objects.Execucao.RetornoExecucao.TpRetorno.PendenciaExecAtividade
                Throw New Exception("Service execution of decision raised pending actions. Action could not be performed.")
            Case Objects.Execucao.RetornoExecucao.TpRetorno.Erro
                Throw New Exception("Error on service execution of decision. Action could not be performed.")
            Case Objects.Execucao.RetornoExecucao.TpRetorno.ChainedError
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Service Decision", "Cannot perform chained execution on service. Chained processing ignored.")
        End Select
    End Sub

End Class
