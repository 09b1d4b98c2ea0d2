' Maps one row of WHIS_HISTORICO_ITEM to an IWHistorico object, with the same columns as
' HistoricoFinalizado but prefixed HIS_. TipoAcao and LogLevel go through Friend Int32 properties
' that carry the column attributes. The owning workflow item is mapped as a many-to-one reference
' rather than a raw key. Equals and GetHashCode both use Id alone.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("WFWorkflow", "WHIS_HISTORICO_ITEM")>
<Serializable>
Public Class HistoricoItem
    Implements IWHistorico

#Region "Propriedades"

    <DMPIdProperty("HIS_N_CODIGO")>
    Public Property Id As Int32 Implements IWHistorico.Id

    <DMPProperty("HIS_N_PRO_N_CODIGO")>
    Public Property ProcessoId As Int32 Implements IWHistorico.ProcessoId

    <DMPProperty("HIS_N_USR_EXECUTOR")>
    Public Property UsrExecutor As Int32 Implements IWHistorico.UsrExecutor

    <DMPProperty("HIS_N_ETA_N_CODIGO")>
    Public Property EtapaId As Int32 Implements IWHistorico.EtapaId

    <DMPProperty("HIS_N_ETI_N_CODIGO")>
    Public Property EtapaItemId As Int32 Implements IWHistorico.EtapaItemId

    <DMPProperty("HIS_C_STATUS")>
    Public Property Status As String Implements IWHistorico.Status

    <DMPProperty("HIS_D_GRAVACAO")>
    Public Property Gravacao As DateTime? Implements IWHistorico.Gravacao

    <DMPProperty("HIS_C_DESCRICAO", 250)>
    Public Property Descricao As String Implements IWHistorico.Descricao

    <DMPProperty("HIS_N_ACAOID")>
    Public Property AcaoId As Int32 Implements IWHistorico.AcaoId

    <DMPProperty("HIS_N_EVE_N_ID")>
    Public Property EventoId As Int32 Implements IWHistorico.EventoId

    <DMPProperty("HIS_N_ATIVO")>
    Public Property Ativo As Boolean Implements IWHistorico.Ativo

    <DMPProperty("HIS_ISP_N_ID")>
    Public Property SubProcessId As Int32 Implements IWHistorico.SubProcessId

    ''' <summary>
    ''' Holds the numeric value of TipoAcao. The public enum property casts to and from this Int32
    ''' without range checks.
    ''' </summary>
    <DMPProperty("HIS_N_TIPOACAO")>
    Friend Property TipoAcaoInt As Int32

    Public Property TipoAcao As Constantes.ComponenteProcesso Implements IWHistorico.TipoAcao
        Get
            Return TipoAcaoInt

        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            TipoAcaoInt = value

        End Set
    End Property

    ''' <summary>
    ''' Stores LogLevel as its numeric value. LogLevel converts to and from this Int32 the same
    ''' unchecked way.
    ''' </summary>
    <DMPProperty("HIS_N_LOGLEVEL")>
    Friend Property LogLevelInt As Int32

    Public Property LogLevel As Constantes.HistoryLogLevel Implements IWHistorico.LogLevel
        Get
            Return LogLevelInt

        End Get
        Set(ByVal value As Constantes.HistoryLogLevel)
            LogLevelInt = value

        End Set
    End Property

    ''' <summary>
    ''' Ties the HIS_N_IWF_N_CODIGO foreign key to an ItemWorkflow object. Because it is outside
    ''' IWHistorico, the interface exposes no link to the item.
    ''' </summary>
    <DMPManyToOneAttribute(GetType(ItemWorkflow), "HIS_N_IWF_N_CODIGO")>
    Public Property Item As ItemWorkflow

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Equal when the Ids match; all other fields are ignored.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If (Id = CType(obj, HistoricoItem).Id) Then
            Equals = True
        Else
            Equals = False
        End If

    End Function

    ''' <summary>
    ''' Returns Id directly, so it stays consistent with Equals, which also compares only Id.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer

        Return Id

    End Function

#End Region

End Class
