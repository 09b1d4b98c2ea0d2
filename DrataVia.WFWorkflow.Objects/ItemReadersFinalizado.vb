Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

''' <summary>
''' Classe representa a tabela de leitores do Item finalizado.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIRF_ITEM_READERS_FINALIZADO", "SQ_IRF_ITEM_READERS_FINALIZADO")> _
Public Class ItemReadersFinalizado
    Implements IWItemReaders

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna IRF_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("IRF_N_CODIGO")> _
    Public Property Id() As Integer Implements IWItemReaders.Id
    ''' <summary>
    ''' Códigos do Usuário Participante associado.
    ''' <para>Mapeado para a coluna IRF_N_USR_N_ID</para>
    ''' </summary>
    <DMPProperty("IRF_N_USR_N_ID")> _
    Public Property UserId() As Integer Implements IWItemReaders.UserId
    ''' <summary>
    ''' Id do Item de Processo associado.
    ''' <para>Mapeado para a coluna IRF_N_IPR_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IRF_N_IPR_N_CODIGO")> _
    Public Property ItemProcessoId() As Integer Implements IWItemReaders.ItemProcessoId

#End Region

#Region "Sobrescrita de Funçôes Herdadas"
    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemReadersFinalizado são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only an ItemReadersFinalizado is compared by Id; an ItemReaders or Nothing is not equal.
        If TypeOf obj Is ItemReadersFinalizado AndAlso Me.Id = DirectCast(obj, ItemReadersFinalizado).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id, consistent with Equals. Do not change Id while the instance sits
        ' in a hashed collection.
        Return Me.Id
    End Function
#End Region

End Class
