''' <summary>
''' Stores and reconciles reader records, each pairing an ItemProcessoId with a UserId, through the
''' DBContext data mapper. GetInfo, Delete, Create, BulkCreate and Update pass straight through to
''' DBContext. AddReaders loads the stored readers for one process with List and deletes those not
''' in the wanted user set. It then inserts the remaining users in one BulkCreate call and can
''' report how many were added. ClearReaders loads the same list and deletes every record one at a
''' time.
''' </summary>
Public Module ItemReadersFinalizado
    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.ItemReadersFinalizado
        ' Only the id is given; both extra GetItem arguments are passed as Nothing.
        Return DrataVia.DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(itemId, Nothing, Nothing)
    End Function
    Public Sub Delete(itemId As Integer)
        ' DeleteItem takes the id as a string, with an empty second argument.
        DrataVia.DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(itemId.ToString, String.Empty)
    End Sub

    Public Function List(itemProcessoId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        Dim lista As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        Dim filtro As DrataVia.DataMapper.DMPAttributes.FilterItem
        ' A single equality filter on ItemProcessoId, so every reader of that process is returned
        ' whatever its user.
        filtro = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("ItemProcessoId", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemProcessoId))

        lista = DrataVia.DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(Nothing, filtro, Nothing)

        Return lista

    End Function
    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemReadersFinalizado) As Integer
        DrataVia.DataMapper.DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(itemInfo)
        ' itemInfo is ByRef, and the returned Id is read from it after AddItem, so it is the value
        ' AddItem leaves on the object.
        Return itemInfo.Id
    End Function

    Public Sub BulkCreate(items As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado))
        DrataVia.DataMapper.DBContext.BulkInsert(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(items)
    End Sub

    Public Sub Update(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        DrataVia.DataMapper.DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(itemInfo)
    End Sub

    Friend Sub AddReaders(itemProcessoId As Integer, users As IEnumerable(Of Integer))
        ' Passing Nothing means no ItemReadersModified entry is recorded.
        AddReaders(itemProcessoId, users, Nothing)
    End Sub

    Friend Sub AddReaders(itemProcessoId As Integer, users As IEnumerable(Of Integer), ByRef lstItemReadersModified As List(Of DrataVia.WFWorkflow.Objects.ItemReadersModified))
        Dim lista As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        Dim item As DrataVia.WFWorkflow.Objects.ItemReadersFinalizado
        Dim usersId As List(Of Integer)

        lista = List(itemProcessoId)

        ' ToList makes a working copy, so removals below do not touch the caller's sequence; a
        ' Nothing users argument makes ToList throw.
        usersId = users.ToList

        ' Example: stored users 5 and 7, wanted 7 and 9: 7 is removed from usersId and kept, 5 is
        ' deleted, and 9 is left to be inserted. Remove drops one occurrence only, so an id given
        ' twice leaves one copy to insert.
        For Each item In lista
            If usersId.Contains(item.UserId) Then
                usersId.Remove(item.UserId)
            Else
                ' Each unwanted record is deleted by its own one-element BulkDelete call.
                DrataVia.DataMapper.DBContext.BulkDelete(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)(New List(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado) From {item})
            End If
        Next

        Dim newReaders As New List(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        For ii As Integer = 0 To usersId.Count - 1
            item = New DrataVia.WFWorkflow.Objects.ItemReadersFinalizado
            item.ItemProcessoId = itemProcessoId
            item.UserId = usersId(ii)
            newReaders.Add(item)
        Next
        ' An entry is added only when the caller passed a list and at least one reader is new, so
        ' pure deletions are not reported; IsItemFinished is always True here.
        If lstItemReadersModified IsNot Nothing Then
            If newReaders.Count > 0 Then
                lstItemReadersModified.Add(New DrataVia.WFWorkflow.Objects.ItemReadersModified() With {.IsItemFinished = True, .ItemProcessoId = itemProcessoId, .ItemUsersCount = newReaders.Count})
            End If
        End If
        ' Called even when newReaders is empty.
        BulkCreate(newReaders)

    End Sub
    Friend Sub ClearReaders(itemProcessoId As Integer)
        Dim lista As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReadersFinalizado)
        lista = List(itemProcessoId)
        For Each item In lista
            ' Records are deleted one by one by Id, not with a bulk call.
            Delete(item.Id)
        Next
    End Sub
End Module
