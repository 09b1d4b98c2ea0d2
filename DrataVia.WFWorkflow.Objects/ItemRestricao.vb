#Region "Imports"
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
#End Region
''' <summary>
''' Classe que representa a tabela de restrição.
''' </summary>
<Serializable> _
<DMPTableClass("WFWorkflow", "WITR_ITEM_RESTRICAO")> _
Public Class ItemRestricao

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna ITR_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("ITR_N_CODIGO")> _
    Public Property Id() As Integer

    ''' <summary>
    ''' ID da Açao Associada a Restricao.
    ''' <para>Mapeado para a coluna ITR_N_ACAOID</para>
    ''' </summary>
    <DMPProperty("ITR_N_ACAOID")> _
    Public Property AcaoId() As Integer

    ''' <summary>
    ''' Texto que configura a Etapa de Restrição associada à ação
    ''' <para>Mapeado para a coluna ITR_C_RESTRICAO</para>
    ''' </summary>
    <DMPProperty("ITR_C_RESTRICAO")> _
    Public Property Restricao() As String

    ''' <summary>
    ''' Id do subprocesso.
    ''' <para>Mapeado para a coluna ITR_ISP_N_ID</para>
    ''' </summary>
    <DMPProperty("ITR_ISP_N_ID")> _
    Public Property SubProcessId() As Integer

    ''' <summary>
    ''' Item de processo associado à restrição.
    ''' </summary>
    Public Property Item() As ItemProcesso


    ''' <summary>
    ''' This is the mapped column. AcaoTipo below reads and writes the same backing field, so
    ''' the two always hold the same number. Friend limits raw integer access to this assembly.
    ''' </summary>
    <DMPProperty("ITR_N_ACAOTIPO")> _
    Friend Property AcaoTipoInt() As Integer


    ''' <summary>
    ''' This property has no column of its own. It converts the stored integer to
    ''' ComponenteProcesso without a range check, so a number with no matching enum member is
    ''' returned unchanged.
    ''' </summary>
    Public Property AcaoTipo() As Constantes.ComponenteProcesso
        Get
            Return _AcaoTipoInt
        End Get
        Set(ByVal value As Constantes.ComponenteProcesso)
            _AcaoTipoInt = value
        End Set
    End Property

#End Region

#Region "Sobrescrita de Funçôes Herdadas"

    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemRestricao são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only Id is compared, not AcaoId, Restricao or Item. Passing Nothing throws
        ' NullReferenceException, and passing any other type throws InvalidCastException.
        If Me.Id = DirectCast(obj, ItemRestricao).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id, matching Equals. Changing Id while the instance sits in a hashed
        ' collection makes it unreachable there.
        Return Me.Id
    End Function
#End Region

End Class
