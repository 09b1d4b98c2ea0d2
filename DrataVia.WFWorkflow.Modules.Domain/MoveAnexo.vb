' Reads, inserts, updates and deletes MoveAnexo records through the shared DBContext mapper. Each
' record is keyed by an integer.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Modules.Objects

Public Module MoveAnexo

    Public Function GetInfo(ByVal itemId As Integer) As Objects.MoveAnexo
        Return DBContext.GetItem(Of Objects.MoveAnexo)(itemId, Nothing, Nothing, CacheType.Default)
    End Function


    Public Sub Delete(ByVal itemId As Integer)
        DBContext.DeleteItem(Of Objects.MoveAnexo)(itemId.ToString(), String.Empty, False)
    End Sub


    Public Function Create(ByRef ItemInfo As Objects.MoveAnexo) As Integer

        DBContext.AddItem(Of Objects.MoveAnexo)(ItemInfo, Nothing)

        ' The key is read from AtividadeId on the same object after AddItem returns, so the caller
        ' gets whatever value that object holds once the insert completes.
        Return ItemInfo.AtividadeId

    End Function


    Public Sub Update(ItemInfo As Objects.MoveAnexo)

        DBContext.UpdateItem(Of Objects.MoveAnexo)(ItemInfo, Nothing)

    End Sub

End Module
