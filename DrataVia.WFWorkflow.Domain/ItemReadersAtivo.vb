' Data access for the reader rows of active workflow items, each row pairing an ItemProcessoId
' with a UserId, through DBContext with caching off. Plain create, read, update and delete
' wrappers sit beside two AddReaders overloads and ClearReaders. The AddReaders overloads make an
' item's stored readers equal a given user list, and ClearReaders removes all of them.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module ItemReadersAtivo

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.ItemReaders
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.ItemReaders)(itemId, Nothing, Nothing, CacheManagement.CacheType.None)
    End Function

    Public Sub Delete(itemId As Integer)
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.ItemReaders)(itemId.ToString, String.Empty, False)
    End Sub

    Public Function List(itemProcessoId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReaders)
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.ItemReaders)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", IListFilter.CompareType.Equals, itemProcessoId, True)), Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.None)
    End Function

    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.ItemReaders) As Integer
        DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.ItemReaders)(itemInfo, Nothing)

        Return itemInfo.Id
    End Function

    Public Sub BulkCreate(items As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemReaders))
        DBContext.BulkInsert(Of DrataVia.WFWorkflow.Objects.ItemReaders)(items)
    End Sub

    Public Sub Update(itemInfo As DrataVia.WFWorkflow.Objects.ItemReaders)
        DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.ItemReaders)(itemInfo, Nothing)
    End Sub

    ''' <summary>
    ''' Diffs the input against the stored rows. A user already stored is struck from newReaders and
    ''' its row kept, a row whose user is absent is deleted, and the remaining users are inserted in
    ''' one bulk call. For example, stored {1,2} with users {2,3} deletes user 1's row and inserts
    ''' user 3. Remove drops only one occurrence, so a user repeated in the input is inserted once
    ''' for each extra copy.
    ''' </summary>
    Friend Sub AddReaders(itemProcessoID As Integer, users As IEnumerable(Of Integer))
        Dim readers = List(itemProcessoID)
        Dim newReaders = users.ToList
        For Each r In readers
            If newReaders.Contains(r.UserId) Then
                newReaders.Remove(r.UserId)
            Else
                Delete(r.Id)
            End If
        Next

        Dim ri As DrataVia.WFWorkflow.Objects.ItemReaders
        Dim newReadersList As New List(Of DrataVia.WFWorkflow.Objects.ItemReaders)
        For j As Integer = 0 To newReaders.Count - 1
            ri = New DrataVia.WFWorkflow.Objects.ItemReaders
            ri.ItemProcessoId = itemProcessoID
            ri.UserId = newReaders(j)
            newReadersList.Add(ri)
        Next
        BulkCreate(newReadersList)
    End Sub

    ''' <summary>
    ''' Uses the same diff as the overload above, but each stale row is removed by its own
    ''' BulkDelete call. A change record with IsItemFinished False and the number of inserted
    ''' readers is added only when a list is supplied and at least one reader is inserted.
    ''' </summary>
    Friend Sub AddReaders(itemProcessoID As Integer, users As IEnumerable(Of Integer), ByRef lstItemReadersModified As List(Of DrataVia.WFWorkflow.Objects.ItemReadersModified))
        Dim readers = List(itemProcessoID)
        Dim newReaders = users.ToList
        For Each r In readers
            If newReaders.Contains(r.UserId) Then
                newReaders.Remove(r.UserId)
            Else
                DBContext.BulkDelete(Of DrataVia.WFWorkflow.Objects.ItemReaders)(New List(Of DrataVia.WFWorkflow.Objects.ItemReaders) From {r})
            End If
        Next

        Dim ri As DrataVia.WFWorkflow.Objects.ItemReaders
        Dim newReadersList As New List(Of DrataVia.WFWorkflow.Objects.ItemReaders)
        For j As Integer = 0 To newReaders.Count - 1
            ri = New DrataVia.WFWorkflow.Objects.ItemReaders
            ri.ItemProcessoId = itemProcessoID
            ri.UserId = newReaders(j)
            newReadersList.Add(ri)
        Next
        If Not lstItemReadersModified Is Nothing AndAlso newReadersList.Count > 0 Then
            lstItemReadersModified.Add(New DrataVia.WFWorkflow.Objects.ItemReadersModified With {.IsItemFinished = False, .ItemProcessoId = itemProcessoID, .ItemUsersCount = newReadersList.Count})
        End If
        BulkCreate(newReadersList)
    End Sub

    ''' <summary>
    ''' Deletes the stored rows one at a time; an item with no readers leaves the table unchanged.
    ''' </summary>
    Friend Sub ClearReaders(itemProcessoId As Integer)
        Dim readers = List(itemProcessoId)
        For Each r In readers
            Delete(r.Id)
        Next
    End Sub


End Module
