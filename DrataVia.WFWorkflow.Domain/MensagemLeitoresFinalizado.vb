' Reads and writes records of readers of a finished message, with every call using the memory-only
' cache. List always filters by user and adds a message filter only when one is given. Save lets
' the caller choose between update and insert, while Update chooses per item from its Id, and
' Delete removes each item given.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module MensagemLeitoresFinalizado

#Region " Seleção de lista "

    ''' <summary>
    ''' Lista de Usuários que já leram mensagem da instância informada
    ''' </summary>
    ''' <param name="userId">ID do usuário</param>
    Public Function List(ByVal userId As Integer, ByVal messageId As Integer) As IEnumerable(Of Objects.MensagemLeitoresFinalizado)

        Dim search As DMPAttributes.FilterItem = Nothing
        ' The user filter is always applied, so a userId of 0 matches only rows whose UserId is 0.
        search = Filter.CreateFilter(Expressions.CreateFilter("UserId", Expressions.CompareType.Equal, userId))
        ' A messageId of 0 or less returns all of the user's records.
        If messageId > 0 Then
            search.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("MessageId", Expressions.CompareType.Equal, messageId)))
        End If

        Return DBContext.ListItems(Of Objects.MensagemLeitoresFinalizado)(Nothing, search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.MemoryOnly)
    End Function

    ''' <summary>
    ''' Retorna as informações de uma mensagem
    ''' </summary>
    ''' <param name="itemId">ID da mensagem lida</param>
    ''' <returns>MensagemLeitores</returns>
    Public Function GetInfo(ByVal itemId As Integer) As Objects.MensagemLeitoresFinalizado
        Return DBContext.GetItem(Of Objects.MensagemLeitoresFinalizado)(itemId, Nothing, Nothing, Library.CacheManagement.CacheType.MemoryOnly)
    End Function

#End Region

#Region " Salvamento "

    ''' <summary>
    ''' Salva a mensagem marcada como lida
    ''' </summary>
    ''' <param name="itemMensagemLeitoresFinal">Mensagem marcada como lida</param>
    Public Function Save(ByVal itemMensagemLeitoresFinal As Objects.MensagemLeitoresFinalizado, ByVal isUpdating As Boolean) As Boolean

        ' No Id check is made here; the caller's flag alone decides, and the function returns True
        ' on both paths.
        If isUpdating Then
            DBContext.UpdateItem(itemMensagemLeitoresFinal)
        Else
            DBContext.AddItem(itemMensagemLeitoresFinal)
        End If

        Return True
    End Function


    Public Sub Update(ParamArray itemMensagemLeitores() As Objects.MensagemLeitoresFinalizado)
        ' Calling with no arguments passes an empty array, which exits here without any write.
        If itemMensagemLeitores Is Nothing OrElse itemMensagemLeitores.Count < 1 Then Exit Sub

        For Each itemInfo In itemMensagemLeitores
            ' An item with Id 7 is updated, while one with Id 0 is inserted as new.
            If itemInfo.Id > 0 Then
                DBContext.UpdateItem(itemInfo)
            Else
                DBContext.AddItem(itemInfo)
            End If
        Next
    End Sub

    Public Sub Delete(ParamArray itemMensagemLeitores() As Objects.MensagemLeitoresFinalizado)
        If itemMensagemLeitores Is Nothing OrElse itemMensagemLeitores.Count < 1 Then Exit Sub

        For Each itemInfo In itemMensagemLeitores
            ' Items are deleted one call at a time, in the order given.
            DBContext.DeleteItem(itemInfo)
        Next
    End Sub
#End Region

End Module
