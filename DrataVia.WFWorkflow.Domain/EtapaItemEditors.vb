' Data-access wrapper for the editor records of a step item. Each method passes straight to
' DBContext to get, add, update, delete or list records by step item. UpdateUser builds on List
' and Update to move an editor record from one user to another inside one step item. It leaves the
' record untouched when the target user is already an editor there.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects


Public Module EtapaItemEditors

    Public Function GetInfo(itemId As Integer) As WFWorkflow.Objects.EtapaItemEditors

        Return DBContext.GetItem(Of WFWorkflow.Objects.EtapaItemEditors)(itemId)

    End Function

    Public Sub Delete(ItemId As Integer)

        DBContext.DeleteItem(Of WFWorkflow.Objects.EtapaItemEditors)(ItemId.ToString(), String.Empty, False)

    End Sub

    Public Function Create(ByRef ItemInfo As WFWorkflow.Objects.EtapaItemEditors) As Integer

        DBContext.AddItem(Of WFWorkflow.Objects.EtapaItemEditors)(ItemInfo)

        ' Returns whatever Id holds on ItemInfo once AddItem has run.
        Return ItemInfo.Id

    End Function

    Public Sub Update(ItemInfo As WFWorkflow.Objects.EtapaItemEditors)

        DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaItemEditors)(ItemInfo)

    End Sub

    Public Function List(etapaItemId As Integer) As IEnumerable(Of WFWorkflow.Objects.EtapaItemEditors)

        ' Filters on the nested EtapaItem.Id path, so only editors of the given step item come
        ' back.
        Dim f = Filter.CreateFilter(Expressions.CreateFilter("EtapaItem.Id", IListFilter.CompareType.Equals, etapaItemId))

        Return DBContext.ListItems(Of WFWorkflow.Objects.EtapaItemEditors)(ListFilter:=f)

    End Function

    ''' <summary>
    ''' EtapaItemEditors can't be deleted.
    ''' This method reassign the editor records from one user to another, so the old user can be deleted from AM Module.
    ''' </summary>
    Public Sub UpdateUser(etapaItemId As Integer, fromUser As Integer, toUser As Integer)

        Dim idUserFrom As Integer = fromUser
        Dim idUserTo As Integer = toUser
        ' A zero for either user makes the call do nothing.
        If idUserFrom <> 0 AndAlso idUserTo <> 0 Then
            ' If the target user already has a record on this item, nothing is reassigned, so the
            ' item never holds two records for that user.
            If List(etapaItemId).Where(Function(i) i.UserId = idUserTo).Select(Function(i) i).Any Then

                'if new user of the item is the same user to reassign operation
                Exit Sub
            Else
                ' Only the first record of the old user is moved: two records for user 5 leave one
                ' still pointing at 5.
                Dim oldUsher As WFWorkflow.Objects.EtapaItemEditors = List(etapaItemId).Where(Function(i) i.UserId = idUserFrom).Select(Function(i) i).FirstOrDefault()

                If oldUsher IsNot Nothing Then
                    oldUsher.UserId = idUserTo
                    Update(oldUsher)
                End If
            End If
        End If

    End Sub

End Module
