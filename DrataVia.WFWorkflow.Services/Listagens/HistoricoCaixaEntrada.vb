' Lists an item workflow's inbox history by delegating to the domain. processoId defaults to -1
' and Nivel defaults to the visible log level.
Imports DrataVia.WFWorkflow.Objects

Namespace Listagens

    Public Module HistoricoCaixaEntrada

        Public Function List(ByVal itemWorkflowId As Integer, ByVal finalizado As Boolean, Optional ByVal processoId As Integer = -1, Optional ByVal Nivel As Constantes.HistoryLogLevel = Constantes.HistoryLogLevel.Visivel) As List(Of Objects.Listagem.HistoricoCaixaEntrada)
            Return Domain.Listagens.HistoricoCaixaEntrada.List(itemWorkflowId, finalizado, processoId, Nivel)
        End Function

    End Module

End Namespace
