Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the poll module (Poll1.ConfigPage): which poll of the page's area the block shows.
''' The block's choice is its poll reference (Poll.Reference), which the module reads by the content id.
''' </summary>
Partial Public Class PollConfig
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub PollConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            lblpoll.Text = Management.MngGlossary.GetText("poll")
            btnok.Text = Glossary.GetText("ok", Nothing)
            btncancel.Value = Glossary.GetText("cancel", Nothing)
            ListPolls()
        End If
        Page.Title = Management.MngGlossary.GetText("poll")
    End Sub

    ''' <summary>
    ''' The polls of the area of the page the block stands on (the page the editor was opened from).
    ''' </summary>
    Private Sub ListPolls()
        ddlpoll.DataTextField = "Question"
        ddlpoll.DataValueField = "Id"
        ddlpoll.DataSource = Management.Poll.List(DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Area.Id)
        ddlpoll.DataBind()
        Dim current As ValueObjects.Poll = Management.Poll.GetInfobyContentId(ContentId)
        If current IsNot Nothing AndAlso ddlpoll.Items.FindByValue(CStr(current.Id)) IsNot Nothing Then
            ddlpoll.SelectedValue = CStr(current.Id)
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim poll As ValueObjects.Poll = Nothing
        If IsNumeric(ddlpoll.SelectedValue) Then poll = Management.Poll.GetInfo(CInt(ddlpoll.SelectedValue))
        If poll Is Nothing Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Management.MngGlossary.GetText("selectitem") & "');", True)
            Return
        End If
        ' The block's reference is made on its first save and points at the poll chosen afterwards.
        Dim reference As ValueObjects.PollContent = Management.Poll.Reference.GetInfo(ContentId)
        Dim saved As Boolean
        If reference Is Nothing Then
            saved = Management.Poll.Reference.Create(New ValueObjects.PollContent With {.ContentId = ContentId, .Poll = poll}) <> 0
        Else
            reference.Poll = poll
            saved = Management.Poll.Reference.Update(reference)
        End If
        If saved Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
