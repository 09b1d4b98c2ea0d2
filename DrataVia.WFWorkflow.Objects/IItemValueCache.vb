''' <summary>
''' Holds one field name and its value as text, along with item workflow, subprocess, observer and
''' subprocess-list ids; ExecutionStatus, declared alongside, numbers the states 0 to 5.
''' </summary>
Public Interface IItemValueCache
    Property Id As Integer
    Property ItemWorkflowId As Integer
    Property SubprocessId As Integer
    Property ObserverId As Integer
    Property SubProcessIds As IEnumerable(Of Integer)
    Property FieldName As String

    Property FieldValue As String
End Interface

Namespace Abstractions

    Public Enum ExecutionStatus
        Pending = 0
        Executing = 1
        Scheduled = 2
        ExecutionError = 3
        Disabled = 4
        Completed = 5
    End Enum

End Namespace
