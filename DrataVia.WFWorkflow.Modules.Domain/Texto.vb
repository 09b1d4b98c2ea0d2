Public Module Texto
    Public Function GetInfo(ByVal itemId As Integer) As Objects.Texto
        ' Reads the item by id through DBContext, requesting application-level caching.
        Return DataMapper.DBContext.GetItem(Of Objects.Texto)(itemId, Nothing, Nothing, Library.CacheManagement.CacheType.Application)
    End Function

    Public Sub Delete(ByVal itemId As Integer)
        ' The id is passed to DeleteItem as its string form.
        DataMapper.DBContext.DeleteItem(Of Objects.Texto)(itemId.ToString(), String.Empty, False)
    End Sub

    Public Function Create(ByRef ItemInfo As Objects.Texto) As Integer
        DataMapper.DBContext.AddItem(Of Objects.Texto)(ItemInfo, Nothing)
        ' The result is the AtividadeId held by the passed object after AddItem runs, not a value
        ' returned by AddItem itself.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.Texto)
        DataMapper.DBContext.UpdateItem(Of Objects.Texto)(ItemInfo, Nothing)
    End Sub

End Module
