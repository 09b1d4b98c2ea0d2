' Persists Deadline records through DBContext. GetInfo reads one row by id through the session
' cache, and List returns every row whose AtividadeId matches the given value.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module Deadline

    Public Function GetInfo(ByVal itemId As Integer) As Objects.Deadline

        Dim ItemInfo As Objects.Deadline = DBContext.GetItem(Of Objects.Deadline)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo
    End Function

    Public Sub Delete(ByVal itemId As Integer)

        DBContext.DeleteItem(Of Objects.Deadline)(itemId.ToString, String.Empty, False)

    End Sub

    Public Function List(ByVal atividadeId As Integer) As IEnumerable(Of Objects.Deadline)
        ' Passes CacheType.NoCache, unlike GetInfo's session cache, so this listing is not read
        ' from the cache that GetInfo uses.
        Dim result = DBContext.ListItems(Of Objects.Deadline)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("AtividadeId", Nothing, atividadeId, True)), Nothing, 0, 0, Nothing, True, CacheType.NoCache)
        Return result
    End Function

    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.Deadline) As Integer
        DBContext.AddItem(Of Objects.Deadline)(ItemInfo)

        ' Returns Id, while the sibling modules return AtividadeId. List filters by AtividadeId
        ' and returns a collection, so that field is not treated as a single-row key here.
        Return ItemInfo.Id
    End Function

    Public Sub Update(ByVal ItemInfo As Objects.Deadline)
        DBContext.UpdateItem(Of Objects.Deadline)(ItemInfo)
    End Sub

End Module
