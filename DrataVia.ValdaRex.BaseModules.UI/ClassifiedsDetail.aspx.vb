Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

''' <summary>
''' The classifieds module's detail window (Classifieds.ShowPopUpClassifiedDetail): shows the ad
''' whose encrypted id ITEMID names, with its image and its further images, from the folder of the
''' page's area (PAGEID), as the module shows its thumbnail.
''' </summary>
Public Class ClassifiedsDetail
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then Exit Sub
        Dim item As ValueObjects.Classifieds = Nothing
        If Not String.IsNullOrEmpty(Request("ITEMID")) Then item = Management.Classifieds.GetInfo(Encryption.DecNumber(Request("ITEMID")))
        If item Is Nothing Then
            pnldetail.Visible = False
            Exit Sub
        End If

        Dim basePath As String = DrataVia.ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id)
        With item
            Page.Title = .Title
            lbltitle.Text = HttpUtility.HtmlEncode(.Title)
            lbldescription.Text = HttpUtility.HtmlEncode(.Description).Replace(vbLf, "<br />")
            ' As the module's list: a price of 0 is "upon request".
            If .Price <> 0 Then
                lblprice.Text = Format(.Price, "Currency")
            Else
                lblprice.Text = MngGlossary.GetText("uprequest")
            End If
            If .PublishDate.HasValue Then lblpublish.Text = DrataVia.Library.DateTime.ToShortDate(.PublishDate.Value)
            lnkusername.Text = HttpUtility.HtmlEncode(.UserName)
            If Not String.IsNullOrEmpty(.UserEmail) Then lnkusername.NavigateUrl = "mailto:" & .UserEmail
            lbluserphone.Text = HttpUtility.HtmlEncode(.UserPhone)
            If String.IsNullOrEmpty(.Image) Then
                imgimage.Visible = False
            Else
                imgimage.ImageUrl = basePath & .Image
            End If
            repimages.DataSource = From img In .Images Order By img.Order Select basePath & img.Image
            repimages.DataBind()
        End With
    End Sub

End Class
