' Holds one row of WANF_ANEXO_FINALIZADO, a finished attachment, and implements IWAnexo as
' AnexoItem does, so code written against the interface can handle either kind. Unlike AnexoItem,
' ItemWorkflowId here is an ordinary mapped column rather than a value taken from a related
' object. Content and AliasAtiv also keep Nothing as Nothing instead of returning an empty string.
' The enum TipoAnexo has no mapping attribute and is stored through the TipoAnexoInt column.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Representa os anexos finalizados armazenados no mapa de fase.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WANF_ANEXO_FINALIZADO")> _
Public Class AnexoFinalizado
    Implements Interfaces.IWAnexo

    ''' <summary>
    ''' Id is the key used by Equals and GetHashCode; Codigo below is a separate column that plays
    ''' no part in equality.
    ''' </summary>
    <DMPIdProperty("ANF_N_CODIGO")> _
    Public Property Id As Integer Implements Interfaces.IWAnexo.Id

    ''' <summary>
    ''' Stored alongside Id but never compared, so two rows with the same Codigo and a different Id
    ''' are not equal.
    ''' </summary>
    <DMPProperty("ANF_N_ID")> _
    Public Property Codigo As Integer

    <DMPProperty("ANF_N_PRO_N_CODIGO")> _
    Public Property ProcessoId As Integer Implements Interfaces.IWAnexo.ProcessoId

    <DMPProperty("ANF_N_ATV_N_CODIGO")> _
    Public Property AtividadeId As Integer Implements Interfaces.IWAnexo.AtividadeId

    <DMPProperty("ANF_C_NOME", 250)> _
    Public Property Nome As String Implements Interfaces.IWAnexo.Nome

    <DMPProperty("ANF_C_DESCRICAO")> _
    Public Property Descricao As String Implements Interfaces.IWAnexo.Descricao

    <DMPProperty("ANF_C_NOMEARQ", 250)> _
    Public Property NomeArquivo As String Implements Interfaces.IWAnexo.NomeArquivo

    <DMPProperty("ANF_USU_N_CODIGO")> _
    Public Property UserId As Integer Implements Interfaces.IWAnexo.UserId

    <DMPProperty("ANF_C_LISTAACESSO", 100)> _
    Public Property ListaAcesso As String Implements Interfaces.IWAnexo.ListaAcesso

    <DMPProperty("ANF_D_INCLUSAO")> _
    Public Property Inclusao As Date? Implements Interfaces.IWAnexo.Inclusao

    <DMPProperty("ANF_C_CONTENT")> _
    Public Property Content As String Implements Interfaces.IWAnexo.Content

    <DMPProperty("ANF_N_ATIVO")> _
    Public Property Ativo As Boolean Implements Interfaces.IWAnexo.Ativo

    <DMPProperty("ANF_C_ATVALIASANEXO")> _
    Public Property AliasAtiv As String Implements Interfaces.IWAnexo.AliasAtiv
    <DMPProperty("ANF_C_MODULO")> _
    Public Property Modulo As String Implements Interfaces.IWAnexo.Modulo

    ''' <summary>
    ''' Read and written directly here, whereas AnexoItem derives this value from its Item and
    ''' rejects writes.
    ''' </summary>
    <DMPProperty("ANF_N_IWF_N_CODIGO")> _
    Public Property ItemWorkflowId As Integer Implements Interfaces.IWAnexo.ItemWorkflowId

    <DMPProperty("ANF_ISP_N_ID")> _
    Public Property SubProcessId As Integer Implements Interfaces.IWAnexo.SubProcessId

    <DMPProperty("ANF_B_OCULTO")> _
    Public Property Oculto As Boolean Implements Interfaces.IWAnexo.Oculto

    <DMPProperty("ANF_ETA_N_ID")> _
    Public Property EtapaId As Integer Implements Interfaces.IWAnexo.EtapaId

    <DMPProperty("ANF_N_TIPO")> _
    Public Property TipoAnexoInt As Integer Implements Interfaces.IWAnexo.TipoAnexoInt

    ''' <summary>
    ''' Reads and writes TipoAnexoInt through an implicit enum conversion, so only TipoAnexoInt is
    ''' persisted.
    ''' </summary>
    Public Property TipoAnexo As Constantes.TipoAnexo Implements Interfaces.IWAnexo.TipoAnexo
        Get
            Return TipoAnexoInt
        End Get
        Set(value As Constantes.TipoAnexo)
            TipoAnexoInt = value
        End Set
    End Property

#Region "Overrides"
    ''' <summary>
    ''' Id-only equality, matching GetHashCode. Nothing or an object that is not an AnexoFinalizado,
    ''' such as an AnexoItem, is never equal, even when the Id is the same.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim outro As AnexoFinalizado = TryCast(obj, AnexoFinalizado)
        If outro IsNot Nothing AndAlso Me.Id = outro.Id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the Id itself, so objects that Equals treats as equal also hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

#End Region

End Class
