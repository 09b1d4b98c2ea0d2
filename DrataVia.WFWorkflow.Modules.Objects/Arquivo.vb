Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Arquivo gerado por uma atividade a partir de um texto, gravado em MWARQ_ARQUIVO e identificado
''' pelo id da atividade.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWARQ_ARQUIVO")>
Public Class Arquivo
    <DMPIdProperty("ARQ_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("ARQ_C_TEXTO", Nothing, Nothing, False, False)> Public Property Texto As String
    <DMPProperty("ARQ_C_EXTENSAO", Nothing, Nothing, False, False)> Public Property Extensao As String
    <DMPProperty("ARQ_C_LISTAACESSO", Nothing, Nothing, False, False)> Public Property ListaAcesso As String
    <DMPProperty("ARQ_C_ALIASANEXO", Nothing, Nothing, False, False)> Public Property AliasAnexo As String

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As Arquivo = TryCast(obj, Arquivo)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
