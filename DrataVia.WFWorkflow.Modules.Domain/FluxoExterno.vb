' Reads and writes FluxoExterno records through DBContext by integer id. Single reads pass
' CacheType.SessionCache, while writes call DBContext directly.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module FluxoExterno

    Public Function GetInfo(ByVal ItemId As Integer) As Objects.FluxoExterno

        Dim ItemInfo As Objects.FluxoExterno = DBContext.GetItem(Of Objects.FluxoExterno)(ItemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal ItemId As Integer)

        DBContext.DeleteItem(Of Objects.FluxoExterno)(ItemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.FluxoExterno) As Integer
        DBContext.AddItem(Of Objects.FluxoExterno)(ItemInfo)

        ' Yields the AtividadeId read from ItemInfo after AddItem, not a separately generated row
        ' id.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.FluxoExterno)

        DBContext.UpdateItem(Of Objects.FluxoExterno)(ItemInfo)

    End Sub
End Module
