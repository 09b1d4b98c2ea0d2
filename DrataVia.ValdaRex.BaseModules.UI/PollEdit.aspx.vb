' Edits one poll and its answers in an admin dialog, keeping the poll's id and its area's id in
' view state across postbacks. The first load checks admin access, reads the area and poll ids
' from the query string, fills the labels and result-kind list, then restores the stored poll's
' fields and answers. The add-answer and OK buttons both go through SavePoll, which creates the
' poll on first use and records its id, so later clicks update that poll instead of creating
' another. After each answer add or delete, the grid is rebound from a fresh load of the stored
' poll.
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Dialog of the polls' list (Poll.aspx): adds a poll to the area whose encrypted id the list
''' passes (AREAID), or edits the poll it passes (Id), with its answers. An answer is added to the
''' stored poll (a new poll is stored first) and deleted from it at once; OK stores the poll and
''' closes through CloseAndRebind, which has the list rebind.
''' </summary>
Public Class PollEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' 0 while the poll is new.
    ''' </summary>
    Private Property PollId() As Integer
        Get
            ' A missing entry reads as 0, so a first load with no Id query value leaves the dialog
            ' in add mode.
            If ViewState("PollId") Is Nothing Then Return 0
            Return CInt(ViewState("PollId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PollId", value)
        End Set
    End Property

    ''' <summary>
    ''' Read from AREAID on the first load only; view state carries it to the postback where
    ''' SavePoll creates the poll in that area.
    ''' </summary>
    Private Property AreaId() As Integer
        Get
            If ViewState("AreaId") Is Nothing Then Return 0
            Return CInt(ViewState("AreaId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("AreaId", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/Poll/Poll.aspx")
            ' AreaId must be set here, before the image destination paths below are chosen from
            ' it.
            If Not String.IsNullOrEmpty(Request("AREAID")) Then AreaId = Encryption.DecNumber(Request("AREAID"))
            TrataRegionalization()
            ' The images are the area's, where the poll module shows them from.
            If AreaId > 0 Then
                imgpoll.DestinationPath = DrataVia.ValdaRex.Management.Area.GetPath(AreaId)
                imganswer.DestinationPath = imgpoll.DestinationPath
            End If
            If Not String.IsNullOrEmpty(Request("Id")) Then
                RestoreValues(Encryption.DecNumber(Request("Id")))
            End If
        End If
        Page.Title = MngGlossary.GetText("poll")
    End Sub

    ''' <summary>
    ''' Runs only on the first load: the result-kind items are appended, so running it again on a
    ''' postback would add them a second time.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblquestion.Text = MngGlossary.GetText("question")
        lblmessage.Text = MngGlossary.GetText("message")
        lblimage.Text = Glossary.GetText("image")
        lblgraphtype.Text = Glossary.GetText("layout")
        chkpublished.Text = Glossary.GetText("published")
        lblgraphwidth.Text = Glossary.GetText("width")
        lblgraphheight.Text = Glossary.GetText("height")
        lblanswer.Text = Glossary.GetText("text")
        lblanswermessage.Text = MngGlossary.GetText("message")
        lblanswerimage.Text = Glossary.GetText("image")
        reqquestion.ErrorMessage = Glossary.GetText("required")
        reqanswer.ErrorMessage = Glossary.GetText("required")
        For Each val As CompareValidator In {valcolumns, valgraphwidth, valgraphheight}
            val.ErrorMessage = Glossary.GetText("errnumber")
        Next
        btnaddanswer.Text = MngGlossary.GetText("add")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        ' The result kinds the poll module draws (Poll1.ShowResult).
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("noresults"), "0"))
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("table"), "1"))
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("horizontalbars"), "2"))
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("piechart"), "3"))
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("verticalbars"), "4"))
        ddlgraphtype.Items.Add(New ListItem(MngGlossary.GetText("donut"), "5"))

        ' Headers are set by position, so grid column 0 must be the answer text and column 1 the
        ' vote count.
        grdanswers.Columns(0).HeaderText = Glossary.GetText("text")
        grdanswers.Columns(1).HeaderText = MngGlossary.GetText("vote")
    End Sub

    Private Sub RestoreValues(ByVal Id As Integer)
        Dim item As ValueObjects.Poll = Management.Poll.GetInfo(Id)
        ' A missing poll leaves PollId at 0, so the dialog then adds a new poll instead of editing
        ' one.
        If item Is Nothing OrElse item.Id < 1 Then Exit Sub
        PollId = item.Id
        With item
            txtquestion.Text = .Question
            txtmessage.Text = .Message
            imgpoll.ImageName = .Image
            txtalttext.Text = .AltText
            ' The value must be one of "0" to "5" added by TrataRegionalization, which is why that
            ' runs before RestoreValues in Page_Load.
            ddlgraphtype.SelectedValue = CStr(.GraphType)
            chkunique.Checked = .Unique
            txtcolumns.Text = CStr(.Columns)
            chkpublished.Checked = .Published
            txtgraphwidth.Text = CStr(.GraphWidth)
            txtgraphheight.Text = CStr(.GraphHeight)
        End With
        BindAnswers(item)
    End Sub

    Private Sub BindAnswers(ByVal item As ValueObjects.Poll)
        grdanswers.DataSource = item.Answers
        grdanswers.DataBind()
    End Sub

    ''' <summary>
    ''' Stores the poll with the dialog's values: a new poll of the area is created, so that its
    ''' answers can be added to it. Answers False when it could not be stored.
    ''' </summary>
    Private Function SavePoll() As Boolean
        Dim item As ValueObjects.Poll
        If PollId > 0 Then
            item = Management.Poll.GetInfo(PollId)
            ' A poll gone from the store gives False, and the callers then show the insert error.
            If item Is Nothing Then Return False
        Else
            ' Voted holds the ids of the users who voted; the module splits it.
            item = New ValueObjects.Poll With {.AreaId = AreaId, .Voted = "", .Answers = New List(Of PollAnswer)}
        End If

        With item
            .Question = txtquestion.Text
            .Message = txtmessage.Text
            .Image = imgpoll.ImageName
            .AltText = txtalttext.Text
            ' The list only holds "0" to "5", so this conversion always fits a Short.
            .GraphType = CShort(ddlgraphtype.SelectedValue)
            .Unique = chkunique.Checked
            ' Val reads the leading number and gives 0 for empty or non-numeric text: "3 cols"
            ' becomes 3 and "" becomes 0; a value above 32767 makes CShort throw.
            .Columns = CShort(Val(txtcolumns.Text))
            .Published = chkpublished.Checked
            .GraphWidth = CInt(Val(txtgraphwidth.Text))
            .GraphHeight = CInt(Val(txtgraphheight.Text))
        End With

        ' An existing poll is updated, and Update's Boolean is the result.
        If PollId > 0 Then Return Management.Poll.Update(item)
        ' After a positive result, item.Id is taken as the new poll's id and kept in PollId, so
        ' the next add or OK updates this poll.
        If Management.Poll.Create(item) > 0 Then
            PollId = item.Id
            Return True
        End If
        Return False
    End Function

    Protected Sub btnaddanswer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnaddanswer.Click
        ' The poll is stored with the answer, so both are validated.
        Page.Validate("Poll")
        Page.Validate("Answer")
        ' IsValid here covers both groups validated just above.
        If Not Page.IsValid Then Exit Sub
        If Not SavePoll() Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If

        ' Reloaded so that the new answer joins the stored answer list, including answers saved by
        ' earlier clicks.
        Dim item As ValueObjects.Poll = Management.Poll.GetInfo(PollId)
        If item.Answers Is Nothing Then item.Answers = New List(Of PollAnswer)
        ' Votes start at 0, and the answer refers back to its poll through Poll.
        item.Answers.Add(New PollAnswer With {.Answer = txtanswer.Text, .Message = txtanswermessage.Text, .Image = imganswer.ImageName, .AltText = txtansweralt.Text, .Votes = 0, .Poll = item})
        ' A failed update still clears the answer fields and rebinds the grid below.
        If Not Management.Poll.Update(item) Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
        End If

        txtanswer.Text = String.Empty
        txtanswermessage.Text = String.Empty
        txtansweralt.Text = String.Empty
        imganswer.ImageName = ""
        ' Rebinding from a fresh load shows the answers as stored, not as held in this request.
        BindAnswers(Management.Poll.GetInfo(PollId))
    End Sub

    Private Sub grdanswers_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) Handles grdanswers.RowCommand
        ' Any other grid command is ignored.
        If e.CommandName <> "DeleteAnswer" Then Exit Sub
        ' The row's CommandArgument is taken as the answer id; the answer is deleted from the
        ' store at once, before OK is pressed.
        Management.Poll.DeleteAnswer(CInt(e.CommandArgument))
        BindAnswers(Management.Poll.GetInfo(PollId))
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub
        ' OK stores only the poll's own fields; its answers were already stored by their own
        ' clicks.
        If Not SavePoll() Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Exit Sub
        End If
        ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
    End Sub

End Class
