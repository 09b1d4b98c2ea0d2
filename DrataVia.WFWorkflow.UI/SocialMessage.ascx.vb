' Renders one social message with its like, flag, comment and remove actions, and can expand a
' list of its comments that shows either all of them or only the unread ones. The message and the
' unread-only switch travel across postbacks inside the view state, so click handlers can act on
' the same message without loading it again. Click handlers change the message's counters and
' reload the comments, and the header is drawn at PreRender, after every handler has run, so it
' shows the updated counts. Viewing a message marks it read for the current user, and listing
' comments marks those comments read.
Imports System.Web.UI.WebControls
Imports DrataVia
Imports DrataVia.WFWorkflow.Objects.Social
Imports DrataVia.WFWorkflow.Services

Partial Public Class SocialMessage
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Wraps the base view state together with the message and the filter flag, so that
    ''' LoadViewState can take them back out.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Return New SocialMessageState() With {.State = MyBase.SaveViewState(), .Message = Message, .UnreadOnly = UnreadOnly}
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        ' A state of another shape is passed to the base class unchanged.
        Dim state = TryCast(savedState, SocialMessageState)
        If state IsNot Nothing Then
            savedState = state.State
            _message = state.Message
            UnreadOnly = state.UnreadOnly
        End If
        MyBase.LoadViewState(savedState)
    End Sub

    <Serializable>
    Private Class SocialMessageState
        Public Property State As Object
        Public Property Message As Message
        Public Property UnreadOnly As Boolean

    End Class


    Private Property CurrentUser As Global.DrataVia.Objects.Interfaces.IUserInfo
    Public Property UnreadOnly As Boolean


    Protected Overrides Sub OnInit(e As EventArgs)
        Page.RegisterRequiresControlState(Me)
        MyBase.OnInit(e)
        Regionalize()
    End Sub

    Private Sub Regionalize()
        lnkLoadPrevious.Text = MngGlossary.GetText("showallcomments")
        txtComment.Attributes.Add("placeholder", MngGlossary.GetText("writeacomment"))
        bntComment.Text = MngGlossary.GetText("tocomment")
    End Sub

    Friend Property Message As Message

    ''' <summary>
    ''' Id of the portal page in the current request, used in the delete-permission check and in
    ''' deletes.
    ''' </summary>
    Private ReadOnly Property PortalPageId As Integer
        Get
            Return ValdaRex.Management.Settings.Request.CurrentPage.Id
        End Get
    End Property

    ''' <summary>
    ''' Called from OnPreRender, so it reflects any change the click handlers made during this
    ''' request. Without a message, nothing is rendered into the controls.
    ''' </summary>
    Private Sub LoadMessage()
        Dim item = Message
        If item Is Nothing Then Return
        avatar.UserId = item.AuthorId
        lTitle.Text = item.Title
        lTime.Text = CreateTimeTag(item.Created)
        lSubject.Text = If(String.IsNullOrWhiteSpace(item.Subject), String.Empty, String.Format("{0}: {1}", MngGlossary.GetText("subject"), item.Subject))
        lSubject.Visible = Not String.IsNullOrWhiteSpace(item.Subject)
        lMessage.Text = item.Message
        readField.Value = If(Message.Read, "read", "unread")
        timeDiff.Text = CreateTimeDifference(item.Created)
        SetAction(lnkLike, MngGlossary.GetText("likemessage"), "like", item.Liked, item.LikeCount, MngGlossary.GetText("unlikemessage"))
        ' The comments and unread links are highlighted only while the comment panel is open, and
        ' only the one that matches the current filter.
        SetAction(lnkComments, MngGlossary.GetText("comments"), "comment", phComments.Visible AndAlso Not UnreadOnly, item.CommentCount)
        SetAction(lnkUnread, MngGlossary.GetText("unreadcomments"), "unread", phComments.Visible AndAlso UnreadOnly, item.UnreadComments)
        SetAction(lnkFlagged, MngGlossary.GetText("flagmessage"), "flagged", item.Flagged, item.FlagCount, MngGlossary.GetText("unflagmessage"))
        lnkComments.Attributes.Add("title", $"{MngGlossary.GetText("comments")}")
        lnkUnread.Attributes.Add("title", $"{MngGlossary.GetText("unreadcomments")}")
        SetAction(lnkRemove, Globalization.Glossary.GetText("remove", Nothing), "remove", False, 0)
        lnkRemove.Visible = Services.Listagens.Mensagens.UserCanDelete(item.Id, PortalPageId)
        If lnkRemove.Visible Then
            ' The confirmation text gets an extra clause only when the message has comments.
            Dim confirmation = String.Format(MngGlossary.GetText("removeMessageConfirmation"), If(item.CommentCount > 0, MngGlossary.GetText("removeMessageRepliesComplement"), String.Empty))
            lnkRemove.OnClientClick = $"return confirm('{confirmation}');"
        End If
        lnkUnread.Enabled = item.UnreadComments > 0
        ' Marks the message read only the first time it is shown, which avoids repeated writes on
        ' later postbacks.
        If Message.Read Then Return
        Social.MarkRead(CurrentUser.Id, Message)
    End Sub

    ''' <summary>
    ''' Builds a short age label. 45 minutes gives "45m", 90 minutes gives 1.5 hours, which CInt
    ''' rounds to "2h", and 30 hours gives 1.25 days, shown as "1d".
    ''' </summary>
    Private Shared Function CreateTimeDifference(d As Date) As String
        Dim diff = DateTime.Now - d
        If diff.TotalMinutes <= 60 Then Return $"{CInt(diff.TotalMinutes)}m"
        If diff.TotalHours <= 24 Then Return $"{CInt(diff.TotalHours)}h"
        Return $"{CInt(diff.TotalDays)}d"
    End Function

    ''' <summary>
    ''' Puts the UTC time in the datetime attribute, in sortable "u" format, and the server-local
    ''' text inside the tag.
    ''' </summary>
    Private Shared Function CreateTimeTag(d As Date) As String
        Return $"<time datetime='{d.ToUniversalTime().ToString("u")}'>{d.ToString()}</time>"
    End Function

    ''' <summary>
    ''' Sets the link's CSS class and its text. For example, a selected "like" with counter 3 gets
    ''' class "like active" and the alternate text followed by &lt;sup&gt;3&lt;/sup&gt;. A counter
    ''' of zero or less adds no badge.
    ''' </summary>
    Private Shared Function SetAction(lnk As LinkButton, text As String, css As String, selected As Boolean, counter As Integer, Optional alternateText As String = Nothing) As LinkButton
        If lnk Is Nothing Then Return Nothing
        lnk.CssClass = css & If(selected, " active", String.Empty)
        text = If(selected, If(alternateText, text), text)
        lnk.Text = $"{text}{If(counter > 0, $" <sup>{counter}</sup>", String.Empty)}"
        Return lnk
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CurrentUser = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
        ' Anonymous visitors, or users with an Id below 1, get no control at all.
        If CurrentUser Is Nothing OrElse CurrentUser.Id < 1 Then
            Visible = False
        End If
    End Sub

    Protected Sub Like_Click(sender As Object, e As EventArgs)
        ' Toggles the user's like. The count moves by one against the message's previous liked
        ' state, before the new state is copied onto it.
        Dim reader = Social.GetReaderInfo(CurrentUser.Id, Message.Id)
        reader.Liked = Not reader.Liked
        Dim increment = If(Message.Liked, -1, 1)
        Message.Liked = reader.Liked
        Message.LikeCount += increment
        Services.Listagens.Mensagens.UpdateReaders(reader)
        ' Reloading the comments also opens the comment panel.
        LoadComments()
    End Sub
    Protected Sub Flag_Click(sender As Object, e As EventArgs)
        Dim reader = Social.GetReaderInfo(CurrentUser.Id, Message.Id)
        reader.Flagged = Not reader.Flagged
        Dim increment = If(Message.Flagged, -1, 1)
        Message.Flagged = reader.Flagged
        Message.FlagCount += increment
        Services.Listagens.Mensagens.UpdateReaders(reader)
        LoadComments()
    End Sub
    Protected Sub Remove_Click(sender As Object, e As EventArgs)
        Services.Listagens.Mensagens.Delete(Message.Id, PortalPageId)
        ' Hides the control for the rest of this request once the message is deleted.
        Visible = False
    End Sub

    Protected Sub RemoveComment_Click(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, IButtonControl)
        ' Ignores the click unless the button carries a numeric comment id.
        If String.IsNullOrWhiteSpace(btn?.CommandArgument) OrElse Not IsNumeric(btn.CommandArgument) Then Return
        Services.Listagens.Mensagens.Delete(CInt(btn.CommandArgument), PortalPageId)
        ' Clamped so that the count never goes below zero.
        Message.CommentCount = Math.Max(0, Message.CommentCount - 1)
        LoadComments()
    End Sub

    Protected Sub Comment_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtComment.Text) Then Return
        Social.Reply(CurrentUser.Id, Message.Id, txtComment.Text)
        txtComment.Text = String.Empty
        Message.CommentCount += 1
        LoadComments()
    End Sub
    Private Sub LoadComments()
        phComments.Visible = True
        ' Fetches this message's comments, filtered to unread ones when UnreadOnly is set, and
        ' marks them read straight away.
        Dim comments = Social.List(CurrentUser.Id, Now, UnreadOnly, False, False, Nothing, -1, Message.Id)
        Social.MarkRead(CurrentUser.Id, comments.ToArray())
        If comments IsNot Nothing AndAlso comments.Any() Then
            comments = comments.OrderBy(Function(item) item.Created).ToArray()
            ' Reduces the unread counter by the number of listed comments, but never below zero.
            ' With 2 unread and 5 listed, it becomes 0.
            Message.UnreadComments -= Math.Min(comments.Count, Message.UnreadComments)
        End If
        rptComments.DataSource = comments
        rptComments.DataBind()
        ' The "show all" link appears only in unread mode, when there are more comments than the
        ' ones shown.
        phLoadAll.Visible = UnreadOnly AndAlso Message.CommentCount > comments.Count
    End Sub

    Protected Sub Comments_Click(sender As Object, e As EventArgs)
        ' Acts as a toggle. A closed panel, or one that shows only unread comments, switches to
        ' all comments, and an open panel that already shows all of them closes.
        If Not phComments.Visible OrElse UnreadOnly Then
            UnreadOnly = False
            LoadComments()
            Return
        End If
        phComments.Visible = False
    End Sub

    Protected Sub Unread_Click(sender As Object, e As EventArgs)
        UnreadOnly = True
        LoadComments()
    End Sub

    Private Sub rptComments_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptComments.ItemDataBound
        Dim msg = TryCast(e.Item.DataItem, Message)
        If msg Is Nothing Then Return
        Dim msgCommentAvatar = TryCast(e.Item.FindControl("msgCommentAvatar"), ValdaRex.Controls.UserAvatar)
        If msgCommentAvatar IsNot Nothing Then
            msgCommentAvatar.UserId = msg.AuthorId
        End If
        Dim msgComment = TryCast(e.Item.FindControl("msgComment"), Literal)
        If msgComment IsNot Nothing Then
            ' The comment text is HTML-encoded before it is wrapped in a paragraph.
            msgComment.Text = $"<p>{Server.HtmlEncode(msg.Message)}</p>{CreateTimeTag(msg.Created)}"
        End If
        Dim msgRemove = TryCast(e.Item.FindControl("lnkRemoveComment"), LinkButton)
        If msgRemove IsNot Nothing Then
            msgRemove.Text = Globalization.Glossary.GetText("remove", Nothing)
            msgRemove.Attributes.Add("title", $"{Globalization.Glossary.GetText("remove", Nothing)} {MngGlossary.GetText("comment").ToLower()}")
            msgRemove.Visible = Services.Listagens.Mensagens.UserCanDelete(msg.Id, PortalPageId)
            ' The comment id is sent back to RemoveComment_Click through the command argument.
            msgRemove.CommandArgument = msg.Id.ToString()
            ' Uses the same confirmation text as for a message, without the replies clause.
            msgRemove.OnClientClick = $"return confirm('{String.Format(MngGlossary.GetText("removeMessageConfirmation"), String.Empty)}');"
        End If

    End Sub

    Protected Sub LoadPrevious_Click(sender As Object, e As EventArgs)
        UnreadOnly = False
        LoadComments()
    End Sub

    ''' <summary>
    ''' The message is loaded here, not in Page_Load, so that the header reflects the click events
    ''' of this postback.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        LoadMessage()
        MyBase.OnPreRender(e)
    End Sub
End Class
