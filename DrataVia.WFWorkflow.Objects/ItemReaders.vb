Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Interfaces

''' <summary>
''' Classe representa a tabela de leitores do Item.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WITR_ITEM_READERS")> _
Public Class ItemReaders
    Implements IWItemReaders

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna ITR_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("ITR_N_CODIGO")> _
    Public Property Id() As Integer Implements IWItemReaders.Id
    ''' <summary>
    ''' Códigos do Usuário Participante associado.
    ''' <para>Mapeado para a coluna ITR_N_USR_N_ID</para>
    ''' </summary>
    <DMPProperty("ITR_N_USR_N_ID")> _
    Public Property UserId() As Integer Implements IWItemReaders.UserId
    ''' <summary>
    ''' Id do Item de Processo associado.
    ''' <para>Mapeado para a coluna ITR_N_IPR_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("ITR_N_IPR_N_CODIGO")> _
    Public Property ItemProcessoId() As Integer Implements IWItemReaders.ItemProcessoId

#End Region

#Region "Sobrescrita de Funçôes Herdadas"
    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemReaders são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only an ItemReaders is compared by Id; another implementation of IWItemReaders,
        ' such as ItemReadersFinalizado, is not equal.
        ' Passing Nothing returns False.
        If TypeOf obj Is ItemReaders AndAlso Me.Id = DirectCast(obj, ItemReaders).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id, consistent with Equals, so instances with the same Id collapse
        ' into one entry of a HashSet.
        Return Me.Id
    End Function
#End Region

End Class
