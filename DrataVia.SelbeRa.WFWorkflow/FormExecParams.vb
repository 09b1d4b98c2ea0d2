''' <summary>
''' Plain data holder with public fields for a form execution's ids, user and extra string
''' parameters; Params starts as Nothing until assigned.
''' </summary>
Public Class FormExecParams

    Public FormId As Integer
    Public ItemId As Integer
    Public ActivityId As Integer
    Public ItemWorkflowId As Integer
    Public ProcessId As Integer
    Public SubprocessId As Integer
    Public UserId As Integer
    Public UserName As String
    Public EtapaItemId As Integer
    Public ItemProcessoId As Integer
    Public Params As Dictionary(Of String, String)

End Class
