' Code-behind for a user control that shows the message threads of a workflow item and lets users
' start threads, reply, pick To and CC recipients and mark messages as read. On the first request
' Page_Load binds the thread headers and the localized captions. Each header row then binds its
' own messages and unread count, and the autocomplete boxes are filled at most once per request
' from the item's users. The chosen To and CC values live in AddedRecipients and
' AddedCarbonCopies, which survive postbacks through the custom view-state object. Sending saves a
' message with pipe-delimited recipients, writes a reader row for each numeric user id, emails
' everyone and rebinds the threads.
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Objects.Interfaces
Imports Telerik.Web.UI
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Linq
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem

Partial Public Class Mensagens
    Inherits LorvavexComponentFactory
    Implements System.Web.UI.ICallbackEventHandler

#Region "ViewState"

    ''' <summary>
    ''' Serializable container that carries the base control state plus this control's own fields
    ''' across postbacks. SaveViewState fills it and LoadViewState reads it back.
    ''' </summary>
    <Serializable>
    Public Class MensagensViewState
        Public Property BaseState As Object
        ''' <summary>
        ''' The lists are stored as arrays here and turned back into List(Of String) on load.
        ''' </summary>
        Public Property AddedRecipients As String()
        Public Property AddedCarbonCopies As String()
        Public Property EtapaItemId As Integer
        Public Property IsItemReadOnly As Boolean
    End Class

    ''' <summary>
    ''' Always returns a non-null object, so ASP.NET calls LoadViewState on every postback, and that
    ''' is what switches IsPageFirstLoad off.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim newstate As New MensagensViewState
        newstate.BaseState = MyBase.SaveViewState()
        newstate.AddedRecipients = AddedRecipients.ToArray
        newstate.AddedCarbonCopies = AddedCarbonCopies.ToArray
        newstate.EtapaItemId = EtapaItemId
        newstate.IsItemReadOnly = IsItemReadOnly
        Return newstate
    End Function
    ''' <summary>
    ''' Both branches mark the request as a postback, so Page_Load skips its first-load binding.
    ''' They also re-arm IsFirstLoad so BindAutoComplete runs again in this request. Only state of
    ''' the expected type restores the item id, the read-only flag and the two recipient lists; any
    ''' other state goes straight to the base class.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        If savedState IsNot Nothing AndAlso TypeOf savedState Is MensagensViewState Then
            Dim mystate As MensagensViewState = savedState
            IsPageFirstLoad = False
            IsFirstLoad = True
            EtapaItemId = mystate.EtapaItemId
            IsItemReadOnly = mystate.IsItemReadOnly
            AddedRecipients = mystate.AddedRecipients.ToList
            AddedCarbonCopies = mystate.AddedCarbonCopies.ToList
            MyBase.LoadViewState(mystate.BaseState)
        Else
            IsPageFirstLoad = False
            IsFirstLoad = True
            MyBase.LoadViewState(savedState)
        End If
    End Sub

#End Region

#Region "Auxiliary Class"

    ''' <summary>
    ''' Row model for the inner rptContent repeater. The same To, CC and step captions are copied
    ''' into every row so the template can bind them per item.
    ''' </summary>
    Private Class MessageScreen
        Public Property SenderId As Integer
        Public Property ToLabel As String
        Public Property CCLabel As String
        Public Property StepLabel As String
        Public Property SenderName As String
        Public Property RecipientName As String
        Public Property CCName As String
        Public Property SenderStep As String
        Public Property Message As String
        Public Property DateCreated As Date
        Public Property CurrentUserId As Integer
    End Class

    ''' <summary>
    ''' Row model for the rptUsers picker. StepItem holds step names whose Value is either "0" (a
    ''' step from the execution history) or a step-item id (a step the user edits). StoppedStep is
    ''' the id of the last edited step found.
    ''' </summary>
    Private Class UserSteps
        Public Property UserId As Integer
        Public Property UserFullName As String
        Public Property UserMail As String
        Public Property StepItem As List(Of ListItem)
        Public Property StoppedStep As Integer
    End Class

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Cache for the ancestor LorvavexItem; it is filled lazily by ParentForm.
    ''' </summary>
    Private _ParentForm As LorvavexItem = Nothing
    ''' <summary>
    ''' A value of 0 means not yet resolved; see EtapaItemId.
    ''' </summary>
    Private _etapaItemId As Integer
    Private _CurrentItem As IWItemProcesso = Nothing

    Private _ItemParams As ItemParametro = Nothing

    ''' <summary>
    ''' True until LoadViewState runs, so it is True only on the first request.
    ''' </summary>
    Private _IsPageFirstLoad As Boolean = True
    ''' <summary>
    ''' Guards BindAutoComplete so it does its work once per request, even if it is reached again in
    ''' the same request.
    ''' </summary>
    Private _IsFirstLoad As Boolean = True
    Private _AddedRecipients As List(Of String) = New List(Of String)
    Private _AddedCarbonCopies As List(Of String) = New List(Of String)
    Private _IsItemReadOnly As Boolean = False
#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Walks the control tree for a LorvavexItem ancestor on every call, with no caching, unlike
    ''' ParentForm.
    ''' </summary>
    Private ReadOnly Property IsParentOK() As Boolean
        Get
            If Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)) IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' If no ancestor exists, the search is repeated on every access, because the cache stays
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            If _ParentForm Is Nothing Then
                _ParentForm = Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem))
            End If

            Return _ParentForm
        End Get
    End Property

    ''' <summary>
    ''' Resolution order: the cached value, then the parent form's step item, then the encrypted
    ''' ETAPAITEMID query value. If all of them give 0, the lookup runs again on the next access.
    ''' The setter is used when view state is restored.
    ''' </summary>
    Private Property EtapaItemId As Integer
        Get
            If _etapaItemId = 0 Then
                If ParentForm IsNot Nothing Then
                    _etapaItemId = ParentForm.EtapaItemId
                Else
                    If Not String.IsNullOrWhiteSpace(Me.Request("ETAPAITEMID")) Then
                        _etapaItemId = Encryption.DecNumber(Me.Request("ETAPAITEMID"))
                    End If
                End If
            End If

            Return _etapaItemId
        End Get
        Set(ByVal value As Integer)
            _etapaItemId = value
        End Set
    End Property

    ''' <summary>
    ''' The item comes from the parent form or, with no parent, from the encrypted ITEMID query
    ''' value. It stays Nothing when neither is present, and the many callers that read
    ''' CurrentItem.Finalizado or CurrentItem.Id depend on one of them being there.
    ''' </summary>
    Protected ReadOnly Property CurrentItem As IWItemProcesso
        Get
            If _CurrentItem Is Nothing Then
                If ParentForm IsNot Nothing Then
                    _CurrentItem = ParentForm.CurrentItem
                Else
                    If Not String.IsNullOrWhiteSpace(Me.Request("ITEMID")) Then
                        _CurrentItem = Services.ItemProcesso.GetInfo(Encryption.DecNumber(Me.Request("ITEMID")))
                    End If
                End If
            End If

            Return _CurrentItem
        End Get
    End Property

    Protected ReadOnly Property CurrentUserId As Integer
        Get
            Return AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id
        End Get
    End Property

    Private ReadOnly Property CurrentUser As IUserInfo
        Get
            Return AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
        End Get
    End Property

    ''' <summary>
    ''' Prefers the parent form's parameters. Otherwise it builds them from CurrentItem, its process
    ''' and the current step. When EtapaItemId is 0, empty step objects are used instead of lookups,
    ''' so CurrentItem must resolve in either case.
    ''' </summary>
    Private ReadOnly Property ItemParams As ItemParametro
        Get
            If _ItemParams Is Nothing Then
                If ParentForm IsNot Nothing Then _ItemParams = ParentForm.ItemParams

                If _ItemParams Is Nothing Then
                    Dim etapaAtual As Objects.EtapaItem
                    Dim etapaProcessoAtual As EtapaProcesso

                    If EtapaItemId > 0 Then
                        etapaAtual = Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)
                        etapaProcessoAtual = Services.Processo.Configuration.Etapa.GetInfo(etapaAtual.EtapaId)
                    Else
                        etapaAtual = New Objects.EtapaItem
                        etapaProcessoAtual = New EtapaProcesso
                    End If

                    _ItemParams = New ItemParametro(CurrentItem, etapaAtual, Services.Processo.GetInfo(CurrentItem.ProcessoId), etapaProcessoAtual)
                End If
            End If

            Return _ItemParams
        End Get
    End Property

    Private Property IsPageFirstLoad As Boolean
        Get
            Return _IsPageFirstLoad
        End Get
        Set(value As Boolean)
            _IsPageFirstLoad = value
        End Set
    End Property

    Private Property IsFirstLoad As Boolean
        Get
            Return _IsFirstLoad
        End Get
        Set(value As Boolean)
            _IsFirstLoad = value
        End Set
    End Property

    Private Property AddedRecipients As List(Of String)
        Get
            Return _AddedRecipients
        End Get
        Set(value As List(Of String))
            _AddedRecipients = value
        End Set
    End Property

    Private Property AddedCarbonCopies As List(Of String)
        Get
            Return _AddedCarbonCopies
        End Get
        Set(value As List(Of String))
            _AddedCarbonCopies = value
        End Set
    End Property

    Private Property IsItemReadOnly As Boolean
        Get
            Return _IsItemReadOnly
        End Get
        Set(value As Boolean)
            _IsItemReadOnly = value
        End Set
    End Property
