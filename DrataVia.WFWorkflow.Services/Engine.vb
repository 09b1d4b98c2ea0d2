' Exposes workflow-engine operations as shared methods, each forwarding its call straight to the
' domain layer with no logic of its own.
Imports DrataVia.WFWorkflow.Objects

Public Class Engine

    Public Shared Function RunProcess(ByRef execParams As Execucao.ExecParametros) As WFWorkflow.Objects.Execucao.RetornoExecucao
        Return Domain.Engine.Execucao.ExecutaWF(execParams)
    End Function

    Public Shared Sub DesvinculaItem(etapaItemId As Integer, userId As Integer)
        WFWorkflow.Domain.Engine.Execucao.DesvinculaEtapaItem(etapaItemId, userId)
    End Sub

    Public Shared Sub FinalizaItem(ByRef execParams As Execucao.ExecParametros)
        WFWorkflow.Domain.Engine.ControleItem.Finaliza(execParams)
    End Sub

    Public Shared Function CreatePendingEvent(ByRef itemInfo As EventoPendente) As Integer
        Return WFWorkflow.Domain.EventoPendente.Create(itemInfo)
    End Function

    Public Shared Sub DeletePendingEvent(itemId As Integer)
        WFWorkflow.Domain.EventoPendente.Delete(itemId)
    End Sub

    ''' <summary>
    ''' The domain call returns the updated parameter, which replaces the caller's variable through
    ''' ByRef.
    ''' </summary>
    Public Shared Sub UpdateSubProcessInfo(ByRef WFLParams As Execucao.ItemParametro)
        WFLParams = WFWorkflow.Domain.Tools.Dados.UpdateSubProcessInfo(WFLParams)
    End Sub

End Class
