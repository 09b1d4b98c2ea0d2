' Gives service callers access to priority records by forwarding listing, lookup by id or by
' value, creation, update and deletion to the shared members of Domain.Prioridade, returning their
' results as received. The class keeps no state, so its methods need no call order.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Namespace Configuration
Public Class Prioridade

    Public Shared Function List() As IEnumerable(Of Objects.Prioridade)
        ' The domain type is written out in full because, inside this namespace, a bare Prioridade
        ' resolves to this class rather than the domain one.
        Return DrataVia.WFWorkflow.Domain.Prioridade.List
    End Function

    Public Shared Function GetInfo(ItemId As Integer) As Objects.Prioridade
        Return DrataVia.WFWorkflow.Domain.Prioridade.GetInfo(ItemId)
    End Function

    ''' <summary>
    ''' This overload always passes 0 as the process id.
    ''' </summary>
    Public Shared Function GetInfobyValue(priorityValue As Integer) As Objects.Prioridade
        Return DrataVia.WFWorkflow.Domain.Prioridade.GetByValue(priorityValue, 0)
    End Function

    Public Shared Function GetInfobyValue(priorityValue As Integer, processId As Integer) As Objects.Prioridade
        Return DrataVia.WFWorkflow.Domain.Prioridade.GetByValue(priorityValue, processId)
    End Function


    Public Shared Sub Delete(itemId As Integer)
        DrataVia.WFWorkflow.Domain.Prioridade.Delete(itemId)
    End Sub

    ''' <summary>
    ''' itemInfo is passed on as received. The integer returned by Domain.Prioridade.Create is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function Create(ByRef itemInfo As Objects.Prioridade) As Integer
        Return DrataVia.WFWorkflow.Domain.Prioridade.Create(itemInfo)
    End Function

    Public Shared Sub Update(itemInfo As Objects.Prioridade)
        DrataVia.WFWorkflow.Domain.Prioridade.Update(itemInfo)
    End Sub


End Class
End Namespace
