Imports System.Web.UI.WebControls
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the heir module (Heir1.ConfigPage): the published content, of a page picked in
''' the portal, that the block repeats.
''' </summary>
Partial Public Class HeirConfig
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub HeirConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            btnlist.Text = Glossary.GetText("list", Nothing)
            lblcontent.Text = Glossary.GetText("content", Nothing)
            btnok.Text = Glossary.GetText("ok", Nothing)
            btncancel.Value = Glossary.GetText("cancel", Nothing)
            RestoreValues()
        End If
        Page.Title = Glossary.GetText("configuration", Nothing)
    End Sub

    ''' <summary>
    ''' A block already set shows the page of the content it repeats, with that content chosen.
    ''' </summary>
    Private Sub RestoreValues()
        Dim heir As ValueObjects.Heir = Management.Heir.GetInfo(ContentId)
        If heir Is Nothing Then Return
        Dim inherited As DrataVia.ValdaRex.ValueObjects.PublishedContent = DrataVia.ValdaRex.Management.Content.Published.GetInfo(heir.InheritedContentId)
        If inherited Is Nothing Then Return
        pkpage.InitializeValues(0, 0, inherited.PageId)
        ListContents(inherited.PageId)
        If ddlcontent.Items.FindByValue(CStr(inherited.ContentId)) IsNot Nothing Then
            ddlcontent.SelectedValue = CStr(inherited.ContentId)
        End If
    End Sub

    ''' <summary>
    ''' The page's published contents, each by its title and id; the block itself is left out.
    ''' </summary>
    Private Sub ListContents(pageId As Integer)
        ddlcontent.Items.Clear()
        If pageId = 0 Then Return
        For Each published In DrataVia.ValdaRex.Management.Content.Published.List(pageId, False)
            If published.ContentId = ContentId Then Continue For
            Dim config As DrataVia.ValdaRex.ValueObjects.ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(published.ContentId)
            ddlcontent.Items.Add(New ListItem($"{If(config?.Title, String.Empty)} [{published.ContentId}]".Trim(), CStr(published.ContentId)))
        Next
    End Sub

    Private Sub btnlist_Click(sender As Object, e As EventArgs) Handles btnlist.Click
        ListContents(pkpage.CurrentPage)
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If Not IsNumeric(ddlcontent.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Management.MngGlossary.GetText("selectitem") & "');", True)
            Return
        End If
        ' The block's record is made on its first save and points at the content chosen afterwards.
        Dim heir As ValueObjects.Heir = Management.Heir.GetInfo(ContentId)
        Dim saved As Boolean
        If heir Is Nothing Then
            saved = Management.Heir.Create(New ValueObjects.Heir With {.ContentId = ContentId, .InheritedContentId = CInt(ddlcontent.SelectedValue)}) <> 0
        Else
            heir.InheritedContentId = CInt(ddlcontent.SelectedValue)
            saved = Management.Heir.Update(heir)
        End If
        If saved Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
