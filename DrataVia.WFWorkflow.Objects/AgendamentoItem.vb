' Holds one row of WAGI_AGENDAMENTO_ITEM, a schedule entry tied to a process item through
' ItemProcessoId, with every property mapped to a column by a DMP attribute. Tipo, SLAId and
' AgendamentoConfig are stored as plain strings.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Representa os agendamentos feitos durante a execução do workflow.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WAGI_AGENDAMENTO_ITEM")> _
Public Class AgendamentoItem


    <DMPIdProperty("AGI_N_CODIGO")> _
    Public Property Id As Integer

    <DMPProperty("AGI_N_IPR_N_CODIGO")> _
    Public Property ItemProcessoId As Integer

    <DMPProperty("AGI_N_PRZ_N_ID")> _
    Public Property PrazoId As Integer

    <DMPProperty("AGI_D_EXECUCAO")> _
    Public Property Execucao As Date?

    <DMPProperty("AGI_C_TIPO")> _
    Public Property Tipo As String

    <DMPProperty("AGI_C_SLAID")> _
    Public Property SLAId As String

    <DMPProperty("AGI_C_AGCONFIG")> _
    Public Property AgendamentoConfig As String

    <DMPProperty("AGI_ISP_N_ID")> _
    Public Property SubprocessId As Integer

#Region "Overrides"

    ''' <summary>
    ''' Matches only on Id, the value GetHashCode returns, so hashed collections treat entries with
    ''' the same Id as one.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.Id = DirectCast(obj, AgendamentoItem).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

#End Region
End Class
