' Reads and writes DownloadFile records through DBContext by integer id. Single reads go through
' CacheType.SessionCache, and writes call DBContext without a cache argument.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module DownloadFile


    Public Function GetInfo(ByVal itemId As Integer) As Objects.DownloadFile

        Dim ItemInfo As Objects.DownloadFile = DBContext.GetItem(Of Objects.DownloadFile)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal itemId As Integer)

        DBContext.DeleteItem(Of Objects.DownloadFile)(itemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.DownloadFile) As Integer
        DBContext.AddItem(Of Objects.DownloadFile)(ItemInfo)

        ' Reports the record's AtividadeId as read from ItemInfo after AddItem, rather than an
        ' independent row id.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.DownloadFile)

        DBContext.UpdateItem(Of Objects.DownloadFile)(ItemInfo)

    End Sub

End Module
