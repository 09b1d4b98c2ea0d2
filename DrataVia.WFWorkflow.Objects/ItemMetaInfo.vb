Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Classe que representa a tabela WIMI_ITEM_METAINFO, uma entidade dinâmica para definições de atributos.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WIMI_ITEM_METAINFO")> _
Public Class ItemMetaInfo

#Region " Propriedades "

    ''' <summary>
    ''' Identificador único.
    ''' <para>Mapeado para a coluna IMI_N_CODIGO</para>
    ''' </summary>
    <DMPIdProperty("IMI_N_CODIGO")> _
    Public Property Id() As Integer
    ''' <summary>
    ''' Identificador do item.
    ''' <para>Mapeado para a coluna IMI_C_IDENTIFIER</para>
    ''' </summary>
    <DMPProperty("IMI_C_IDENTIFIER")> _
    Public Property Identifier() As String
    ''' <summary>
    ''' Nome do campo.
    ''' <para>Mapeado para a coluna IMI_C_FIELDNAME</para>
    ''' </summary>
    <DMPProperty("IMI_C_FIELDNAME")> _
    Public Property FieldName() As String
    ''' <summary>
    ''' Id do processo
    ''' <para>Mapeado para a coluna IMI_N_PROCESSID</para>
    ''' </summary>
    <DMPProperty("IMI_N_PROCESSID")> _
    Public Property ProcessId() As Integer
#End Region

#Region "Sobrescrita de Funçôes Herdadas"
    ''' <summary>
    ''' Implementa a comparação de igualdade com outro objeto.
    ''' <para>Dois objetos da classe ItemMetaInfo são iguais
    ''' se o identificador único deles for igual.</para>
    ''' </summary>
    ''' <param name="obj">Objeto para ser comparado.</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equality uses only Id; Identifier, FieldName and ProcessId are ignored. Passing
        ' Nothing throws NullReferenceException, and passing any other type throws
        ' InvalidCastException.
        If Me.Id = DirectCast(obj, ItemMetaInfo).Id Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Retorna o valor do HashCode a partir Hashcode da string
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' The hash is the Id, matching Equals, so instances with Id 0 collide and compare
        ' equal. Do not change Id while the instance sits in a hashed collection, or lookups
        ' will miss it.
        Return Me.Id
    End Function
#End Region

End Class
