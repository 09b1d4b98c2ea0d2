Imports DrataVia.DataMapper

''' <summary>
''' Records which users have read workflow messages. Reads use the MemoryOnly cache, unlike
''' markers, which use SystemCache.
''' </summary>
Public Module MensagemLeitores
#Region " Seleção de lista "

    ''' <summary>
    ''' Lista de Usuários que já leram mensagens em mensagens de workflows
    ''' </summary>
    ''' <param name="userId">UserID do Usuário</param>
    ''' <param name="messageId">OptionalID Da Mensagem</param>
    ''' <returns> Lista de Instâncias de Objects.MensagemLeitores</returns>
    Public Function List(ByVal userId As Integer, ByVal messageId As Integer) As IEnumerable(Of Objects.MensagemLeitores)

        ' Each filter applies only when its ID is above zero. If both are zero, search stays
        ' Nothing and every row is listed.
        Dim search As DMPAttributes.FilterItem = Nothing
        If userId > 0 Then
            search = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("UserId", DataMapper.Expressions.CompareType.Equal, userId))
        End If

        If messageId > 0 Then
            Dim search1 As DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("MessageId", DataMapper.Expressions.CompareType.Equal, messageId))
            If search Is Nothing Then
                search = search1
            Else
                ' When both IDs are given, rows must match UserId and MessageId together.
                search.AndFilter.Add(search1)
            End If
        End If

        Return DataMapper.DBContext.ListItems(Of Objects.MensagemLeitores)(Nothing, search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.MemoryOnly)
    End Function

    ''' <summary>
    ''' Retorna as informações de uma mensagem
    ''' </summary>
    ''' <param name="itemId">ID da mensagem lida</param>
    ''' <returns>MensagemLeitores</returns>
    Public Function GetInfo(ByVal itemId As Integer) As Objects.MensagemLeitores
        Return DataMapper.DBContext.GetItem(Of Objects.MensagemLeitores)(itemId, Nothing, Nothing, Library.CacheManagement.CacheType.MemoryOnly)
    End Function

#End Region

#Region " Salvamento "

    ''' <summary>
    ''' Salva a mensagem marcada como lida
    ''' </summary>
    ''' <param name="itemMensagemLeitores">Mensagem marcada como lida</param>
    Public Sub Update(ParamArray itemMensagemLeitores() As Objects.MensagemLeitores)
        ' A Nothing or empty argument list does nothing.
        If itemMensagemLeitores Is Nothing OrElse itemMensagemLeitores.Count < 1 Then Exit Sub

        For Each itemInfo In itemMensagemLeitores
            ' An Id above zero marks an existing row to update. Zero or less adds a new row.
            ' Each item is saved with its own call.
            If itemInfo.Id > 0 Then
                DataMapper.DBContext.UpdateItem(itemInfo)
            Else
                DataMapper.DBContext.AddItem(itemInfo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exclui as mensagens marcadas como lidas
    ''' </summary>
    ''' <param name="itemMensagemLeitores">Mensagem marcada como lida</param>
    Public Sub Delete(ParamArray itemMensagemLeitores() As Objects.MensagemLeitores)
        If itemMensagemLeitores Is Nothing OrElse itemMensagemLeitores.Count < 1 Then Exit Sub

        For Each itemInfo In itemMensagemLeitores
            DataMapper.DBContext.DeleteItem(itemInfo)
        Next
    End Sub


#End Region

End Module
