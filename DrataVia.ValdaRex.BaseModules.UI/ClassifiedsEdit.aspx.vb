Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' Edit page of the classifieds module (Classifieds.ascx): adds an ad to the content (ID), or edits
''' the one whose encrypted id the module's edit link passes (ITEMID). The ad's image, thumbnail
''' and further images are kept in its folder CLASSIFIED_{Id}/ of the page's area, where the module
''' shows them from and deletes them; an image added to a new ad stores the ad first. It closes and
''' refreshes the portal page (EditorManager.CloseRefresh).
''' </summary>
Public Class ClassifiedsEdit
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    ''' <summary>
    ''' 0 while the ad is new.
    ''' </summary>
    Private Property ClassifiedId() As Integer
        Get
            If ViewState("ClassifiedId") Is Nothing Then Return 0
            Return CInt(ViewState("ClassifiedId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("ClassifiedId", value)
        End Set
    End Property

    ''' <summary>
    ''' The page's area folder, which the ad's image paths are relative to.
    ''' </summary>
    Protected ReadOnly Property BasePath As String
        Get
            Return DrataVia.ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' As the module's other editing pages (ModuleConfig.aspx), for the content's editors only.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not IsPostBack Then
            TrataRegionalization()
            If Not String.IsNullOrEmpty(Request("ITEMID")) Then ClassifiedId = Encryption.DecNumber(Request("ITEMID"))
            If ClassifiedId > 0 Then
                RestoreValues()
            Else
                dtpublish.SelectedDate = Today
            End If
        End If
        Page.Title = Glossary.GetText("title")
    End Sub

    Private Sub TrataRegionalization()
        lbltitle.Text = Glossary.GetText("title")
        lbldescription.Text = Glossary.GetText("description")
        lblusername.Text = Glossary.GetText("name")
        lbluseremail.Text = Glossary.GetText("email")
        lblpublish.Text = MngGlossary.GetText("pubdate")
        lblimage.Text = Glossary.GetText("image")
        lblimages.Text = MngGlossary.GetText("items")
        reqtitle.ErrorMessage = Glossary.GetText("required")
        valprice.ErrorMessage = Glossary.GetText("errnumber")
        btnaddimage.Text = MngGlossary.GetText("add")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Private Sub RestoreValues()
        Dim item As ValueObjects.Classifieds = Management.Classifieds.GetInfo(ClassifiedId)
        If item Is Nothing Then
            ClassifiedId = 0
            Exit Sub
        End If
        With item
            txttitle.Text = .Title
            txtdescription.Text = .Description
            txtusername.Text = .UserName
            txtuseremail.Text = .UserEmail
            txtuserphone.Text = .UserPhone
            dtpublish.SelectedDate = .PublishDate
            ' A price of 0 is the module's "upon request".
            If .Price <> 0 Then txtprice.Text = CStr(.Price)
        End With
        ShowImages(item)
    End Sub

    Private Sub ShowImages(ByVal item As ValueObjects.Classifieds)
        lnkimage.Text = item.Image
        lnkimage.NavigateUrl = BasePath & item.Image
        lnkthumbnail.Text = item.Thumbnail
        lnkthumbnail.NavigateUrl = BasePath & item.Thumbnail
        grdimages.DataSource = item.Images
        grdimages.DataBind()
    End Sub

    ''' <summary>
    ''' Saves an uploaded file in the ad's folder (subfolder is a folder within it, or empty) and answers
    ''' its path relative to the area, as the ad keeps it.
    ''' </summary>
    Private Function SaveImage(ByVal upload As FileUpload, ByVal item As ValueObjects.Classifieds, ByVal subfolder As String) As String
        Dim relative As String = String.Format("CLASSIFIED_{0}/{1}", item.Id, subfolder)
        Folders.Create(Server.MapPath(BasePath & relative), Nothing)
        relative &= IO.Path.GetFileName(upload.FileName)
        upload.SaveAs(Server.MapPath(BasePath & relative))
        Return relative
    End Function

    ''' <summary>
    ''' Stores the ad with the page's values and the image and thumbnail uploaded; answers it, or
    ''' Nothing when it could not be stored.
    ''' </summary>
    Private Function SaveAd() As ValueObjects.Classifieds
        For Each upload As FileUpload In {fupimage, fupthumbnail, fupnewimage}
            If upload.HasFile AndAlso Not Settings.Readers.IsExtentionValid(upload.FileName) Then
                ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("filenotallowed") & "');", True)
                Return Nothing
            End If
        Next

        Dim item As ValueObjects.Classifieds = Nothing
        If ClassifiedId > 0 Then item = Management.Classifieds.GetInfo(ClassifiedId)
        Dim isNew As Boolean = item Is Nothing
        If isNew Then item = New ValueObjects.Classifieds With {.ContentId = ContentId, .Image = "", .Thumbnail = "", .Images = New List(Of ClassifiedImage)}
        With item
            .Title = txttitle.Text
            .Description = txtdescription.Text
            .UserName = txtusername.Text
            .UserEmail = txtuseremail.Text
            .UserPhone = txtuserphone.Text
            .PublishDate = dtpublish.SelectedDate
            .Price = If(txtprice.Text.Trim() = "", 0, CDbl(txtprice.Text))
        End With

        Dim saved As Boolean
        If isNew Then
            saved = Management.Classifieds.Create(item) > 0
        Else
            saved = Management.Classifieds.Update(item)
        End If
        If Not saved Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errinsert") & "');", True)
            Return Nothing
        End If
        ClassifiedId = item.Id

        ' The folder is named by the ad's id, which a new ad has once it is stored.
        If fupimage.HasFile OrElse fupthumbnail.HasFile Then
            If fupimage.HasFile Then item.Image = SaveImage(fupimage, item, "")
            If fupthumbnail.HasFile Then item.Thumbnail = SaveImage(fupthumbnail, item, "thumbs/")
            Management.Classifieds.Update(item)
        End If
        Return item
    End Function

    Protected Sub btnaddimage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnaddimage.Click
        If Not Page.IsValid OrElse Not fupnewimage.HasFile Then Exit Sub
        Dim item As ValueObjects.Classifieds = SaveAd()
        If item Is Nothing Then Exit Sub

        If item.Images Is Nothing Then item.Images = New List(Of ClassifiedImage)
        item.Images.Add(New ClassifiedImage With {.Order = item.Images.Count + 1, .Image = SaveImage(fupnewimage, item, ""), .ClassifiedAd = item})
        If Not Management.Classifieds.Update(item) Then
            ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("erritemadd") & "');", True)
        End If
        ShowImages(Management.Classifieds.GetInfo(ClassifiedId))
    End Sub

    Private Sub grdimages_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) Handles grdimages.RowCommand
        If e.CommandName <> "DeleteImage" Then Exit Sub
        Dim item As ValueObjects.Classifieds = Management.Classifieds.GetInfo(ClassifiedId)
        Dim image As ClassifiedImage = item.Images.FirstOrDefault(Function(i) i.Id = CInt(e.CommandArgument))
        If image IsNot Nothing Then
            Files.DeleteFile(Server.MapPath(BasePath & image.Image), Nothing)
            ' The ad's images are deleted with it as orphans (DMPCascade.DeleteOrphan).
            item.Images.Remove(image)
            Management.Classifieds.Update(item)
        End If
        ShowImages(Management.Classifieds.GetInfo(ClassifiedId))
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Exit Sub
        If SaveAd() Is Nothing Then Exit Sub
        EditorManager1.CloseRefresh()
    End Sub

End Class
