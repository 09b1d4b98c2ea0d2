' Before anything else, the page checks that the caller edits the content whose id is decoded from
' the ID query value. On the first request it then fills the labels and the saved record's fields.
' OK re-reads that record, copies the trimmed boxes into it and saves it, then closes through
' EditorManager1 or shows an alert.
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the window module (Window.ConfigPage): the address the block frames, its
''' description and size, and the names of the query parameters that pass the visitor's name, login and
''' e-mail to that address (blank: not passed).
''' </summary>
Partial Public Class WindowConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Decoded again on each read; loading and saving both find the Window record by it.
    ''' </summary>
    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub WindowConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            ' Response.Redirect ends the request here, so a non-editor neither sees nor saves the
            ' settings.
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        ' Filled only on the first request, so on a postback the boxes keep what the editor typed,
        ' which btnok_Click reads.
        If Not Page.IsPostBack Then
            lbldescription.Text = Glossary.GetText("description", Nothing)
            lblwidth.Text = Glossary.GetText("width", Nothing)
            lblheight.Text = Glossary.GetText("height", Nothing)
            btnok.Text = Glossary.GetText("ok", Nothing)
            btncancel.Value = Glossary.GetText("cancel", Nothing)
            Dim info As ValueObjects.Window = Management.Windows.GetInfo(ContentId)
            If info IsNot Nothing Then
                ' A stored value of Nothing shows as an empty box.
                txturl.Text = If(info.Url, String.Empty)
                txtdescription.Text = If(info.Description, String.Empty)
                txtwidth.Text = If(info.Width, String.Empty)
                txtheight.Text = If(info.Height, String.Empty)
                txtusername.Text = If(info.UserName, String.Empty)
                txtuserlogin.Text = If(info.UserLogin, String.Empty)
                txtuseremail.Text = If(info.UserEmail, String.Empty)
            End If
        End If
        Page.Title = Glossary.GetText("configuration", Nothing)
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Dim info As ValueObjects.Window = Management.Windows.GetInfo(ContentId)
        Dim isNew As Boolean = info Is Nothing
        ' With no record yet, a new one is built with only ContentId set, and it is created rather
        ' than updated.
        If isNew Then info = New ValueObjects.Window With {.ContentId = ContentId}
        info.Url = txturl.Text.Trim()
        info.Description = txtdescription.Text.Trim()
        info.Width = txtwidth.Text.Trim()
        info.Height = txtheight.Text.Trim()
        info.UserName = txtusername.Text.Trim()
        info.UserLogin = txtuserlogin.Text.Trim()
        info.UserEmail = txtuseremail.Text.Trim()
        ' Create returns a number, read as success when not zero; Update returns the Boolean
        ' itself.
        Dim saved As Boolean = If(isNew, Management.Windows.Create(info) <> 0, Management.Windows.Update(info))
        If saved Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