#End Region

#Region "Page Load"

    ''' <summary>
    ''' Binding and captions run only on the first request, because repeater and control state carry
    ''' them on postbacks. The callback script is registered on every request so the client function
    ''' MarkReadMessages always exists.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If IsPageFirstLoad Then
            BindMainMessages()
            TreatRegionalization()
            Dim messageid As String = Me.Request("MESSAGEID")

            ' On a finished item the new-message panel is hidden, so no new thread can be started.
            If CurrentItem.Finalizado Then
                pnlNewMessages.Visible = False
            End If
        End If

        'REGISTRA JAVA
        Dim pageref As String = Me.Page.ClientScript.GetCallbackEventReference(Me, "arg", "ReceiveReadMessageData", "context")
        ' MarkReadMessages(arg, context) posts arg to RaiseCallbackEvent. The response handler
        ' forwards to a page-defined AfterCallBack function when one exists.
        Dim sscript As String = "function ReceiveReadMessageData(arg, context){if (AfterCallBack){AfterCallBack(arg, context);}}function MarkReadMessages(arg, context){" & pageref & ";}"
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "MarkReadMessages", sscript, True)
    End Sub

#End Region

#Region "Call Back Function/Javascript Function"

    ''' <summary>
    ''' The client gets an empty string back; all the work is done in RaiseCallbackEvent.
    ''' </summary>
    Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
        Return String.Empty
    End Function

    ''' <summary>
    ''' The argument is a thread root message id, for example "42". The method lists that thread's
    ''' messages for the current user and sets Read on the user's reader rows of message 42 and of
    ''' messages whose ParentId is 42. Nothing is changed on a finished item.
    ''' </summary>
    Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent
        If Not CurrentItem.Finalizado Then
            Dim displayedMessages As IEnumerable(Of Objects.Mensagens) = Services.Listagens.Mensagens.List(CurrentUser.Id, CurrentItem.Id, True, CInt(eventArgument))
            For Each msg As Objects.Mensagens In displayedMessages
                Dim msgLeitores As IEnumerable(Of MensagemLeitores) = Services.Listagens.Mensagens.Leitores.List(CurrentUser.Id, msg.Id)
                For Each msgLeitor As MensagemLeitores In msgLeitores
                    If msg.Id = msgLeitor.MessageId Then
                        If msg.Id = CInt(eventArgument) OrElse msg.ParentId = CInt(eventArgument) Then
                            msgLeitor.Read = True
                            Services.Listagens.Mensagens.Leitores.Update(msgLeitor)
                        End If
                    End If
                Next
            Next
        End If
    End Sub

