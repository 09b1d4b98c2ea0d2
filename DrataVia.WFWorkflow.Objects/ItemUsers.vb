#Region "Imports"
Imports DrataVia.DataMapper.DMPAttributes
#End Region

''' <summary>
''' Classe que representa a tabela WIVU_ITEM_USERS
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIVU_ITEM_USERS")> _
Public Class ItemUsers

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna IVU_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("IVU_N_CODIGO")> _
    Public Property Id() As Integer

    ''' <summary>
    ''' ID do Usuário Associado
    ''' <para>Mapeado para a coluna IVU_N_USR_N_ID</para>
    ''' </summary>
    <DMPProperty("IVU_N_USR_N_ID")> _
    Public Property UserId() As Integer

    ''' <summary>
    ''' ID do Workflow associado.
    ''' <para>Mapeado para a coluna IVU_N_IWF_N_CODIGO</para>
    ''' </summary>
    <DMPProperty("IVU_N_IWF_N_CODIGO")> _
    Public Property ItemWorkflowId() As Integer

#End Region

#Region "Sobrescrita de Funçôes Herdadas"
    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemUsers são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equality ignores UserId and ItemWorkflowId. Passing Nothing throws
        ' NullReferenceException, and passing any other type throws InvalidCastException.
        If Me.Id = DirectCast(obj, ItemUsers).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id, matching Equals, so two instances whose Id is still 0 land in
        ' one HashSet entry.
        Return Me.Id
    End Function
#End Region

End Class
