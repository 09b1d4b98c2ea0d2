' Inserts and updates archived-item records through DataMapper. Create returns the Id found on the
' object after insertion.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper

Public Module ItemArquivado

    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.ItemArquivado) As Integer
        DataMapper.AddItem(ItemInfo)
        Return ItemInfo.Id
    End Function
    Public Sub Update(ByVal ItemInfo As DrataVia.WFWorkflow.Objects.ItemArquivado)
        DataMapper.UpdateItem(ItemInfo)
    End Sub

End Module
