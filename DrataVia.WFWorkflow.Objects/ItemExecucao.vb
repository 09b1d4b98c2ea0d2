Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Classe que representa a tabela Execução de Item do workflow
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIEX_ITEM_EXECUCAO")> _
Public Class ItemExecucao

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna IEX_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("IEX_N_CODIGO")>
    Public Property Id() As Integer
    ''' <summary>
    ''' ID do Item de Processo associado.
    ''' <para>Mapeado para a coluna IEX_N_IPR_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IEX_N_IPR_N_CODIGO")> _
    Public Property ItemProcessoId() As Integer
    ''' <summary>
    ''' ID do Item de Workflow associado.
    ''' <para>Mapeado para a coluna IEX_N_IWF_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IEX_N_IWF_N_CODIGO")> _
    Public Property ItemWorkflowId() As Integer
    ''' <summary>
    ''' Id do Usuário Associado
    ''' <para>Mapeado para a coluna IEX_N_USR_N_ID</para>
    ''' </summary>
    <DMPProperty("IEX_N_USR_N_ID")> _
    Public Property UserId() As Integer
    ''' <summary>
    ''' ID da Etapa de Item.
    ''' <para>Mapeado para a coluna IEX_N_ETI_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IEX_N_ETI_N_CODIGO")> _
    Public Property EtapaItemId() As Integer
    ''' <summary>
    ''' ID da Etapa.
    ''' <para>Mapeado para a coluna IEX_N_ETA_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IEX_N_ETA_N_CODIGO")> _
    Public Property EtapaId() As Integer
    ''' <summary>
    ''' Data da Execução do Item.
    ''' <para>Mapeado para a coluna IEX_D_EXECUCAO</para>
    ''' </summary>
    <DMPProperty("IEX_D_EXECUCAO")> _
    Public Property DataExecucao() As Nullable(Of DateTime)
    ''' <summary>
    ''' ID da Açao Associada a Execução.
    ''' <para>Mapeado para a coluna IEX_N_ACAOID</para>
    ''' </summary>
    <DMPProperty("IEX_N_ACAOID")> _
    Public Property AcaoId() As Integer
    ''' <summary>
    ''' Tipo de Açao Associada a Execução.
    ''' <para>Mapeado para a coluna IEX_N_TIPOACAO</para>
    ''' </summary>
    <DMPProperty("IEX_N_TIPOACAO")> _
    Public Property TipoAcao() As Integer
    ''' <summary>
    ''' ID do Evento associado ao Item.
    ''' <para>Mapeado para a coluna IEX_N_EVE_N_ID</para>
    ''' </summary>
    <DMPProperty("IEX_N_EVE_N_ID")> _
    Public Property EventoId() As Integer

    ''' <summary>
    ''' Retorno da execução - Publish ou Delete
    ''' <para>Mapeado para a coluna IEX_C_RETURN</para>
    ''' </summary>
    <DMPProperty("IEX_C_RETURN", 50)> _
    Public Property Retorno() As String

    ''' <summary>
    ''' ID do SubProcesso.
    ''' <para>Mapeado para a coluna IEX_ISP_N_ID</para>
    ''' </summary>
    <DMPProperty("IEX_ISP_N_ID")> _
    Public Property SubProcessId() As Integer

#End Region

#Region "Sobrescrita de Funçôes Herdadas"

    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemExecucao são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only Id is compared, so two instances with the same Id are equal even if every other
        ' field differs, and two instances whose Id is still 0 are equal too. Passing Nothing
        ' throws NullReferenceException and passing any other type throws
        ' InvalidCastException, so do not mix this class with other objects in a collection
        ' that calls Equals.
        If Me.Id = DirectCast(obj, ItemExecucao).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Returns the Id itself, which keeps hash codes consistent with Equals. Id is
        ' writable, so changing it after the instance is put in a HashSet or used as a
        ' Dictionary key leaves it under the old hash, and lookups will miss it.
        Return Me.Id
    End Function
#End Region

End Class
