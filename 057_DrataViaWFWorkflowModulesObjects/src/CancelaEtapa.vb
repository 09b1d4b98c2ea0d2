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
End Class
