' Maps one row of the WHIF_HISTORICO_FINALIZADO table in the WFWorkflow mapping to an object
' exposed through the IWHistorico interface. Each stored property is bound to a column by a DMP
' attribute. The two enum-typed properties carry no attribute themselves; they read and write
' Friend Int32 properties that hold the column mapping. Equality and hashing both rest on Id
' alone, so instances act as one key in sets and dictionaries.
Imports System
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("WFWorkflow", "WHIF_HISTORICO_FINALIZADO")>
<Serializable>
Public Class HistoricoFinalizado
    Implements Interfaces.IWHistorico


#Region "Propriedades"

    <DMPIdProperty("HIF_N_CODIGO")>
    Public Property Id As Int32 Implements Interfaces.IWHistorico.Id

    <DMPProperty("HIF_N_PRO_N_CODIGO")>
    Public Property ProcessoId As Int32 Implements Interfaces.IWHistorico.ProcessoId

    <DMPProperty("HIF_N_USR_EXECUTOR")>
    Public Property UsrExecutor As Int32 Implements Interfaces.IWHistorico.UsrExecutor

    <DMPProperty("HIF_N_ETA_N_CODIGO")>
    Public Property EtapaId As Int32 Implements Interfaces.IWHistorico.EtapaId

    <DMPProperty("HIF_N_ETI_N_CODIGO")>
    Public Property EtapaItemId As Int32 Implements Interfaces.IWHistorico.EtapaItemId

    <DMPProperty("HIF_C_STATUS")>
    Public Property Status As String Implements Interfaces.IWHistorico.Status

    <DMPProperty("HIF_D_GRAVACAO")>
    Public Property Gravacao As DateTime? Implements Interfaces.IWHistorico.Gravacao

    <DMPProperty("HIF_C_DESCRICAO", 250)>
    Public Property Descricao As String Implements Interfaces.IWHistorico.Descricao

    ''' <summary>
    ''' Not part of IWHistorico, so code working through the interface cannot reach it. It keeps the
    ''' workflow item key as a plain number, where HistoricoItem maps the same link as an
    ''' ItemWorkflow reference.
    ''' </summary>
    <DMPProperty("HIF_N_IWF_N_CODIGO")>
    Public Property ItemWorkflowId As Int32

    <DMPProperty("HIF_N_ACAOID")>
    Public Property AcaoId As Int32 Implements Interfaces.IWHistorico.AcaoId

    <DMPProperty("HIF_N_EVE_N_ID")>
    Public Property EventoId As Int32 Implements Interfaces.IWHistorico.EventoId

    <DMPProperty("HIF_N_ATIVO")>
    Public Property Ativo As Boolean Implements Interfaces.IWHistorico.Ativo

    <DMPProperty("HIF_ISP_N_ID")>
    Public Property SubProcessId As Int32 Implements Interfaces.IWHistorico.SubProcessId

    ''' <summary>
    ''' Friend backing property for TipoAcao. The column attribute sits here, so the mapper stores
    ''' the enum's numeric value.
    ''' </summary>
    <DMPProperty("HIF_N_TIPOACAO")>
    Friend Property TipoAcaoInt As Int32

    ''' <summary>
    ''' Converts in both directions without checking, so an integer with no matching
    ''' ComponenteProcesso member still passes through unchanged.
    ''' </summary>
    Public Property TipoAcao As Constantes.ComponenteProcesso Implements Interfaces.IWHistorico.TipoAcao
        Get
            Return TipoAcaoInt

        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            TipoAcaoInt = value

        End Set
    End Property

    ''' <summary>
    ''' Backing property for LogLevel, mapped the same way as TipoAcaoInt.
    ''' </summary>
    <DMPProperty("HIF_N_LOGLEVEL")>
    Friend Property LogLevelInt As Int32

    Public Property LogLevel As Constantes.HistoryLogLevel Implements Interfaces.IWHistorico.LogLevel
        Get
            Return LogLevelInt

        End Get
        Set(ByVal value As Constantes.HistoryLogLevel)
            LogLevelInt = value

        End Set
    End Property

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Compares Id only, which matches GetHashCode. An instance with Id 7 equals another with Id 7
    ''' even if their Status or Descricao differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If (Id = CType(obj, HistoricoFinalizado).Id) Then
            Equals = True
        Else
            Equals = False
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return Id

    End Function
#End Region


End Class
