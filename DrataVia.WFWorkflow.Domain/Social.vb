''' <summary>
''' Builds the social layer on top of message records: replies, per-user read tracking, and paged,
''' counted message listings served by stored procedures. Reply saves a new message that inherits
''' its original's addressing and marks it read for its author. Read state lives in MensagemLeitores
''' rows, one per user and message. GetReaderInfo returns an existing row or an unsaved new one, and
''' the MarkRead overloads collect rows still unread and hand them to the MensagemLeitores overload,
''' which inserts or updates them in bulk.
''' </summary>
Module Social

    ''' <summary>
    ''' Does nothing if the original is not found. Recipients, copies, subject, step and process
    ''' links are copied so the reply reaches the same people, and MarkRead then records that the
    ''' author has read it.
    ''' </summary>
    Public Sub Reply(user As Integer, original As Integer, message As String)
        Dim info As Objects.Mensagens = Mensagens.GetInfo(original)
        If info IsNot Nothing Then
            Dim reply As New Objects.Mensagens With {
                .CarbonCopy = info.CarbonCopy,
                .DateCreated = Now,
                .ItemProcessId = info.ItemProcessId,
                .Message = message,
                .ParentId = original,
                .ProcessId = info.ProcessId,
                .SenderId = user,
                .SenderStep = info.SenderStep,
                .Subject = info.Subject,
                .Recipient = info.Recipient
            }
            Mensagens.Save(reply)
            MarkRead(user, reply)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the message does not exist. A newly built reader is not saved and is
    ''' not given an Id, which is how MarkRead later decides to insert it. IsRecipient is True for
    ''' user 7 when Recipient contains "|7|"; carbon copies are not counted.
    ''' </summary>
    Public Function GetReaderInfo(user As Integer, message As Integer) As Objects.MensagemLeitores
        Dim result As Objects.MensagemLeitores = Nothing

        Dim info As Objects.Mensagens = Mensagens.GetInfo(message)
        If info IsNot Nothing Then
            result = MensagemLeitores.List(user, message).FirstOrDefault
            If result Is Nothing Then
                result = New Objects.MensagemLeitores With {
                    .MessageId = message,
                    .UserId = user,
                    .IsRecipient = info.Recipient.Contains(String.Format("|{0}|", user))
                }
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Skips messages the view already reports as read, and reader rows already read, so only
    ''' changed rows reach the final MarkRead overload.
    ''' </summary>
    Public Sub MarkRead(user As Integer, ParamArray messages() As Objects.Social.Message)
        If user > 0 Then
            If messages IsNot Nothing AndAlso messages.Length > 0 Then
                Dim toUpdate As New List(Of Objects.MensagemLeitores)
                For Each message In messages
                    If Not message.Read Then
                        Dim reader = GetReaderInfo(user, message.Id)
                        If reader IsNot Nothing AndAlso Not reader.Read Then
                            toUpdate.Add(reader)
                            reader.Read = True
                        End If
                    End If
                Next
                If toUpdate.Any Then
                    MarkRead(toUpdate.ToArray)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Used by Reply. Unlike the public overload it has no view-level Read flag to check, so it
    ''' relies only on the reader row.
    ''' </summary>
    Private Sub MarkRead(user As Integer, ParamArray messages() As Objects.Mensagens)
        If user > 0 Then
            If messages IsNot Nothing AndAlso messages.Length > 0 Then
                Dim toUpdate As New List(Of Objects.MensagemLeitores)
                For Each message In messages
                    Dim reader = GetReaderInfo(user, message.Id)
                    If reader IsNot Nothing AndAlso Not reader.Read Then
                        toUpdate.Add(reader)
                    End If
                Next
                If toUpdate.Any Then
                    MarkRead(toUpdate.ToArray)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets Read on every row, then splits by Id: rows with an Id above zero are bulk-updated and
    ''' the rest are bulk-inserted.
    ''' </summary>
    Private Sub MarkRead(ParamArray messages() As Objects.MensagemLeitores)
        If messages IsNot Nothing AndAlso messages.Length > 0 Then
            Dim toInsert As New List(Of Objects.MensagemLeitores)
            Dim toUpdate As New List(Of Objects.MensagemLeitores)
            For Each reader In messages
                reader.Read = True
                If reader.Id > 0 Then
                    toUpdate.Add(reader)
                Else
                    toInsert.Add(reader)
                End If
            Next

            If toInsert.Any Then
                DataMapper.DBContext.BulkInsert(Of Objects.MensagemLeitores)(toInsert.ToArray)
            End If

            If toUpdate.Any Then
                DataMapper.DBContext.BulkUpdate(Of Objects.MensagemLeitores)(toUpdate.ToArray)
            End If
        End If
    End Sub

    Public Function CountMessages(user As Integer, start As DateTime, unreadOnly As Boolean, flaggedOnly As Boolean, process As Integer?) As Objects.Social.MessageCounters
        ' A default DateTime start returns empty counters without calling the procedure.
        If start = Nothing Then
            Return New Objects.Social.MessageCounters
        Else
            Return DataMapper.DBContext.ListProcedure(Of Objects.Social.MessageCounters)(New Dictionary(Of String, Object) From {
                {"@USER", user},
                {"@START", start},
                {"@UNREAD", unreadOnly},
                {"@FLAGGED", flaggedOnly},
                {"@PROCESS", process}
            }).FirstOrDefault
        End If
    End Function

    Public Function List(user As Integer, start As DateTime, unreadOnly As Boolean, unreadComments As Boolean, flaggedOnly As Boolean, process As Integer?, page As Integer, Optional parent As Integer? = Nothing) As IEnumerable(Of Objects.Social.Message)
        ' A missing process or parent is sent as 0 instead of a null parameter value.
        If Not process.HasValue Then process = 0
        If Not parent.HasValue Then parent = 0
        Return DataMapper.DBContext.ListProcedure(Of Objects.Social.Message)(New Dictionary(Of String, Object) From {
                {"@USER", user},
                {"@START", start},
                {"@UNREAD", unreadOnly},
                {"@UNREAD_COMMENTS", unreadComments},
                {"@FLAGGED", flaggedOnly},
                {"@PROCESS", process},
                {"@PAGE", page},
                {"@PARENT", parent}
            })
    End Function

    Friend Function ListProcessesFilter(user As Integer) As IEnumerable(Of Objects.Social.ProcessFilter)
        Return DataMapper.DBContext.ListProcedure(Of Objects.Social.ProcessFilter)(New Dictionary(Of String, Object) From {
                {"@USER", user}
            })
    End Function

End Module
