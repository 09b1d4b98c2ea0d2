Imports DrataVia.WFWorkflow.Objects

Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Domain.Listagens

Namespace Listagens

    Public Module Historico

        ''' <summary>
        ''' Listagem do Histórico
        ''' </summary>
        ''' <param name="Nivel">
        '''    Determines what type of log is shown
        ''' </param>
        Public Function List(ByVal itemWorkflowId As Integer, ByVal finalizado As Boolean, Optional ByVal processoId As Integer = -1, Optional ByVal Nivel As Constantes.HistoryLogLevel = Constantes.HistoryLogLevel.Visivel) As List(Of WFWorkflow.Objects.Listagem.Historico)
            ' processoId -1 and level Visivel are the defaults; all arguments pass unchanged to
            ' the domain layer.
            Return Domain.Listagens.Historico.List(itemWorkflowId, finalizado, processoId, Nivel)
        End Function

        ''' <summary>
        ''' Lista os passos de execucao de um item workflow
        ''' </summary>
        Public Function ListExec(itemProcessoId As Integer) As IEnumerable(Of Objects.ItemExecucao)
            ' A thin pass-through; the steps are whatever Domain.ItemExecucao.List returns for
            ' this id.
            Return Domain.ItemExecucao.List(itemProcessoId)
        End Function
    End Module

End Namespace
