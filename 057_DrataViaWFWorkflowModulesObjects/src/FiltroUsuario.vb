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
End Class
