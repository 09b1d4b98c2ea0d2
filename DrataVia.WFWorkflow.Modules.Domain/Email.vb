' Persists Email records through DBContext by integer id. Unlike the neighbouring modules, GetInfo
' passes CacheType.NoCache, so reads do not go through the session cache.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module Email

    Public Function GetInfo(ByVal itemId As Integer) As Objects.Email

        Dim ItemInfo As Objects.Email = DBContext.GetItem(Of Objects.Email)(itemId, Nothing, Nothing, CacheType.NoCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal itemId As Integer)

        DBContext.DeleteItem(Of Objects.Email)(itemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.Email) As Integer
        DBContext.AddItem(Of Objects.Email)(ItemInfo)

        ' Returns the AtividadeId read from ItemInfo after AddItem.
        Return ItemInfo.AtividadeId
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.Email)

        DBContext.UpdateItem(Of Objects.Email)(ItemInfo)

    End Sub
End Module
