Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Etapa cancelada por uma atividade (-1 para todas), gravada em MWCET_CANCELAETAPA. A
''' configuração nova fica na própria atividade; este registro só é lido para compatibilidade.
''' </summary>
<Serializable()>
<DMPTableClass("WFWorkflow", "MWCET_CANCELAETAPA")>
Public Class CancelaEtapa
    <DMPIdProperty("CET_N_ATV_N_CODIGO", Nothing, True)> Public Property AtividadeId As Integer
    <DMPProperty("CET_N_ETA_N_CODIGO", Nothing, Nothing, False, False)> Public Property EtapaId As Integer

    ''' <summary>
    ''' Equality uses the key only: the DataMapper takes an item it reads back with the same key for
    ''' the one being saved.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As CancelaEtapa = TryCast(obj, CancelaEtapa)
        Return other IsNot Nothing AndAlso other.AtividadeId = AtividadeId
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return AtividadeId
    End Function
End Class
