Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the HTML view module (HTMLView.ConfigPage), opened by the content's frame in the
''' page editor with the content's encrypted ID. It edits the block's HTML, which the module writes on
''' the page as it is.
''' </summary>
Partial Public Class HTMLViewNew
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub HTMLViewNew_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as the content's other settings pages
        ' (ModuleConfig) check.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            btnok.Text = Glossary.GetText("ok", Nothing)
            btncancel.Value = Glossary.GetText("cancel", Nothing)
            Dim info As ValueObjects.HtmlView = Management.HTMLView.GetInfo(ContentId)
            If info IsNot Nothing Then
                edtContent.Content = If(info.Content, String.Empty)
            End If
        End If
        Page.Title = Glossary.GetText("content", Nothing)
    End Sub

    ''' <summary>
    ''' The block's record is made on its first save and updated afterwards; the editor closes and
    ''' the page below it reloads only when the save succeeds.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim info As ValueObjects.HtmlView = Management.HTMLView.GetInfo(ContentId)
        Dim saved As Boolean
        If info Is Nothing Then
            saved = Management.HTMLView.Create(New ValueObjects.HtmlView With {.ContentId = ContentId, .Content = edtContent.Content}) <> 0
        Else
            info.Content = edtContent.Content
            saved = Management.HTMLView.Update(info)
        End If
        If saved Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
