''' <summary>
''' Binds EtapaItemBase's mapped columns to the WETI_ETAPA_ITEM table.
''' </summary>
<Serializable()>
<DataMapper.DMPAttributes.DMPTableClassAttribute("WFWorkflow", "WETI_ETAPA_ITEM")>
Public Class EtapaItem
    Inherits EtapaItemBase

    Public Sub New()
        MyBase.New
    End Sub

End Class
