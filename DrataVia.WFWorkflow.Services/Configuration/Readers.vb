' Forwards the reassignment of item readers for a process within a date range to the domain layer.
' Reassign discards the domain result and ReassignObservers returns it. GetReassignResult fetches
' a result later by its execution identifier.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Namespace Configuration

    Public Module Readers

        Public Sub Reassign(processId As Integer, accessList As String, includeFinished As Boolean, startDate As Date, endDate As Date)
            Domain.ItemReaders.Reassign(processId, accessList, includeFinished, startDate, endDate)
        End Sub


        Public Function ReassignObservers(processId As Integer, accessList As String, includeFinished As Boolean, startDate As Date, endDate As Date) As ItemReassignResult
            Return Domain.ItemReaders.Reassign(processId, accessList, includeFinished, startDate, endDate)
        End Function

        Public Function GetReassignResult(execIdentifier As String) As ItemReassignResult
            Return Domain.ItemReaders.GetReassignResult(execIdentifier)
        End Function

    End Module
End Namespace
