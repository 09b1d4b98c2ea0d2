' Service facade for the social message feed. Each member passes the user id and its filters
' unchanged to the domain Social module, which holds all listing, counting, read-marking and reply
' logic. List and CountMessages take the same start date, unread-only, flagged-only and process
' filters, so a page of messages and its counters can be requested with matching arguments.
Imports WFSocial = DrataVia.WFWorkflow.Domain.Social
Imports SocialObjects = DrataVia.WFWorkflow.Objects.Social
Imports wfo = DrataVia.WFWorkflow.Objects


Public Module Social
    ''' <summary>
    ''' parent is optional and is passed on as Nothing when omitted. Paging by page and all
    ''' filtering happen in the domain List.
    ''' </summary>
    Public Function List(ByVal user As Integer, ByVal start As DateTime, ByVal unreadOnly As Boolean, ByVal unreadComments As Boolean, ByVal flaggedOnly As Boolean, ByVal process As Integer?, ByVal page As Integer, Optional ByVal parent As Integer? = Nothing) As IEnumerable(Of SocialObjects.Message)
        Return WFSocial.List(user, start, unreadOnly, unreadComments, flaggedOnly, process, page, parent)
    End Function
    Public Function CountMessages(ByVal user As Integer, ByVal start As DateTime, ByVal unreadOnly As Boolean, ByVal flaggedOnly As Boolean, ByVal process As Integer?) As SocialObjects.MessageCounters
        Return WFSocial.CountMessages(user, start, unreadOnly, flaggedOnly, process)
    End Function
    Friend Function ListProcessesFilter(ByVal user As Integer) As IEnumerable(Of SocialObjects.ProcessFilter)
        Return WFSocial.ListProcessesFilter(user)
    End Function
    ''' <summary>
    ''' ParamArray allows one message or many to be marked read for the user in one call.
    ''' </summary>
    Public Sub MarkRead(ByVal user As Integer, ByVal ParamArray messages() As SocialObjects.Message)
        Call WFSocial.MarkRead(user, messages)
    End Sub
    Public Function GetReaderInfo(ByVal user As Integer, ByVal message As Integer) As wfo.MensagemLeitores
        Return WFSocial.GetReaderInfo(user, message)
    End Function
    Public Sub Reply(ByVal user As Integer, ByVal original As Integer, ByVal message As String)
        WFSocial.Reply(user, original, message)
    End Sub
End Module
