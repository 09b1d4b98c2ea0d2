' Shows news items as a banner slideshow in a Telerik RadRotator, each item an image link with a
' title and subtitle, plus numbered buttons that jump to a given slide in the browser.
' MetadataCollection defines and caches the width, height, detail page, item count, delay and
' category settings. Page_Load binds through BindList on the first load or on a refresh, and
' otherwise only recreates the buttons. BindList computes the sizes and itemStyle, sets _ViewURL,
' binds the rotator (which raises newsrot_ItemDataBound for each item), and then adds the buttons.
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.Menu
Imports DrataVia.BaseProviders
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.AdminManagement
Imports DrataVia.ValdaRex.ModuleAdministration
Imports DrataVia.GlobalSettings
Imports DrataVia.ValdaRex.BaseModules.Management
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.AccessManagement

Public Class NewsBanner
    Inherits BaseModulesFactory
    Implements ILicensedModule

    Protected WithEvents newsrot As Telerik.Web.UI.RadRotator
    ''' <summary>
    ''' Receives one LinkButton per rotator item from AddNavigationButtons.
    ''' </summary>
    Protected WithEvents ButtonsContainer As Panel
    Private _ViewURL As String
    ''' <summary>
    ''' Inline max-width/max-height style built in BindList and applied to every banner link during
    ''' binding; it is set only on requests that bind.
    ''' </summary>
    Private itemStyle As String
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "26A0A56A-BAE6-45d2-A1F1-BD160B67010B"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "slbanner"
        End Get
    End Property
    Public Overrides Function LicenseOK() As Boolean
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

    ''' <summary>
    ''' Shared lock so that only one thread builds the metadata list when the cache is empty; the
    ''' cache is checked again inside the lock before building.
    ''' </summary>
    Private Shared syncObject As New Object
    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of Metadata)
        Get
            Dim metadkey = "WFCENTRAL.META.NEWSBANNER"

            Dim result As List(Of Metadata) = Management.CentralNoticias.Tools.GetFromCache(metadkey)

            If result Is Nothing Then
                SyncLock syncObject
                    result = Management.CentralNoticias.Tools.GetFromCache(metadkey)
                    If result Is Nothing Then
                        result = New List(Of Metadata)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "width", 500)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "height", 150)
                        AddMetaData(result, Metadata.InputTypes.URL, "detailurl", 0)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "itemcount", 5)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "newsdelay", 5)
                        Dim msv As New Metadata
                        ' Default -1 means no category filter in BindList.
                        msv.DefaultValue = -1
                        msv.InputType = Metadata.InputTypes.Categories
                        msv.PropertyName = "categories"
                        msv.PropertyTitle = "categories"
                        msv.Validation = ""
                        msv.ListItems = New List(Of ListItem)
                        Dim editorias = Management.Editoria.List
                        For ix As Integer = 0 To editorias.Count - 1
                            msv.ListItems.Add(New ListItem(editorias(ix).Nome, editorias(ix).Id))
                        Next
                        result.Add(msv)
                        Management.CentralNoticias.Tools.SaveToCache(metadkey, result, "WFCENTRAL.EDITORIAS.FULLLIST", True)
                    End If
                End SyncLock
            End If
            Return result
        End Get
    End Property

    Public Property Initialized() As Boolean
        Get
            ' A missing ViewState entry reads as False, so the first request binds.
            If ViewState("Initialized") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("Initialized"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("Initialized", value)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Initialized Or Settings.Request.NeedsRefresh Then
            Select Case Settings.Request.Action
                Case RequestSettings.RequestAction.View,
                    RequestSettings.RequestAction.ViewQuery,
                    RequestSettings.RequestAction.NoAction,
                    RequestSettings.RequestAction.Search,
                    RequestSettings.RequestAction.SearchQuery,
                    ModuleActionCollection.ModuleAction.Refresh,
                    ModuleActionCollection.ModuleAction.TestConnector
                    BindList()
            End Select
            Me.Initialized = True
        Else
            ' On requests that do not rebind, the buttons are added again, since controls added in
            ' code are not kept between requests; when BindList runs, it adds them itself.
            AddNavigationButtons()
        End If
        Management.CentralNoticias.Tools.AddCacheDependency()
    End Sub

    Private Sub AddNavigationButtons()
        ' Adds one button per current rotator item, so it has to run after the items exist.
        For Each item As RadRotatorItem In newsrot.Items
            Dim button As LinkButton = CreateLinkButton(item.Index)
            ButtonsContainer.Controls.Add(button)
        Next
    End Sub
    Private Function CreateLinkButton(itemIndex As Integer) As LinkButton
        Dim button As LinkButton = New LinkButton()
        ' Item index 0 gives the text "1", the ID "Button0" and a client click that calls
        ' showItemByIndex(0); returning false stops the postback.
        button.Text = (itemIndex + 1).ToString()
        button.ID = String.Format("Button{0}", itemIndex)
        button.OnClientClick = String.Format("showItemByIndex({0}); return false;", itemIndex)
        button.CssClass = "buttonClass"
        Return button
    End Function

    Private Sub BindList()
        Dim URLPageId As Integer = Me.GetMetaValue("detailurl")
        ' 0 means no detail page is configured, so links use the current page.
        If URLPageId = 0 Then
            URLPageId = Settings.Request.CurrentPage.Id
        End If
        _ViewURL = PortalPage.GetURL(URLPageId) & "?CTRRETURL=" & Encryption.EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID="
        Dim cat As New ArrayList
        If GetMetaValue("categories").ToString <> "-1" Then
            For Each tCat As String In GetMetaValue("categories").ToString.Split(";")
                cat.Add(tCat)
            Next
        End If
        Dim NewsCount As Integer = Me.GetMetaValue("itemcount")
        ' Zero falls back to 10 items.
        If NewsCount = 0 Then NewsCount = 10
        Dim ItemHeight As Integer = GetMetaValue("height")
        If ItemHeight < 10 Then ItemHeight = 10
        Dim ItemWidth As Integer = GetMetaValue("width")
        ' Width and height below 10 are raised to 10; with the defaults of 500 and 150, itemStyle
        ' becomes "max-width:500px;max-height:150px".
        If ItemWidth < 10 Then ItemWidth = 10
        newsrot.ItemHeight = Unit.Pixel(ItemHeight)
        newsrot.Height = Unit.Pixel(ItemHeight)
        newsrot.ItemWidth = Unit.Pixel(ItemWidth)
        newsrot.Width = Unit.Pixel(ItemWidth)
        itemStyle = String.Format("max-width:{0}px;max-height:{1}px", ItemWidth, ItemHeight)
        Dim nld As Integer = Me.GetMetaValue("newsdelay")
        If nld < 1 Then nld = 1
        ' The delay is converted from seconds to milliseconds, with a minimum of 1000.
        newsrot.FrameDuration = nld * 1000
        ' Requests with the search flag off and image filter 0, rather than reading them from
        ' settings as HeadlineScroll does.
        newsrot.DataSource = Management.Noticia.ListNonPaged(False, NewsCount, 0, 1, cat, "", Date.MinValue, Date.MinValue, "", 0)
        newsrot.DataBind()
        ' Buttons are added after DataBind so that newsrot.Items holds the newly bound items.
        AddNavigationButtons()
    End Sub

    Private Function SetURL(Noticia As NoticiaViewModel)
        ' Items with their own page link there; the others use _ViewURL from BindList plus the
        ' encrypted id.
        If Noticia.PageId > 0 Then
            Return PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & Encryption.EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID=" & Encryption.EncNumber(Noticia.Id)
        End If
        Return _ViewURL & Encryption.EncNumber(Noticia.Id)
    End Function

    Private Sub newsrot_ItemDataBound(sender As Object, e As RadRotatorEventArgs) Handles newsrot.ItemDataBound
        ' Items without a data item are skipped; lnkbanner, lblTitle and lblSubtitle are used
        ' without a null check, so the template must contain all three.
        If e.Item.DataItem IsNot Nothing Then
            Dim Noticia = DirectCast(e.Item.DataItem, NoticiaViewModel)
            Dim link = DirectCast(e.Item.FindControl("lnkbanner"), HyperLink)
            Dim title = DirectCast(e.Item.FindControl("lblTitle"), Label)
            Dim subtitle = DirectCast(e.Item.FindControl("lblSubtitle"), Label)
            link.Attributes.Add("style", itemStyle)
            link.NavigateUrl = SetURL(Noticia)
            ' The image URL is the item's news folder path followed by its ImgBanner file name.
            link.ImageUrl = Management.CentralNoticias.Tools.NewsPath(Noticia.Id) & Noticia.ImgBanner
            title.Text = Noticia.Titulo
            subtitle.Text = Noticia.Subtitulo
        End If
    End Sub

End Class
