' Reads, saves and deletes workflow messages through DBContext. A message replies to another
' through ParentId and names its readers in pipe-delimited Recipient and CarbonCopy strings. List
' queries with a DataMapper filter and, when given a user id, keeps only the rows CanRead admits.
' Delete runs UserCanDelete first, removes replies depth-first before their parent, and logs each
' removal as a monitoring event.
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module Mensagens

    ''' <summary>
    ''' ItemProcessId is always filtered, and the other arguments choose one extra clause. With
    ''' mainMessageId 0, takeAllMessages False adds ParentId = 0 (top-level messages only) and True
    ''' adds nothing. With mainMessageId 5, False adds Id = 5, while True adds ParentId = 5 as an
    ''' AND clause plus Id = 5 as an OR clause.
    ''' </summary>
    Public Function List(userId As Integer, itemProcessId As Integer, Optional takeAllMessages As Boolean = False, Optional mainMessageId As Integer = 0) As IEnumerable(Of Objects.Mensagens)
        Dim filtro As DataMapper.DMPAttributes.FilterItem = Nothing
        filtro = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemProcessId", 0, itemProcessId))

        If mainMessageId > 0 Then
            If takeAllMessages Then
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, mainMessageId)))
                filtro.OrFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Id", 0, mainMessageId)))
            Else
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Id", 0, mainMessageId)))
            End If
        Else
            If Not takeAllMessages Then
                filtro.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, mainMessageId)))
            End If
        End If

        Dim result As IEnumerable(Of Objects.Mensagens) = DBContext.ListItems(Of Objects.Mensagens)(Nothing, filtro)
        ' userId is tested as a Boolean, so any nonzero value turns on per-user filtering and 0
        ' returns the query result unchanged.
        If userId Then
            Dim filteredResult As New List(Of Objects.Mensagens)
            Dim userInfo As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)
            If result IsNot Nothing AndAlso result.Count > 0 Then
                For Each msg As Objects.Mensagens In result
                    If CanRead(msg, userInfo.Id, userInfo.Email) Then
                        filteredResult.Add(msg)
                    End If
                Next
            End If

            Return filteredResult
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Entries are wrapped in pipes, so user 7 matches the token "|7|" but not "|17|" or "|71|".
    ''' The sender may read, and so may any user matched by id or e-mail in either list.
    ''' </summary>
    Private Function CanRead(messageInfo As Objects.Mensagens, userId As Integer, userEmail As String) As Boolean
        If messageInfo.SenderId = userId OrElse messageInfo.Recipient.Contains(String.Format("|{0}|", userId)) OrElse messageInfo.CarbonCopy.Contains(String.Format("|{0}|", userId)) _
                    OrElse messageInfo.Recipient.Contains(String.Format("|{0}|", userEmail)) OrElse messageInfo.CarbonCopy.Contains(String.Format("|{0}|", userEmail)) Then
            Return True
        ElseIf messageInfo.CarbonCopy = "|" AndAlso messageInfo.Recipient = "|" Then
            ' Support older version where recipient was string.empty
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetInfo(messageId As Integer) As Objects.Mensagens
        Return DBContext.GetItem(Of Objects.Mensagens)(messageId)
    End Function

    ''' <summary>
    ''' A ProcessId below 1 is copied from the linked item process when ItemProcessId is positive,
    ''' and ByRef lets the caller see that change. An Id above zero selects an update, otherwise an
    ''' insert, and the Id the object then holds is returned.
    ''' </summary>
    Public Function Save(ByRef itemMensagem As Objects.Mensagens) As Integer
        If itemMensagem.ProcessId < 1 Then
            If itemMensagem.ItemProcessId.HasValue AndAlso itemMensagem.ItemProcessId.Value > 0 Then
                Dim itemProcesso As IWItemProcesso = ItemProcess.GetInfo(itemMensagem.ItemProcessId.Value)
                itemMensagem.ProcessId = itemProcesso.ProcessoId
            End If
        End If

        If itemMensagem.Id > 0 Then
            DBContext.UpdateItem(itemMensagem, Nothing)
        Else
            DBContext.AddItem(Of Objects.Mensagens)(itemMensagem)
        End If

        Return itemMensagem.Id
    End Function

    Friend Sub Delete(id As Integer, Optional pageid As Integer = 0)
        Delete(GetInfo(id), pageid)
    End Sub

    ''' <summary>
    ''' A Nothing message is ignored. The current user is read up front so the log entry and both
    ''' exceptions can name them.
    ''' </summary>
    Private Sub Delete(msg As Objects.Mensagens, Optional pageid As Integer = 0)
        If msg IsNot Nothing Then
            Dim currentUser As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
            If UserCanDelete(msg, pageid) Then
                ' Replies go first, each through its own permission check, so no reply is left
                ' under a removed parent. Since authors pass only when a message has no replies,
                ' this path serves process managers and page editors.
                Dim replies = ListReplies(msg.Id)
                If replies IsNot Nothing AndAlso replies.Any Then
                    For Each r In replies
                        Delete(r, pageid)
                    Next
                End If

                DataMapper.DBContext.DeleteItem(msg)
                Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Social", $"Message {msg.Id} removed by user '{currentUser.FullName}' [{currentUser.Id}] on page {pageid}. Message was: '{msg.Message}'", Monitoring.EventCodes.Social_Message_RemovedByUser)
            Else
                ' A refusal always throws. Messages tied to an item process get their own wording
                ' because no role may delete them.
                If msg.ItemProcessId > 0 Then
                    Throw New ApplicationException($"Removing messages associated with an item process is not allowed. User '{currentUser.FullName}' [{currentUser.Id}] tried to remove the message [{msg.Id}] from the process item {msg.ItemProcessId} in process {msg.ProcessId}. Message was: '{msg.Message}'")
                Else
                    Throw New ApplicationException($"The current user '{currentUser.FullName}' [{currentUser.Id}] is not allowed to delete this message [{msg.Id}]. Only the message author, process managers and page editors can delete messages. Message authors can only delete unanswered messages. Message was: '{msg.Message}'.")
                End If
            End If
        End If
    End Sub

    Friend Function UserCanDelete(message As Integer, Optional pageid As Integer = 0) As Boolean
        Return UserCanDelete(GetInfo(message), pageid)
    End Function

    ''' <summary>
    ''' Nothing and any message tied to an item process are refused before the user is looked at.
    ''' Without an authenticated user (Id above zero) it throws instead of returning False.
    ''' Otherwise managers of the message's process pass, then editors of the page when pageid is
    ''' positive, then the sender, but only while CountReplies is 0.
    ''' </summary>
    Private Function UserCanDelete(msg As Objects.Mensagens, Optional pageid As Integer = 0) As Boolean
        If msg IsNot Nothing Then
            If msg.ItemProcessId > 0 Then
                Return False
            End If

            Dim currentUser = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
            Dim process As DrataVia.WFWorkflow.Objects.Processo
            Dim myPage As DrataVia.ValdaRex.ValueObjects.PortalPage

            If currentUser?.Id > 0 Then
                process = Processo.GetInfo(msg.ProcessId)

                ' Process managers can delete
                If process IsNot Nothing AndAlso DrataVia.AccessManagement.Security.IsInRoles(process.Gestores) Then
                    Return True
                End If

                ' Also page editors can delete
                If pageid > 0 Then
                    myPage = DrataVia.ValdaRex.Management.PortalPage.GetInfo(pageid)
                    If myPage IsNot Nothing AndAlso DrataVia.AccessManagement.Security.IsInRoles(myPage.Editors) Then
                        Return True
                    End If
                End If

                ' Message authors can only delete their own messages if there is no replies
                If msg.SenderId <> currentUser.Id Then
                    Return False
                Else
                    Return CountReplies(msg.Id) = 0
                End If
            Else
                Throw New ApplicationException($"Only authenticates users are allowed to remove messages. Message id = {msg?.Id}, Page id = {pageid}")
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Counts direct replies only, not their descendants.
    ''' </summary>
    Private Function CountReplies(message As Integer) As Integer
        Return DataMapper.DBContext.CountItems(Of Objects.Mensagens)(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, message)), True)
    End Function

    ''' <summary>
    ''' Returns direct replies only; Delete recurses to reach deeper levels.
    ''' </summary>
    Private Function ListReplies(message As Integer) As IEnumerable(Of Objects.Mensagens)
        Dim filtro As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ParentId", 0, message))
        Dim result As IEnumerable(Of Objects.Mensagens) = DBContext.ListItems(Of Objects.Mensagens)(Nothing, filtro)
        Return result
    End Function

End Module
