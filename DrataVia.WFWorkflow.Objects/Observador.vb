' Holds an observer entry with PartId, ProcessoId, name and access list, mapped to
' WOBS_OBSERVADOR; two instances are equal when their Ids match.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WOBS_OBSERVADOR")> _
Public Class Observador

    <DMPIdProperty("OBS_N_CODIGO")> _
    Public Property Id() As Integer

    <DMPProperty("OBS_N_PART_ID")> _
    Public Property PartId() As Integer

    <DMPProperty("OBS_N_PRO_N_CODIGO")> _
    Public Property ProcessoId() As Integer

    <DMPProperty("OBS_C_NOME", 30)> _
    Public Property Nome() As String

    <DMPProperty("OBS_C_LISTAACESSO", 100)> _
    Public Property ListaAcesso() As String

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim obs As Observador = obj
        If Id = obs.Id Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns Id, consistent with Equals comparing only Id.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

End Class
