' Describes an entry point with PartId, ProcessoId, EtapaID, name, status and identifier, mapped
' to WPEN_PONTO_ENTRADA; equality and hashing rely only on Identifier.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WPEN_PONTO_ENTRADA")> _
Public Class PontoEntrada

    <DMPIdProperty("PEN_N_CODIGO")> _
    Public Property Id() As Integer

    <DMPProperty("PEN_N_PART_ID")> _
    Public Property PartId() As Integer

    <DMPProperty("PEN_N_PRO_N_CODIGO")> _
    Public Property ProcessoId() As Integer

    <DMPProperty("PEN_C_NOME", 30)> _
    Public Property Nome() As String

    <DMPProperty("PEN_C_STATUS")> _
    Public Property Status() As String

    <DMPProperty("PEN_N_ETA_N_CODIGO")> _
    Public Property EtapaID() As Integer

    <DMPProperty("PEN_C_IDENTIFIER")> _
    Public Property Identifier() As String

    ''' <summary>
    ''' Each instance gets a fresh GUID, so two newly built entry points are never equal, even with
    ''' the same Id, until their Identifier values are set to match; unlike Node, there is no
    ''' fallback to Id.
    ''' </summary>
    Sub New()
        Identifier = Guid.NewGuid().ToString()
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim pen As PontoEntrada = obj
        If Identifier = pen.Identifier Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Identifier.GetHashCode()
    End Function
End Class
