' Lists an item workflow's steps by delegating to the domain. processoId defaults to -1 and is
' passed on unchanged for the domain to interpret.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Domain.Listagens

Namespace Listagens
Public Module EtapaItem

    ''' <summary>
    ''' Listagem das Etapas do Item
    ''' </summary>
    Public Function List(ByVal itemWorkflowId As Integer, Optional ByVal processoId As Integer = -1) As List(Of Objects.Listagem.EtapaItem)
        Return Domain.Listagens.EtapaItem.List(itemWorkflowId, processoId)
    End Function
End Module
End Namespace
