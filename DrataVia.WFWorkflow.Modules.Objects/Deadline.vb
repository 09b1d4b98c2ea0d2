Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Prazo definido por uma atividade a partir de um valor do contexto, gravado em
''' MWDLN_DEADLINE. Uma atividade pode ter vários.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWDLN_DEADLINE")>
Public Class Deadline
    <DMPIdProperty("DLN_N_CODIGO", Nothing, False)> Public Property Id As Integer
    <DMPProperty("DLN_N_ATV_N_CODIGO", Nothing, Nothing, False, False)> Public Property AtividadeId As Integer
    <DMPProperty("DLN_N_PRZ_N_CODIGO", Nothing, Nothing, False, False)> Public Property PrazoId As Integer
    <DMPProperty("DLN_N_OBRIGATORIO", Nothing, Nothing, False, False)> Public Property Obrigatorio As Boolean
    <DMPProperty("DLN_C_VALORDINAMICO", Nothing, Nothing, False, False)> Public Property ValorDinamico As String

    ''' <summary>
    ''' Nome do prazo, preenchido pela tela para exibição; não é gravado.
    ''' </summary>
    Public Property NomePrazo As String

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As Deadline = TryCast(obj, Deadline)
        Return other IsNot Nothing AndAlso other.Id = Id
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function
End Class
