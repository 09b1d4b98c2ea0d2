' Serializable row whose class and property attributes tie it to the names WFWorkflow and
' PainelSLA and to column names such as ETI_N_CODIGO. It pairs a stage item with its process item,
' the process and stage managers, and the item deadline, with an SLA id, name and colour at both
' the stage-item and process-item level.
Imports DrataVia.DataMapper.DMPAttributes


Namespace Listagem
<Serializable()>
<DMPTableClass("WFWorkflow", "PainelSLA")>
Public Class PainelSLA

    ''' <summary>
    ''' Flagged as the id column; it is also the only field that Equals and GetHashCode consult.
    ''' </summary>
    <DMPIdProperty("ETI_N_CODIGO")> Public Property EtapaItemId As Integer
    <DMPProperty("IPR_N_CODIGO")> Public Property ItemProcessoId As Integer
    <DMPProperty("IPR_D_DATAINICIO")> Public Property DataInicio As Date
    <DMPProperty("PRO_N_CODIGO")> Public Property ProcessoId As Integer
    <DMPProperty("PRO_C_GESTORES")> Public Property GestoresProcesso As String
    <DMPProperty("ETA_N_CODIGO")> Public Property EtapaId As Integer
    <DMPProperty("ETA_C_GESTORES")> Public Property GestoresEtapa As String
    <DMPProperty("ETIDEADLINE")> Public Property DeadlineEtapaItem As Nullable(Of Date)
    <DMPProperty("ETSETI")> Public Property EtapaItemSLAId As Integer
    <DMPProperty("ETSETINOME")> Public Property EtapaItemSLAName As String
    <DMPProperty("ETSETICOR")> Public Property EtapaItemSLAColor As String
    <DMPProperty("ETSIPR")> Public Property ItemSLAId As Integer
    <DMPProperty("ETSIPRNOME")> Public Property ItemSLAName As String
    <DMPProperty("ETSIPRCOR")> Public Property ItemSLAColor As String

    ''' <summary>
    ''' Uses the same unchecked cast as EtapaItem, so Nothing or another type throws instead of
    ''' returning False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.EtapaItemId = CType(obj, PainelSLA).EtapaItemId Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.EtapaItemId
    End Function

End Class
End Namespace
