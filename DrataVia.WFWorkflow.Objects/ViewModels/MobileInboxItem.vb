' Carries one inbox entry for mobile display, combining the step, process and item it belongs to
' with display text, sort text, assignee and SLA data.
Namespace ViewModels
    <System.Serializable()>
    Public Class MobileInboxItem

#Region "Base Properties"

        Public Property UserId As Integer
        Public Property StepId As Integer
        Public Property StepName As String
        Public Property Status As String

        Public Property ProcessId As Integer
        Public Property ProcessName As String

        Public Property ItemProcessId As Integer
        Public Property ItemWorkflowId As Integer
        Public Property ItemName As String

        Public Property StepItemId As Integer
        Public Property Info As String
        Public Property SortInfo As String
        Public Property AssignedTo As String
        Public Property StepInfo As String
        Public Property StepSLA As Integer
        ''' <summary>
        ''' Deadlines are nullable, so a missing deadline is Nothing rather than a default date. The
        ''' plain Integer SLA fields default to 0 instead.
        ''' </summary>
        Public Property StepDeadline As DateTime?

        Public Property ItemSLA As Integer
        Public Property ItemDeadline As DateTime?

#End Region

    End Class
End Namespace
