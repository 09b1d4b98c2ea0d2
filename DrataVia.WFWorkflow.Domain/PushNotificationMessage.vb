' Stores and queries push notification messages through DBContext: create, read, update and delete
' by Id, pick the next message due for sending, and list messages by step item, by device Id, or
' by device Id plus message text. The three filtered List overloads return Nothing rather than an
' empty sequence when nothing matches, so callers must test for Nothing before enumerating.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library



Public Module PushNotificationMessage

    ''' <summary>
    ''' Takes the item ByRef and reads its Id after AddItem, so whatever key AddItem leaves on the
    ''' item is what the caller gets back.
    ''' </summary>
    Public Function Create(ByRef item As DrataVia.WFWorkflow.Objects.PushNotificationMessage) As Integer
        DBContext.AddItem(item)
        Return item.Id
    End Function

    Public Function GetInfo(id As Integer) As DrataVia.WFWorkflow.Objects.PushNotificationMessage
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)(id)
    End Function

    Public Sub Update(item As DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        DBContext.UpdateItem(item)
    End Sub

    Public Sub Delete(item As DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        Delete(item.Id)
    End Sub

    ''' <summary>
    ''' Both shorter Delete overloads funnel into the three-argument form, and this one passes an
    ''' empty session id.
    ''' </summary>
    Public Sub Delete(id As Integer)
        Delete(id, String.Empty)
    End Sub

    Public Sub Delete(id As Integer, sessionId As String)
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)(id.ToString, sessionId, False)
    End Sub

    ''' <summary>
    ''' A message is due when it has never been sent or its SendDate is more than three minutes old.
    ''' For example, a message sent at 10:00 is skipped at 10:02 and picked again at 10:04.
    ''' Candidates are ordered by Id, then CountRetry, and the first is returned, or Nothing if none
    ''' is due.
    ''' </summary>
    Public Function GetNext() As DrataVia.WFWorkflow.Objects.PushNotificationMessage
        Return (From l In DBContext.ListAllItems(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)() Where l.SendDate Is Nothing OrElse l.SendDate < Date.Now.AddMinutes(-3) Order By l.Id, l.CountRetry Select l).FirstOrDefault
    End Function

    Public Function List() As IEnumerable(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        Return DBContext.ListAllItems(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)
    End Function

    Public Function List(etapaItemId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        Dim lstFields As New List(Of String)
        lstFields.Add("StepItem.Id")

        Dim filtro As FilterItem = Nothing
        filtro = Filter.CreateFilter(Expressions.CreateFilter("StepItem.Id", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, etapaItemId))

        ' The filter's field path is also passed as the field list, sort and the other argument
        ' are Nothing, and both paging values are 0.
        Dim mensagens = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)(Nothing, filtro, Nothing, 0, 0, lstFields)
        ' An empty result becomes Nothing, not an empty sequence.
        If mensagens Is Nothing OrElse Not mensagens.Any Then
            Return Nothing
        Else
            Return mensagens
        End If
    End Function

    Public Function List(mobileId As String) As IEnumerable(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        Dim lstFields As New List(Of String)
        lstFields.Add("UserMobile.DeviceId")

        Dim filtro As FilterItem = Nothing
        ' Equals: only a DeviceId identical to mobileId matches.
        filtro = Filter.CreateFilter(Expressions.CreateFilter("UserMobile.DeviceId", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, mobileId))

        Dim mensagens = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)(Nothing, filtro, Nothing, 0, 0, lstFields)
        If mensagens Is Nothing OrElse Not mensagens.Any Then
            Return Nothing
        Else
            Return mensagens
        End If
    End Function

    Public Function List(mobileId As String, message As String) As IEnumerable(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)
        Dim lstFields As New List(Of String)
        lstFields.Add("UserMobile.DeviceId")

        Dim filtro As FilterItem = Nothing
        filtro = Filter.CreateFilter(Expressions.CreateFilter("UserMobile.DeviceId", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, mobileId))
        ' Both conditions must hold, and the message text is matched as a substring.
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Message", DMPAttributes.Interfaces.IListFilter.CompareType.Contains, message)))
        Dim mensagens = DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.PushNotificationMessage)(Nothing, filtro, Nothing, 0, 0, lstFields)
        If mensagens Is Nothing OrElse Not mensagens.Any Then
            Return Nothing
        Else
            Return mensagens
        End If
    End Function


End Module