#End Region

#Region "Bind Events Controls"

    ''' <summary>
    ''' Runs on every request that loads the To box; the IsFirstLoad guard in BindAutoComplete keeps
    ''' the query to once per request.
    ''' </summary>
    Private Sub acbTo_Load(sender As Object, e As EventArgs) Handles acbTo.Load
        BindAutoComplete()
    End Sub

    ''' <summary>
    ''' ValidateEntry fills the value of a typed e-mail address from its text. An entry that still
    ''' has no value after that is dropped from the box instead of being tracked.
    ''' </summary>
    Private Sub acbTo_EntryAdded(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbTo.EntryAdded
        e = Me.ValidateEntry(e)
        If Not String.IsNullOrWhiteSpace(e.Entry.Value) Then
            AddedRecipients.Add(e.Entry.Value)
        Else
            acbTo.Entries.Remove(e.Entry)
        End If
    End Sub

    Private Sub acbCC_EntryAdded(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbCC.EntryAdded
        e = Me.ValidateEntry(e)
        If Not String.IsNullOrWhiteSpace(e.Entry.Value) Then
            AddedCarbonCopies.Add(e.Entry.Value)
        Else
            acbCC.Entries.Remove(e.Entry)
        End If
    End Sub

    ''' <summary>
    ''' The picker boxes are only validated here; their entries reach the tracked lists when
    ''' btnUsersOK is clicked.
    ''' </summary>
    Private Sub acbUserTo_EntryAdded(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbUserTo.EntryAdded
        e = Me.ValidateEntry(e)
        If String.IsNullOrWhiteSpace(e.Entry.Value) Then acbUserTo.Entries.Remove(e.Entry)
    End Sub

    Private Sub acbUserCC_EntryAdded(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbUserCC.EntryAdded
        e = Me.ValidateEntry(e)
        If String.IsNullOrWhiteSpace(e.Entry.Value) Then acbUserCC.Entries.Remove(e.Entry)
    End Sub

    ''' <summary>
    ''' List.Remove deletes only the first equal value and does nothing if the value is absent.
    ''' </summary>
    Private Sub acbTo_EntryRemoved(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbTo.EntryRemoved
        AddedRecipients.Remove(e.Entry.Value)
    End Sub

    Private Sub acbCC_EntryRemoved(ByVal sender As Object, ByVal e As AutoCompleteEntryEventArgs) Handles acbCC.EntryRemoved
        AddedCarbonCopies.Remove(e.Entry.Value)
    End Sub

    ''' <summary>
    ''' Sending happens only when every required field passes. The user object is passed on but
    ''' OrganizeAndSendMessage takes the sender id from CurrentUser.
    ''' </summary>
    Protected Sub btnSend_Click1(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        If ValidateMessageFields() Then
            Dim minmail As IUserInfo = ValdaRex.Management.Settings.CurrentUser

            OrganizeAndSendMessage(minmail, txtMessage.Text)
        End If
    End Sub

    ''' <summary>
    ''' Opens the picker in To mode. Which picker box is visible later tells btnUsersOK and
    ''' rptUsers_ItemCommand which list to fill.
    ''' </summary>
    Protected Sub btnTo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTo.Click
        pnlUsers.Visible = True
        acbUserTo.Visible = True
        acbUserCC.Visible = False

        lblUserTitle.Text = String.Format(Services.MngGlossary.GetText("msguserstitle"), Services.MngGlossary.GetText("sendto"))

        BindPnlUsers()
    End Sub

    Protected Sub btnCC_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCC.Click
        pnlUsers.Visible = True
        acbUserCC.Visible = True
        acbUserTo.Visible = False

        lblUserTitle.Text = String.Format(Services.MngGlossary.GetText("msguserstitle"), "CC")

        BindPnlUsers()
    End Sub

    ''' <summary>
    ''' Copies picked users into the main To or CC box, skipping ids already tracked, so a user
    ''' picked twice is added once. The picker is then closed and emptied.
    ''' </summary>
    Protected Sub btnUsersOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUsersOK.Click
        If acbUserTo.Visible Then
            For Each entry As AutoCompleteBoxEntry In acbUserTo.Entries
                If Not AddedRecipients.Contains(entry.Value.ToString) Then
                    acbTo.Entries.Add(entry)
                    AddedRecipients.Add(entry.Value.ToString)
                End If
            Next
        End If

        If acbUserCC.Visible Then
            For Each entry As AutoCompleteBoxEntry In acbUserCC.Entries
                If Not AddedCarbonCopies.Contains(entry.Value.ToString) Then
                    acbCC.Entries.Add(entry)
                    AddedCarbonCopies.Add(entry.Value.ToString)
                End If
            Next
        End If

        Me.CleanUserFields()
    End Sub

    Protected Sub btnUsersCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUsersCancel.Click
        Me.CleanUserFields()
    End Sub

    ''' <summary>
    ''' Binds one thread header. It wires the reply button with the root id, fills the thread's
    ''' messages into the nested rptContent, and shows the total and unread counts. The reply panel
    ''' is hidden on finished items.
    ''' </summary>
    Private Sub rptHeader_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptHeader.ItemDataBound
        Dim messageDisplayedText As String = Services.MngGlossary.GetText("reply")
        Dim myMessage As Objects.Mensagens = e.Item.DataItem
        Dim btnPesq As Button = CType(e.Item.FindControl("btnReply"), Button)

        btnPesq.CommandArgument = myMessage.Id.ToString
        btnPesq.CommandName = "REPLY"

        CType(e.Item.FindControl("lblMsgSubject"), Label).Text = myMessage.Subject
        Dim pnlresposta As Panel = CType(TryCast(e.Item.FindControl("pnlResposta"), Panel), Panel)
        If CurrentItem.Finalizado Then
            pnlresposta.Visible = False
        End If
        CType(e.Item.FindControl("txtReply"), TextBox).Attributes.Add("placeholder", String.Format("{0}...", messageDisplayedText))

        Dim rptContent As Repeater = CType(e.Item.FindControl("rptContent"), Repeater)

        ' Returns the root message and its replies for this thread, so the total count includes
        ' the root.
        Dim allPrincipalMessage As IEnumerable(Of Objects.Mensagens) = Services.Listagens.Mensagens.List(CurrentItem.Finalizado, CurrentUser.Id, myMessage.ItemProcessId, True, myMessage.Id)

        Dim messagesScreen As New List(Of MessageScreen)
        Dim defaultStepLabel As String = Services.MngGlossary.GetText("wfstep")
        Dim defaultToLabel As String = Services.MngGlossary.GetText("sendto")
        Dim defaultCC As String = "CC"

        For Each msg As Objects.Mensagens In allPrincipalMessage
            Dim senderMail As String = Services.Tools.GetUserLogin(msg.SenderId)
            Dim senderName As String = Services.Tools.GetUserName(msg.SenderId)
            Dim senderStep As String = msg.SenderStep
            messagesScreen.Add(New MessageScreen With {
            .Message = msg.Message, .SenderId = msg.SenderId, .ToLabel = defaultToLabel, .CCLabel = defaultCC,
            .StepLabel = defaultStepLabel, .SenderName = senderName, .RecipientName = GetUserNames(msg.Recipient),
            .CCName = GetUserNames(msg.CarbonCopy), .SenderStep = senderStep, .DateCreated = msg.DateCreated,
            .CurrentUserId = CurrentUserId
            })
        Next

        rptContent.DataSource = messagesScreen
        rptContent.DataBind()

        CType(e.Item.FindControl("lblMsgTotal"), Label).Text = String.Format(Services.MngGlossary.GetText("totalmessages"), CStr(allPrincipalMessage.Count))
        Dim lblNew As Label = DirectCast(e.Item.FindControl("lblNew"), Label)
        Dim lblnewcount As Label = DirectCast(e.Item.FindControl("lblMsgNew"), Label)
        lblNew.Text = Services.MngGlossary.GetText("newmessages")

        ' Counts messages, not reader rows. The Exit For is part of the single-line If, so a
        ' message adds at most 1, on its first unread reader row. Example: three messages where
        ' two each have one unread reader row gives 2.
        Dim unreadCount As Integer = 0
        For Each msg As Objects.Mensagens In allPrincipalMessage
            Dim msgLeitores As IEnumerable(Of MensagemLeitores) = Services.Listagens.Mensagens.Leitores.List(CurrentItem.Finalizado, CurrentUser.Id, msg.Id)
            For Each leitor As MensagemLeitores In msgLeitores
                If msg.Id = leitor.MessageId Then
                    If Not leitor.Read Then unreadCount += 1 : Exit For
                End If
            Next
        Next
        lblnewcount.Text = unreadCount
    End Sub

    Private Function GetUserNames(ByVal userList As String) As String
        Dim result As New System.Text.StringBuilder
        For Each user As String In userList.Split("|")
            If Not String.IsNullOrWhiteSpace(user) Then
                If IsNumeric(user) Then
                    result.AppendFormat("{0}; ", Services.Tools.GetUserName(CInt(user)))
                Else
                    result.AppendFormat("{0}; ", user)
                End If
            End If
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' A reply with empty text shows an alert and sends nothing. Otherwise the original message is
    ''' loaded so OrganizeAndSendMessage can copy its subject and recipients and link the reply to
    ''' it.
    ''' </summary>
    Private Sub rptHeader_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptHeader.ItemCommand
        Select Case e.CommandName
            Case "REPLY"
                Dim msgId As Integer = CInt(e.CommandArgument)
                Dim txtReply As TextBox = CType(e.Item.FindControl("txtReply"), TextBox)

                If String.IsNullOrWhiteSpace(txtReply.Text) Then
                    MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errreplymsg") & "');")
                    Return
                End If

                Dim minmail As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(CurrentUser.Id)
                Dim oldMsg As Objects.Mensagens = Services.Listagens.Mensagens.GetInfo(CurrentItem.Finalizado, msgId)

                OrganizeAndSendMessage(minmail, txtReply.Text, oldMsg)
        End Select
    End Sub

    ''' <summary>
    ''' Adds the clicked user to whichever picker box is visible; the CC box is the fallback when
    ''' the To box is hidden.
    ''' </summary>
    Private Sub rptUsers_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptUsers.ItemCommand
        Select Case e.CommandName
            Case "INSERT"
                Dim selectedUser As IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(CInt(e.CommandArgument))

                If acbUserTo.Visible Then
                    acbUserTo.Entries.Add(New AutoCompleteBoxEntry(selectedUser.FullName, selectedUser.Id.ToString))
                Else
                    acbUserCC.Entries.Add(New AutoCompleteBoxEntry(selectedUser.FullName, selectedUser.Id.ToString))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The "no user found" placeholder row is recognized by its glossary text and gets no add
    ''' button.
    ''' </summary>
    Private Sub rptUsers_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptUsers.ItemDataBound
        Dim userStep As UserSteps = e.Item.DataItem
        Dim btnPesq As Button = CType(e.Item.FindControl("btnUserAdd"), Button)

        If userStep.UserFullName = Services.MngGlossary.GetText("nouserfound") Then
            btnPesq.Visible = False
        End If

        btnPesq.ToolTip = Services.MngGlossary.GetText("addcontact")
        btnPesq.CommandArgument = userStep.UserId.ToString
        btnPesq.CommandName = "INSERT"

        ' Keeps the value only on the step equal to StoppedStep and sets every other value to "-1"
        ' so rptItemDataBound styles just that one as active. Example: StoppedStep 45 with items
        ' ("A","0") and ("B","45") leaves A at -1 and B at 45. With StoppedStep 0, every history
        ' item valued "0" stays unchanged.
        For Each etapa As ListItem In userStep.StepItem
            If CInt(etapa.Value) <> userStep.StoppedStep Then
                etapa.Value = "-1"
            End If
        Next

        Dim rptUsersSteps As Repeater = CType(e.Item.FindControl("rptUsersSteps"), Repeater)
        rptUsersSteps.DataSource = userStep.StepItem
        rptUsersSteps.DataBind()
    End Sub

    ''' <summary>
    ''' Public handler for the nested step repeater. Any value of 0 or more is shown with the active
    ''' CSS class.
    ''' </summary>
    Public Sub rptItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
        Dim lblUserSteps As Label = CType(e.Item.FindControl("lblUserSteps"), Label)
        Dim stepEntry As ListItem = e.Item.DataItem

        If CInt(stepEntry.Value) > -1 Then
            lblUserSteps.CssClass = "item-etapa ativo"
        End If

        lblUserSteps.Text = stepEntry.Text
    End Sub

#End Region

#Region "Bind Datas"

    ''' <summary>
    ''' Runs once per request. It fills all four autocomplete boxes from the item's users, filtered
    ''' by text typed in the To box, or else in the CC box.
    ''' </summary>
    Private Sub BindAutoComplete()
        If IsFirstLoad Then
            ' The CC values are appended to AddedRecipients only for this query, so both lists are
            ' passed as one array, and removed again below so AddedRecipients holds only To values
            ' afterward.
            For Each cc As String In AddedCarbonCopies
                AddedRecipients.Add(cc)
            Next

            Dim currentFilter As String = String.Empty
            If Not String.IsNullOrWhiteSpace(acbTo.Text) Then
                currentFilter = acbTo.Text
            ElseIf Not String.IsNullOrWhiteSpace(acbCC.Text) Then
                currentFilter = acbCC.Text
            End If

            Dim allItemMessage As IEnumerable(Of UsuariosItemProcesso) = Services.Listagens.Mensagens.Usuarios.List(CurrentItem.Id, currentFilter, AddedRecipients.ToArray)

            ' The query is deferred, so each box that enumerates it runs the sort again over the
            ' same source.
            Dim orderedDesc = From u In allItemMessage
                              Order By u.UserFullName

            For Each item As String In AddedCarbonCopies
                AddedRecipients.Remove(item)
            Next

            acbTo.DataSource = orderedDesc
            acbCC.DataSource = orderedDesc
            acbUserTo.DataSource = orderedDesc
            acbUserCC.DataSource = orderedDesc

            IsFirstLoad = False
        End If
    End Sub

    ''' <summary>
    ''' Lists the thread roots of the current item for the current user (flag False, parent 0); each
    ''' root is expanded in rptHeader_ItemDataBound.
    ''' </summary>
    Private Sub BindMainMessages()
        Dim allPrincipalMessage As IEnumerable(Of Objects.Mensagens) = Services.Listagens.Mensagens.List(CurrentItem.Finalizado, CurrentUser.Id, CurrentItem.Id, False, 0)

        rptHeader.DataSource = allPrincipalMessage
        rptHeader.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the picker rows: one per item user, with the steps the user executed in history and
    ''' the open steps the user edits. CC values are temporarily merged into AddedRecipients for the
    ''' user query, the same way BindAutoComplete does it.
    ''' </summary>
    Private Sub BindPnlUsers()
        For Each cc As String In AddedCarbonCopies
            AddedRecipients.Add(cc)
        Next

        Dim execList As IEnumerable(Of ItemExecucao) = Services.Listagens.Historico.ListExec(Services.ItemProcesso.GetInfo(CurrentItem.Id).Id)
        Dim allItemMessage As IEnumerable(Of UsuariosItemProcesso) = Services.Listagens.Mensagens.Usuarios.List(CurrentItem.Id, String.Empty, AddedRecipients.ToArray)
        Dim etapasItem As IEnumerable(Of Objects.EtapaItem) = Services.ItemProcesso.EtapaItem.List(CurrentItem.Id, -1, False, 0, Nothing)
        Dim listUserSteps As New List(Of UserSteps)

        Dim userStep As UserSteps

        For Each userMessage As UsuariosItemProcesso In allItemMessage
            userStep = New UserSteps
            userStep.StepItem = New List(Of ListItem)
            userStep.UserId = userMessage.UserId
            userStep.UserFullName = userMessage.UserFullName
            userStep.UserMail = userMessage.UserMail

            If Not execList Is Nothing Then
                ' Distinct step ids from the history entries of this user with a positive step id
                ' and action type other than 2. Each becomes a step name with value "0".
                Dim etapasExec = (From p In execList
                                  Where p.EtapaId > 0 AndAlso p.TipoAcao <> 2 And p.UserId = userMessage.UserId
                                  Group By Key = p.EtapaId Into Group
                                  Select Key).ToList

                If etapasExec.Any Then
                    For Each etapaId In etapasExec
                        Dim etapa As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(etapaId)
                        userStep.StepItem.Add(New ListItem(etapa.Nome, "0"))
                    Next
                End If
            End If

            If Not etapasItem Is Nothing Then
                ' For each step item of the process item, the user's editor entry, if any, adds
                ' that step with its step-item id. Exit For leaves only the editors loop, so when
                ' the user edits several steps, StoppedStep ends at the last one.
                For index As Integer = 0 To etapasItem.Count - 1
                    Dim editors As IEnumerable(Of EtapaItemEditors) = Services.ItemProcesso.EtapaItem.ListEditors(etapasItem(index).Id)
                    If editors IsNot Nothing AndAlso editors.Count > 0 Then
                        For Each editor In editors
                            If userMessage.UserId = editor.UserId Then
                                Dim stepItemEditor As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(editor.EtapaItem.EtapaId)
                                userStep.StepItem.Add(New ListItem(stepItemEditor.Nome, editor.EtapaItem.Id.ToString))
                                userStep.StoppedStep = editor.EtapaItem.Id
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            listUserSteps.Add(userStep)
        Next

        For Each cc As String In AddedCarbonCopies
            AddedRecipients.Remove(cc)
        Next

        ' With no users at all, a single placeholder row is bound so the repeater shows the "no
        ' user found" text.
        If listUserSteps Is Nothing OrElse listUserSteps.Count = 0 Then
            userStep = New UserSteps
            userStep.UserMail = String.Empty
            userStep.UserId = 0
            userStep.StoppedStep = 0
            userStep.StepItem = New List(Of ListItem)
            userStep.UserFullName = Services.MngGlossary.GetText("nouserfound")
            listUserSteps.Add(userStep)
        End If

        Dim orderedDesc = From u In listUserSteps
                          Order By u.UserFullName

        rptUsers.DataSource = orderedDesc
        rptUsers.DataBind()
    End Sub

    ''' <summary>
    ''' Shortens a name to exactly maxLength characters including the ellipsis. Example: a
    ''' 12-character name with maxLength 10 keeps 7 characters plus "...". A maxLength below 3 would
    ''' make Substring fail for long names.
    ''' </summary>
    Private Function CropName(ByVal fullName As String, ByVal maxLength As Integer) As String
        If Not String.IsNullOrWhiteSpace(fullName) AndAlso fullName.Length > maxLength Then
            Return fullName.Substring(0, maxLength - 3) & "..."
        Else
            Return fullName
        End If
    End Function

#End Region

#Region "Save Functions"

    ''' <summary>
    ''' Builds, saves and sends a new thread message or, when oldMsg is given, a reply. The steps
    ''' run in a fixed order: sender step, subject and recipients, save, read URL (it needs the
    ''' saved id), mail body, reader rows and e-mail, then rebinding and clearing the form.
    ''' </summary>
    Private Sub OrganizeAndSendMessage(ByVal user As IUserInfo, ByVal messageText As String, Optional ByVal oldMsg As Objects.Mensagens = Nothing)
        Dim newMsg As New Objects.Mensagens
        newMsg.ItemProcessId = CurrentItem.Id
        newMsg.ProcessId = CurrentItem.ProcessoId
        newMsg.DateCreated = System.DateTime.Now
        newMsg.SenderId = CurrentUser.Id
        newMsg.Message = messageText

        ' Sender step: the name of the current step item when it exists. Otherwise it is empty for
        ' read-only access, or the name of the item's first listed step, or the "wfstart" glossary
        ' text when the item has no steps yet.
        Dim etapaItemAtual As Objects.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId, Nothing)
        If etapaItemAtual IsNot Nothing AndAlso etapaItemAtual.Id > 0 Then
            Dim etapaAtual As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(etapaItemAtual.EtapaId)

            If etapaAtual IsNot Nothing Then
                newMsg.SenderStep = etapaAtual.Nome
            Else
                newMsg.SenderStep = String.Empty
            End If
        Else
            If (IsItemReadOnly) Then
                newMsg.SenderStep = String.Empty
            Else
                Dim itemEtapa As IEnumerable(Of Objects.EtapaItem) = Services.ItemProcesso.EtapaItem.List(CurrentItem.Id, -1, False, 0, Nothing)
                If itemEtapa IsNot Nothing AndAlso itemEtapa.Any Then
                    etapaItemAtual = itemEtapa(0)
                    Dim etapaAtual As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(itemEtapa(0).EtapaId)

                    newMsg.SenderStep = etapaAtual.Nome
                Else
                    newMsg.SenderStep = Services.MngGlossary.GetText("wfstart")
                End If
            End If
        End If

        ' The template path stays Nothing unless the process sets a reply or send template, and
        ' then the default body is built below.
        Dim template As String = Nothing
        If oldMsg IsNot Nothing Then
            newMsg.Subject = String.Format("RE:{0}", oldMsg.Subject)
            newMsg.ParentId = oldMsg.Id
            ' The reply goes to the original recipients, with the replying user, by id or e-mail,
            ' swapped for the original sender. Example: user 7 replying to sender 3 on "|7|9|"
            ' gives "|3|9|". If the replier is not in the list, it is copied unchanged.
            newMsg.Recipient = oldMsg.Recipient.Replace(String.Format("|{0}|", user.Id), String.Format("|{0}|", oldMsg.SenderId)).Replace(String.Format("|{0}|", user.Email), String.Format("|{0}|", oldMsg.SenderId))
            newMsg.CarbonCopy = oldMsg.CarbonCopy.Replace(String.Format("|{0}|", user.Id), String.Format("|{0}|", oldMsg.SenderId)).Replace(String.Format("|{0}|", user.Email), String.Format("|{0}|", oldMsg.SenderId))

            If Not String.IsNullOrWhiteSpace(Me.ItemParams.Processo.ModeloRespostaMensagem) Then
                template = Me.Server.MapPath(String.Format("~/WFResources/Templates/Process/Messages/{0}", Me.ItemParams.Processo.ModeloRespostaMensagem))
            End If
        Else
            newMsg.Subject = txtSubject.Text
            newMsg.ParentId = 0
            newMsg.Recipient = "|"
            For Each recipientUserName As String In AddedRecipients
                newMsg.Recipient &= String.Format("{0}|", recipientUserName)
            Next

            newMsg.CarbonCopy = "|"
            For Each copyUserName As String In AddedCarbonCopies
                newMsg.CarbonCopy &= String.Format("{0}|", copyUserName)
            Next

            If Not String.IsNullOrWhiteSpace(Me.ItemParams.Processo.ModeloEnvioMensagem) Then
                template = Me.Server.MapPath(String.Format("~/WFResources/Templates/Process/Messages/{0}", Me.ItemParams.Processo.ModeloEnvioMensagem))
            End If
        End If

        'Saving in database
        newMsg.Id = Services.Listagens.Mensagens.Save(newMsg)

        ' The link needs the id returned by Save, so it can only be built after saving.
        Dim urlRead As String = GetReadURL(newMsg.Id)

        'Set the message
        Dim mailText As String = Nothing

        ' A missing or empty template file falls back to the default body.
        If Not String.IsNullOrWhiteSpace(template) AndAlso Files.FileExists(template) Then
            mailText = Files.ReadFile(template, Nothing, Nothing)
        End If

        If String.IsNullOrWhiteSpace(mailText) Then
            ' Default body: the message text, line breaks, then the "checkmessage" text and a
            ' "clickhere" link to the read URL.
            mailText = String.Format("{1}<br/>{0}<br/>{0}{2} <a href=""{3}"">{4}</a>", vbCrLf, messageText, Services.MngGlossary.GetText("checkmessage"), urlRead, Services.MngGlossary.GetText("clickhere"))
        Else
            'Treat fields
            mailText = mailText.Replace("%%READURL%%", urlRead).Replace("%%MESSAGETEXT%%", messageText)

            mailText = Services.Tools.TrataCamposDinamicos(mailText, ItemParams)
        End If

        ' Set after Save, so here the formatted body only affects the e-mail built by AddReaders;
        ' no later Save call follows in this method.
        newMsg.Message = mailText

        AddReaders(newMsg, newMsg.Recipient.Split("|"), newMsg.CarbonCopy.Split("|"))

        'Bind
        BindMainMessages()
        ' Clearing afterward also resets the tracked recipient lists, so the next message starts
        ' empty.
        CleanFields()
    End Sub

    ''' <summary>
    ''' Builds a link back to this page with encrypted message, item and process ids, and the
    ''' step-item id and AREAID when present. Without Windows authentication the link goes through
    ''' login.aspx with the path URL-encoded as ReturnURL.
    ''' </summary>
    Private Function GetReadURL(ByVal messageId As Integer) As String
        Dim returnUrl As New System.Text.StringBuilder(Me.Request.Url.AbsolutePath)
        returnUrl.AppendFormat("?MESSAGEID={0}", Library.Encryption.EncNumber(messageId))
        returnUrl.AppendFormat("&ITEMID={0}", Library.Encryption.EncNumber(CurrentItem.Item.Id))
        returnUrl.AppendFormat("&PROCESSOID={0}", Library.Encryption.EncNumber(CurrentItem.ProcessoId))
        If EtapaItemId > 0 Then
            returnUrl.AppendFormat("&ETAPAITEMID={0}", EtapaItemId)
        End If

        If Not Me.Request("AREAID") Is Nothing Then
            returnUrl.AppendFormat("&AREAID={0}", Me.Request("AREAID"))
        End If

        If Library.Settings.IsWindowsAuthentication Then
            Return String.Format("{0}{1}", ValdaRex.Management.Settings.Request.SiteURL, returnUrl.ToString)
        Else
            Return String.Format("{0}login.aspx?ReturnURL={1}", ValdaRex.Management.Settings.Request.SiteURL, Server.UrlEncode(returnUrl.ToString))
        End If
    End Function

    Private Sub AddReaders(ByVal mainMessage As Objects.Mensagens, ByVal recipients As String(), ByVal carbonCopies As String())
        Dim numCheck As Integer
        Dim strMailRec, strMailCC As String

        strMailRec = String.Empty
        strMailCC = String.Empty

        Dim newMsgLeitores As MensagemLeitores
        For Each itm As String In recipients
            If Not String.IsNullOrWhiteSpace(itm) Then
                If Integer.TryParse(itm, numCheck) Then
                    newMsgLeitores = New MensagemLeitores
                    newMsgLeitores.IsRecipient = True
                    newMsgLeitores.MessageId = mainMessage.Id
                    newMsgLeitores.Read = False
                    newMsgLeitores.UserId = CInt(itm)

                    Services.Listagens.Mensagens.Leitores.Update(newMsgLeitores)
                End If

                If Not String.IsNullOrWhiteSpace(strMailRec) Then strMailRec += ";"

                strMailRec += itm
            End If
        Next

        For Each itm As String In carbonCopies
            If Not String.IsNullOrWhiteSpace(itm) Then
                If Integer.TryParse(itm, numCheck) Then
                    newMsgLeitores = New MensagemLeitores
                    newMsgLeitores.IsRecipient = False
                    newMsgLeitores.MessageId = mainMessage.Id
                    newMsgLeitores.Read = False
                    newMsgLeitores.UserId = CInt(itm)

                    Services.Listagens.Mensagens.Leitores.Update(newMsgLeitores)
                End If

                If Not String.IsNullOrWhiteSpace(strMailCC) Then strMailCC += ";"

                strMailCC += itm
            End If
        Next

        'Send an email. New Feature
        strMailRec = GetUserMail(strMailRec)
        strMailCC = GetUserMail(strMailCC)
        ' One e-mail goes to all To and CC addresses, with the message subject and the formatted
        ' body.
        Library.Email.SendEmail(mainMessage.Subject, strMailRec, mainMessage.Message, strMailCC, Nothing, True, False)
    End Sub

    Private Function GetUserMail(ByVal mailCollection As String) As String
        Dim mails As String() = mailCollection.Split(";")
        Dim userMailItem As String
        mailCollection = String.Empty

        For Each userMailItem In mails
            If Not String.IsNullOrWhiteSpace(userMailItem) Then
                If Not Regex.IsMatch(userMailItem, "^[_a-z0-9-]+(\.[_a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,})$", RegexOptions.IgnoreCase) Then
                    userMailItem = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(CInt(userMailItem)).Email
                End If
                If Not String.IsNullOrWhiteSpace(mailCollection) Then mailCollection += ";"

                mailCollection += userMailItem
            End If
        Next

        Return mailCollection
    End Function

#End Region

#Region "Auxiliary Functions"

    ''' <summary>
    ''' Sets the localized captions. The CC and OK captions are fixed text and do not come from the
    ''' glossary.
    ''' </summary>
    Private Sub TreatRegionalization()
        btnSend.Text = Services.MngGlossary.GetText("send")
        btnTo.Text = String.Format("{0}...", Services.MngGlossary.GetText("sendto"))
        btnCC.Text = "CC..."

        btnUsersCancel.Text = Services.MngGlossary.GetText("cancel")
        btnUsersOK.Text = "OK"

        lblSubject.Text = Services.MngGlossary.GetText("subject")

        txtMessage.Attributes.Add("placeholder", Services.MngGlossary.GetText("wfmessage"))
        lblconversas.Text = Services.MngGlossary.GetText("conversations")
        newconversationlbl.Text = Services.MngGlossary.GetText("newconversation")
    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure shows an alert and returns False. A To entry is
    ''' required, a CC entry is required only when the WFWorkflow.RequiredEmailCC setting is True
    ''' (default False), and both subject and message text are required.
    ''' </summary>
    Private Function ValidateMessageFields() As Boolean
        If acbTo.Entries Is Nothing OrElse acbTo.Entries.Count = 0 Then
            MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errto") & "');")
            Return False
        End If

        If Library.Settings.GetSetting(Of Boolean)("WFWorkflow.RequiredEmailCC", False) AndAlso (acbCC.Entries Is Nothing OrElse acbCC.Entries.Count = 0) Then
            MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errcc") & "');")
            Return False
        End If

        If String.IsNullOrWhiteSpace(txtSubject.Text) Then
            MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errsubj") & "');")
            Return False
        End If

        If String.IsNullOrWhiteSpace(txtMessage.Text) Then
            MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errmsg") & "');")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An entry without a value is accepted only if its text matches the e-mail pattern, and the
    ''' address becomes the value. Otherwise an alert is queued and the value stays empty, which
    ''' callers treat as a rejection. The same args object is returned after the change.
    ''' </summary>
    Private Function ValidateEntry(ByVal e As AutoCompleteEntryEventArgs) As AutoCompleteEntryEventArgs
        If String.IsNullOrWhiteSpace(e.Entry.Value) Then
            If Regex.IsMatch(e.Entry.Text, "^[_a-z0-9-]+(\.[_a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,})$", RegexOptions.IgnoreCase) Then
                e.Entry.Value = e.Entry.Text
            Else
                MyBase.SetModuleStartupScript("Error", "alert('" & Services.MngGlossary.GetText("errvalidatemail") & "');")
            End If
        End If

        Return e
    End Function

    ''' <summary>
    ''' Replaces the tracked lists with new instances rather than clearing them, which also empties
    ''' what SaveViewState will store.
    ''' </summary>
    Private Sub CleanFields()
        acbCC.Entries.Clear()
        acbTo.Entries.Clear()
        txtSubject.Text = String.Empty
        txtMessage.Text = String.Empty
        AddedRecipients = New List(Of String)
        AddedCarbonCopies = New List(Of String)
    End Sub

    ''' <summary>
    ''' Closes the picker and empties its boxes; used both after OK and after Cancel.
    ''' </summary>
    Private Sub CleanUserFields()
        acbUserTo.Entries.Clear()
        acbUserCC.Entries.Clear()
        acbUserTo.Visible = False
        acbUserCC.Visible = False
        pnlUsers.Visible = False
    End Sub

#End Region

End Class
