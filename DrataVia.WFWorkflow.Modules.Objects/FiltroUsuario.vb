Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Filtro de usuários de uma etapa aplicado por uma atividade, gravado em MWFUS_FILTROUSUARIO.
''' Filtro guarda os itens separados por ";".
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWFUS_FILTROUSUARIO")>
Public Class FiltroUsuario
    <DMPIdProperty("FUS_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("FUS_N_ETA_N_CODIGO", Nothing, Nothing, False, False)> Public Property EtapaId As Integer
    <DMPProperty("FUS_C_FILTRO", Nothing, Nothing, False, False)> Public Property Filtro As String

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As FiltroUsuario = TryCast(obj, FiltroUsuario)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
