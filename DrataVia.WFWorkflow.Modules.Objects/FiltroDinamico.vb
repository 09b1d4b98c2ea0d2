Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Filtro de campos de uma etapa aplicado por uma atividade, gravado em MWFDI_FILTRODINAMICO.
''' Filtro guarda os campos separados por ";"; Tipo é "EXEC" ou "MGMNT".
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWFDI_FILTRODINAMICO")>
Public Class FiltroDinamico
    <DMPIdProperty("FDI_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("FDI_N_ETA_N_CODIGO", Nothing, Nothing, False, False)> Public Property EtapaId As Integer
    <DMPProperty("FDI_C_FILTRO", Nothing, Nothing, False, False)> Public Property Filtro As String
    <DMPProperty("FDI_N_SUBSTITUIFILTRO", Nothing, Nothing, False, False)> Public Property SubstituiFiltro As Boolean
    <DMPProperty("FDI_C_TIPO", Nothing, Nothing, False, False)> Public Property Tipo As String

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As FiltroDinamico = TryCast(obj, FiltroDinamico)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
