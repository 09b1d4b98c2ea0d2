' Renders a rotating list of news headlines in a Telerik RadRotator, with each module instance
' configured through metadata settings. MetadataCollection defines those settings and caches the
' definition list. Page_Load decides, on the first load or on a refresh, whether to call BindList.
' BindList reads the settings, builds the base detail URL and binds the news list to the rotator.
' Binding raises newsrot_ItemDataBound once per item, which fills the template controls and builds
' each link through SetURL, which in turn needs the _ViewURL that BindList stores before binding.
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
Imports DrataVia.ValdaRex.AccessManagement.ValdaRex.Pages
Public Class HeadlineScroll
    Inherits BaseModulesFactory
    Implements ILicensedModule

    ''' <summary>
    ''' Declared WithEvents so that newsrot_ItemDataBound handles its ItemDataBound event; its
    ''' height and frame duration are set in BindList.
    ''' </summary>
    Protected WithEvents newsrot As Telerik.Web.UI.RadRotator
    ''' <summary>
    ''' Detail page URL ending in an empty CTRNOTID parameter; BindList sets it before DataBind, and
    ''' SetURL appends the encrypted news id to it.
    ''' </summary>
    Private _ViewURL As String
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "849FE664-1C65-46e0-81C1-6471AE2C218F"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "scrollhdl"
        End Get
    End Property
    ''' <summary>
    ''' Asks the license manager whether a fixed feature id is licensed; NewsBanner checks the same
    ''' id.
    ''' </summary>
    Public Overrides Function LicenseOK() As Boolean
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

    ''' <summary>
    ''' Shared by all instances so that only one thread at a time builds the metadata list when the
    ''' cache is empty.
    ''' </summary>
    Private Shared syncObject As New Object
    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of Metadata)
        Get
            Dim metadkey = "WFCENTRAL.META.HEADSCROLL"

            ' Uses a check-lock-check pattern: the cache is read first without the lock, then read
            ' again inside it, so threads that waited on the lock reuse the list built by the
            ' first thread instead of building and saving it again.
            Dim result As List(Of Metadata) = Management.CentralNoticias.Tools.GetFromCache(metadkey)

            If result Is Nothing Then
                SyncLock syncObject
                    result = Management.CentralNoticias.Tools.GetFromCache(metadkey)
                    If result Is Nothing Then
                        result = New List(Of Metadata)
                        ' Each AddMetaData call gives the input type, setting name and default
                        ' value; BindList and the item binding read these same names back through
                        ' GetMetaValue.
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "searchenabled", False)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "itemcount", 1)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "itemheight", 100)
                        AddMetaData(result, Metadata.InputTypes.NumericInput, "newsdelay", 5)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showtitle", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showsubtitle", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showdate", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showtime", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showsource", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showauthor", True)
                        AddMetaData(result, Metadata.InputTypes.BooleanInput, "showimage", True)
                        ' Default 0 means no page was chosen, which BindList turns into the
                        ' current page.
                        AddMetaData(result, Metadata.InputTypes.URL, "detailurl", 0)
                        Dim msv As New Metadata
                        ' Option values 0, 1 and 2 are passed unchanged as the last argument of
                        ' Noticia.ListNonPaged in BindList.
                        msv.DefaultValue = 0
                        msv.InputType = Metadata.InputTypes.ExplicitOptions
                        msv.PropertyName = "headlineimg"
                        msv.PropertyTitle = "headlineimg"
                        msv.Validation = ""
                        msv.ListItems = New List(Of ListItem)
                        msv.ListItems.Add(New ListItem(MngGlossary.GetText("optionany"), 0))
                        msv.ListItems.Add(New ListItem(MngGlossary.GetText("withimages"), 1))
                        msv.ListItems.Add(New ListItem(MngGlossary.GetText("noimages"), 2))
                        result.Add(msv)
                        msv = New Metadata
                        ' Default -1 means no category filter; BindList skips filtering when the
                        ' stored value is the string "-1".
                        msv.DefaultValue = -1
                        msv.InputType = Metadata.InputTypes.Categories
                        msv.PropertyName = "categories"
                        msv.PropertyTitle = "categories"
                        msv.Validation = ""
                        msv.ListItems = New List(Of ListItem)
                        Dim editorias = Management.Editoria.List
                        ' Each option shows a category's Nome and stores its Id.
                        For ix As Integer = 0 To editorias.Count - 1
                            msv.ListItems.Add(New ListItem(editorias(ix).Nome, editorias(ix).Id))
                        Next
                        result.Add(msv)
                        ' The category options are built only here, so later calls reuse the
                        ' cached list, with the categories as they were when it was built, for as
                        ' long as the entry stays in the cache.
                        Management.CentralNoticias.Tools.SaveToCache(metadkey, result, "WFCENTRAL.EDITORIAS.FULLLIST", True)
                    End If
                End SyncLock
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the flag survives postbacks of the same page; a missing entry reads as
    ''' False, so the first request binds.
    ''' </summary>
    Public Property Initialized() As Boolean
        Get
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
        ' Binds only on the first load or when the request asks for a refresh, and only for the
        ' listed actions; Initialized is set even when no listed action matched, so later
        ' postbacks skip binding unless NeedsRefresh is set.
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
        End If
        ' Runs on every load, whether or not the list was bound.
        Management.CentralNoticias.Tools.AddCacheDependency()
    End Sub
    Private Sub BindList()

        ' 0 means no detail page is configured, so links point back to the current page.
        Dim URLPageId As Integer = Me.GetMetaValue("detailurl")
        If URLPageId = 0 Then
            URLPageId = Settings.Request.CurrentPage.Id
        End If
        ' Ends with an empty CTRNOTID value so SetURL can append each item's encrypted id; the
        ' return URL is encrypted into CTRRETURL.
        _ViewURL = PortalPage.GetURL(URLPageId) & "?CTRRETURL=" & Encryption.EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID="

        Dim cat As New ArrayList
        ' A stored value such as "3;7" becomes the filter list {"3", "7"}; "-1" leaves the list
        ' empty.
        If GetMetaValue("categories").ToString <> "-1" Then
            For Each tCat As String In GetMetaValue("categories").ToString.Split(";")
                cat.Add(tCat)
            Next
        End If
        Dim NewsCount As Integer = Me.GetMetaValue("itemcount")
        ' Zero falls back to 10 items; other values are passed on as stored.
        If NewsCount = 0 Then NewsCount = 10
        Dim ItemHeight As Integer = GetMetaValue("itemheight")
        ' Heights below 10 are raised to 10, so a stored 4 becomes 10; the rotator and each item
        ' get the same pixel height.
        If ItemHeight < 10 Then ItemHeight = 10
        newsrot.ItemHeight = Unit.Pixel(ItemHeight)
        newsrot.Height = Unit.Pixel(ItemHeight)
        Dim nld As Integer = Me.GetMetaValue("newsdelay")
        ' The delay is stored in seconds and converted to milliseconds, so 5 gives 5000; values
        ' below 1 become 1 second.
        If nld < 1 Then nld = 1
        newsrot.FrameDuration = nld * 1000
        ' DataBind has to come after _ViewURL is set, because it raises ItemDataBound for each
        ' item, and that handler builds links through SetURL.
        newsrot.DataSource = Management.Noticia.ListNonPaged(Me.GetMetaValue("searchenabled"), NewsCount, 1, 0, cat, "", Date.MinValue, Date.MinValue, "", Me.GetMetaValue("headlineimg"))
        newsrot.DataBind()
    End Sub

    ''' <summary>
    ''' Uses the news item's own page when it has one (PageId &gt; 0), with the same CTRRETURL and
    ''' CTRNOTID parameters; otherwise appends the encrypted id to the _ViewURL prepared by
    ''' BindList.
    ''' </summary>
    Private Function SetURL(Noticia As NoticiaViewModel)
        If Noticia.PageId > 0 Then
            Return PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & Encryption.EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID=" & Encryption.EncNumber(Noticia.Id)
        End If
        Return _ViewURL & Encryption.EncNumber(Noticia.Id)
    End Function

    ''' <summary>
    ''' Runs once per bound item. Each template control is looked up by id and skipped when absent,
    ''' so a template may omit any of them, and each control is shown or hidden according to its
    ''' setting.
    ''' </summary>
    Private Sub newsrot_ItemDataBound(sender As Object, e As RadRotatorEventArgs) Handles newsrot.ItemDataBound
        Dim Noticia = DirectCast(e.Item.DataItem, NoticiaViewModel)
        Dim link = DirectCast(e.Item.FindControl("lnkimage"), HyperLink)
        If link IsNot Nothing Then
            ' The image shows only when it is enabled and the item has an ImgOlho file name, which
            ' is appended to the item's news folder path.
            If Me.GetMetaValue("showimage") AndAlso Not String.IsNullOrEmpty(Noticia.ImgOlho) Then
                link.Visible = True
                link.NavigateUrl = SetURL(Noticia)
                link.ImageUrl = Management.CentralNoticias.Tools.NewsPath(Noticia.Id) & Noticia.ImgOlho

            Else
                link.Visible = False
            End If
        End If
        Dim lbl = DirectCast(e.Item.FindControl("lbldata"), Label)
        If lbl IsNot Nothing Then
            If Me.GetMetaValue("showdate") Then
                lbl.Visible = True
                lbl.Text = DateTime.ToShortDate(Noticia.Criacao)
            Else
                lbl.Visible = False
            End If
        End If
        lbl = DirectCast(e.Item.FindControl("lblHora"), Label)
        If lbl IsNot Nothing Then
            If Me.GetMetaValue("showtime") Then
                lbl.Visible = True
                ' Separators: the time gets " - " only after a shown date, the source after a
                ' shown date or time, and the author after a shown date, time or source; with date
                ' and time on and source and author off, the line reads date, " - ", time.
                If Me.GetMetaValue("showdate") Then
                    lbl.Text = " - "
                Else
                    lbl.Text = ""
                End If
                lbl.Text &= Noticia.Criacao.ToShortTimeString
            Else
                lbl.Visible = False
            End If
        End If
        lbl = DirectCast(e.Item.FindControl("lblFonte"), Label)
        If lbl IsNot Nothing Then
            If Me.GetMetaValue("showsource") AndAlso Not String.IsNullOrEmpty(Noticia.Fonte) Then
                If Boolean.Parse(Me.GetMetaValue("showdate")) Or Boolean.Parse(Me.GetMetaValue("showtime")) Then
                    lbl.Text = " - "
                Else
                    lbl.Text = ""
                End If
                lbl.Visible = True
                lbl.Text &= Noticia.Fonte
            Else
                lbl.Visible = False
            End If
        End If
        lbl = DirectCast(e.Item.FindControl("lblAuthor"), Label)
        If lbl IsNot Nothing Then
            If Me.GetMetaValue("showauthor") Then
                lbl.Visible = True
                If Boolean.Parse(Me.GetMetaValue("showdate")) Or Boolean.Parse(Me.GetMetaValue("showtime")) Or Boolean.Parse(Me.GetMetaValue("showsource")) Then
                    lbl.Text = " - "
                Else
                    lbl.Text = ""
                End If
                ' The author name comes from the user record for Criador; an unknown user shows
                ' N/A.
                Dim Usuario = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(Noticia.Criador)
                If Usuario IsNot Nothing Then
                    lbl.Text &= Usuario.FullName
                Else
                    lbl.Text &= "N/A"
                End If
            Else
                lbl.Visible = False
            End If
        End If
        link = DirectCast(e.Item.FindControl("lnktitulo"), HyperLink)
        If link IsNot Nothing Then
            If Me.GetMetaValue("showtitle") Then
                link.Visible = True
                link.NavigateUrl = SetURL(Noticia)
                link.Text = Noticia.Titulo
            Else
                link.Visible = False
            End If
        End If
        lbl = DirectCast(e.Item.FindControl("lblSubTitulo"), Label)
        If lbl IsNot Nothing Then
            If Me.GetMetaValue("showsubtitle") AndAlso Not String.IsNullOrEmpty(Noticia.Subtitulo) Then
                lbl.Visible = True
                lbl.Text = Noticia.Subtitulo
            Else
                lbl.Visible = False
            End If
        End If
        link = DirectCast(e.Item.FindControl("lnkolho"), HyperLink)
        If link IsNot Nothing Then
            ' Shown whenever the item has OlhoNoticia text; no setting controls it.
            If Not String.IsNullOrEmpty(Noticia.OlhoNoticia) Then
                link.Visible = True
                link.NavigateUrl = SetURL(Noticia)
                link.Text = Noticia.OlhoNoticia
            Else
                link.Visible = False
            End If
        End If
    End Sub

End Class
