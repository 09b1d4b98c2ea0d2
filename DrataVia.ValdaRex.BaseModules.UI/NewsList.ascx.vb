' Renders a configurable list of news items in a data list, with optional paging, a "see more"
' link and per-item fields switched on or off by settings whose names, types and defaults are
' declared in MetadataCollection. On a first request, or when the request asks for a refresh,
' Page_Load builds the link targets and the category filter (MontaTela), then applies filters from
' the query string (TrataQueryBusca), then binds (BindList). That order matters: MontaTela resets
' Categorias through SetCategories, so running it after TrataQueryBusca would discard a CATEGORY
' filter. Filters, URLs and the page index live in ViewState, so pager postbacks rebind with the
' same filters without rerunning setup. Each row is shaped in dlNews_ItemDataBound, and PreRender
' can reapply a search string taken from the request context and rebind.
Imports DrataVia.ValdaRex.ValueObjects.Modules

Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports DrataVia.Library.Encryption
Imports System.Collections.Generic
Imports DrataVia.ValdaRex.ValueObjects
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports DrataVia.AccessManagement
Imports DrataVia.BaseProviders.GenericDataAccess
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library.ContextManagement
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports PortalPage = DrataVia.ValdaRex.Management.PortalPage

''' <summary>
''' Licensing is checked through LicenseOK, which asks the license manager about one fixed feature
''' identifier.
''' </summary>
Public Class NewsList
    Inherits DrataVia.ValdaRex.BaseModules.UI.BaseModulesFactory
    Implements ILicensedModule
    ''' <summary>
    ''' Shared by every instance, so concurrent requests that miss the cache build the metadata list
    ''' only once.
    ''' </summary>
    Private Shared syncObject As New Object

    ''' <summary>
    ''' Starts fifty years back so that, with groupbydate on, the first bound item almost surely
    ''' differs from it and gets a date header. It then tracks the day of the last header shown
    ''' during binding.
    ''' </summary>
    Private currentDate As Date = Now.AddYears(-50)

#Region "Properties"
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "2DD09622-6CA3-4ae7-8833-225066C60735"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "newslist"
        End Get
    End Property

    Public Overrides Function LicenseOK() As Boolean
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim result As List(Of Metadata)
            ' The first lookup runs without the lock, and the second one inside the lock skips the
            ' rebuild when another thread finished it meanwhile.
            result = CType(Management.CentralNoticias.Tools.GetFromCache("WFCENTRAL.META.NEWSLIST.MODULE"), List(Of Metadata))
            If result Is Nothing Then
                SyncLock syncObject
                    result = CType(Management.CentralNoticias.Tools.GetFromCache("WFCENTRAL.META.NEWSLIST.MODULE"), List(Of Metadata))

                    If result Is Nothing Then
                        result = New List(Of Metadata)
                        ' Each call registers a setting name, input type and default. GetMetaValue
                        ' reads these same names throughout this class, so a rename here must be
                        ' matched there.
                        AddMetaData(result, Metadata.InputTypes.Int32, "itemcount", 10)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "enablepaging", False)
                        AddMetaData(result, Metadata.InputTypes.Int32, "columns", 1)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showtitle", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showsubtitle", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showdate", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showtime", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "groupbydate", False)

                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showsource", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showauthor", True)

                        AddMetaData(result, Metadata.InputTypes.Simplestring, "seemoretxt", "")

                        ' Built by hand because it needs list items. The chosen value (0, 1 or 2)
                        ' is passed unchanged as the headlines argument of the list queries in
                        ' BindList.
                        Dim oMeta As Metadata
                        oMeta.DefaultValue = 0
                        oMeta.InputType = Metadata.InputTypes.DropDownList
                        oMeta.PropertyName = "headlines"
                        oMeta.PropertyTitle = "headlines"
                        oMeta.Validation = ""
                        oMeta.ListItems = New List(Of System.Web.UI.WebControls.ListItem)
                        oMeta.ListItems.Add(New System.Web.UI.WebControls.ListItem("Indiferente", 0))
                        oMeta.ListItems.Add(New System.Web.UI.WebControls.ListItem("Marcados", 1))
                        oMeta.ListItems.Add(New System.Web.UI.WebControls.ListItem("Não marcados", 2))
                        result.Add(oMeta)

                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "showheadline", True)
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "headlineimg", True)

                        ' Tela de detalhe
                        AddMetaData(result, Metadata.InputTypes.PageID, "detailurl", 0)
                        ' A value of 0 for either page setting means the current page, as
                        ' MontaTela resolves it.
                        AddMetaData(result, Metadata.InputTypes.PageID, "listurl", 0)

                        ' When this is true, Page_Load hides the whole control on any request that
                        ' carries CTRNOTID.
                        AddMetaData(result, Metadata.InputTypes.TrueFalse, "hidefordetails", True)

                        ' The default of -1 means no category filter. SetCategories treats any
                        ' other value as ids separated by semicolons.
                        oMeta = New Metadata
                        oMeta.DefaultValue = -1
                        oMeta.InputType = Metadata.InputTypes.ComboBoxList
                        oMeta.PropertyName = "categories"
                        oMeta.PropertyTitle = "categories"
                        oMeta.Validation = ""
                        oMeta.ListItems = New List(Of System.Web.UI.WebControls.ListItem)
                        Dim col As IEnumerable(Of ValueObjects.Editoria)
                        ' One list item per category, with its name as text and its id as value,
                        ' so the option reflects the category list at the time the cache entry was
                        ' built.
                        col = Management.Editoria.List()
                        For myCount As Integer = 0 To col.Count - 1
                            oMeta.ListItems.Add(New System.Web.UI.WebControls.ListItem(col(myCount).Nome, col(myCount).Id))
                        Next
                        result.Add(oMeta)
                        ' The category list's cache key is passed alongside because the categories
                        ' option embeds that list.
                        Management.CentralNoticias.Tools.SaveToCache("WFCENTRAL.META.NEWSLIST.MODULE", result, "WFCENTRAL.EDITORIAS.FULLLIST", True)
                    End If
                End SyncLock
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' This stays false until the first setup in Page_Load. Later postbacks skip setup and binding
    ''' unless the request asks for a refresh.
    ''' </summary>
    Public Property Initialized() As Boolean
        Get
            If ViewState("Initialized") Is Nothing Then
                Return False
            Else
                Return CType(ViewState("Initialized"), Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("Initialized", Value)
        End Set
    End Property
    ''' <summary>
    ''' ViewURL and ListURL hold prefixes built in MontaTela, and links are formed by appending an
    ''' encoded value to them.
    ''' </summary>
    Public Property ViewURL() As String
        Get
            If ViewState("ViewURL") Is Nothing Then
                Return ""
            Else
                Return CType(ViewState("ViewURL"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("ViewURL", Value)
        End Set
    End Property
    Public Property ListURL() As String
        Get
            If ViewState("ListURL") Is Nothing Then
                Return ""
            Else
                Return CType(ViewState("ListURL"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("ListURL", Value)
        End Set
    End Property
    ''' <summary>
    ''' When unset, a new empty list is returned that is not stored, so callers must assign a list
    ''' rather than add to the returned one.
    ''' </summary>
    Public Property Categorias() As ArrayList
        Get
            If ViewState("Categorias") Is Nothing Then
                Return New ArrayList
            Else
                Return CType(ViewState("Categorias"), ArrayList)
            End If
        End Get
        Set(ByVal Value As ArrayList)
            ViewState.Add("Categorias", Value)
        End Set
    End Property

    ''' <summary>
    ''' When unset, or set to ANY by the query, the getter returns Nothing, which for Date is the
    ''' type's default value. That value is passed straight to the list queries. EndDate behaves the
    ''' same way.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            If ViewState("StartDate") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("StartDate"), Date)
            End If
        End Get
        Set(ByVal Value As Date)
            ViewState.Add("StartDate", Value)
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            If ViewState("EndDate") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("EndDate"), Date)
            End If
        End Get
        Set(ByVal Value As Date)
            ViewState.Add("EndDate", Value)
        End Set
    End Property

    Public Property KeyWords() As String
        Get
            If ViewState("KeyWords") Is Nothing Then
                Return ""
            Else
                Return CType(ViewState("KeyWords"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("KeyWords", Value)
        End Set
    End Property

    Public Property CurrentSegment() As String
        Get
            If ViewState("CurrentSegment") Is Nothing Then
                Return ""
            Else
                Return CType(ViewState("CurrentSegment"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("CurrentSegment", Value)
        End Set
    End Property

#End Region

#Region "Page Events"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a detail request, meaning CTRNOTID is present, the control hides itself when
        ' configured to. It then skips binding and the cache dependency call as well.
        If (GetMetaValue("hidefordetails") And Not String.IsNullOrEmpty(Request.Item("CTRNOTID"))) Then
            HideMe()
            Return
        End If
        If Not (Initialized) Or Settings.Request.NeedsRefresh Then
            MontaTela()

            ' Url.Query includes the leading "?", which Substring(1) strips before the parameters
            ' are split.
            If Not (Request.Url.Query = "") Then
                TrataQueryBusca(Request.Url.Query.Substring(1))
            End If
            ' Other actions leave the list unbound, but Initialized is still set, so later
            ' postbacks do not retry the setup.
            Select Case Settings.Request.Action
                Case RequestSettings.RequestAction.All, RequestSettings.RequestAction.DefaultAction, RequestSettings.RequestAction.GoNext, RequestSettings.RequestAction.GoPrevious, RequestSettings.RequestAction.SortBy, RequestSettings.RequestAction.Sort, RequestSettings.RequestAction.Search
                    BindList()
            End Select
            Initialized = True
        End If
        ' This runs on every request that is not hidden, including postbacks.
        Management.CentralNoticias.Tools.AddCacheDependency()
    End Sub

    ''' <summary>
    ''' The default "-1" gives an empty list. A value such as "3;7" gives the two strings "3" and
    ''' "7".
    ''' </summary>
    Private Sub SetCategories()
        Dim aCategorias As New ArrayList
        If GetMetaValue("categories").ToString <> "-1" Then
            For Each c As String In GetMetaValue("categories").ToString.Split(";")
                aCategorias.Add(c)
            Next
        End If
        Categorias = aCategorias
    End Sub

    ''' <summary>
    ''' Fills the empty-list text, the category filter and the two URL prefixes, and sets up the
    ''' optional "see more" link.
    ''' </summary>
    Private Sub MontaTela()

        lblnoitems.Text = Management.MngGlossary.GetText("nenhumanoticia")
        SetCategories()

        Dim detailPageID As Integer
        detailPageID = CInt(GetMetaValue("detailurl"))
        If detailPageID = 0 Then detailPageID = Settings.Request.CurrentPage.Id
        ' The prefix ends in "&CTRNOTID=" so that SetURL only has to append the encrypted news id.
        ' The return URL is encrypted so the detail page can come back to this one.
        ViewURL = PortalPage.GetURL(detailPageID) & "?CTRRETURL=" & Encryption.EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID="

        Dim listPageID As Integer
        listPageID = CInt(GetMetaValue("listurl"))
        If listPageID = 0 Then listPageID = Settings.Request.CurrentPage.Id
        ' The prefix ends in "?CTRTAGS=" so that tag links can append an encoded tag. BindList
        ' later reads that parameter back.
        ListURL = PortalPage.GetURL(listPageID) & "?CTRTAGS="
        ' The link appears only when a label is set and a list page was chosen explicitly. The
        ' default of 0 would only point back to the current page.
        If GetMetaValue("seemoretxt") <> "" AndAlso GetMetaValue("listurl") > 0 Then
            lnkseemore.Visible = True
            lnkseemore.Text = CType(GetMetaValue("seemoretxt"), String)
            ' Everything from "?" onward is dropped, so the link opens the list page without a tag
            ' filter.
            lnkseemore.NavigateUrl = (ListURL.Split("?"))(0)
        End If
    End Sub

    ''' <summary>
    ''' Parameters are split on "&amp;" and matched by prefix, and unknown names are ignored. A
    ''' value of ANY clears that filter.
    ''' </summary>
    Private Sub TrataQueryBusca(ByVal QueryString As String)
        Dim queryParms() As String
        queryParms = QueryString.Split("&")
        For myCount As Integer = 0 To UBound(queryParms)
            If queryParms(myCount).StartsWith("STARTDATE") Then
                queryParms(myCount) = queryParms(myCount).Replace("STARTDATE=", "")
                If queryParms(myCount) <> "ANY" Then
                    ' The date is read from eight digits: digits 0 to 3 are the year, 4 and 5 the
                    ' month, and 6 and 7 the day. Text that is too short or not a valid date
                    ' throws here.
                    StartDate = New Date(CInt(queryParms(myCount).Substring(0, 4)), CInt(queryParms(myCount).Substring(4, 2)), CInt(queryParms(myCount).Substring(6, 2)))
                Else
                    StartDate = Nothing
                End If
            ElseIf queryParms(myCount).StartsWith("ENDDATE") Then
                queryParms(myCount) = queryParms(myCount).Replace("ENDDATE=", "")
                If queryParms(myCount) <> "ANY" Then
                    EndDate = New Date(CInt(queryParms(myCount).Substring(0, 4)), CInt(queryParms(myCount).Substring(4, 2)), CInt(queryParms(myCount).Substring(6, 2)))
                Else
                    EndDate = Nothing
                End If
            ElseIf queryParms(myCount).StartsWith("CATEGORY") Then
                queryParms(myCount) = queryParms(myCount).Replace("CATEGORY=", "")
                If queryParms(myCount) <> "ANY" Then
                    Dim myCategorias As New ArrayList
                    ' The value is decrypted into a single category, which replaces the configured
                    ' categories. ANY restores the configured set through SetCategories.
                    myCategorias.Add(DecNumber(queryParms(myCount)))
                    Categorias = myCategorias
                Else
                    SetCategories()
                End If
            ElseIf queryParms(myCount).StartsWith("KEYWORDS") Then
                queryParms(myCount) = queryParms(myCount).Replace("KEYWORDS=", "")
                If queryParms(myCount) <> "ANY" Then
                    ' Keywords arrive encrypted and are decrypted before being stored for the list
                    ' queries.
                    KeyWords = DecQueryStr(queryParms(myCount))
                Else
                    KeyWords = ""
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The index is 1-based and defaults to 1. Only the pager buttons change it.
    ''' </summary>
    Public Property CurrentPageIndex() As Integer
        Get
            If ViewState("CurrentPageIndex") Is Nothing Then
                Return 1
            Else
                Return CType(ViewState("CurrentPageIndex"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("CurrentPageIndex", Value)
        End Set
    End Property

    Private Sub BindList()
        ' A setting of zero or below falls back to a single column.
        If GetMetaValue("columns") > 0 Then
            dlNews.RepeatColumns = CInt(GetMetaValue("columns"))
        Else
            dlNews.RepeatColumns = 1
        End If

        Dim myTags As String
        myTags = ""

        ' A tag filter can come from any page that links here with an encrypted CTRTAGS value.
        ' Without one, an empty string is passed and no tag filter applies.
        If Not String.IsNullOrEmpty(Request.Item("CTRTAGS")) Then
            'añadido para poder acceder desde a noticia com um outro modulo qualquer
            'que não o tags
            myTags = DecQueryStr(Request.Item("CTRTAGS"))
        End If


        Dim MyItemCount As Integer

        MyItemCount = CInt(GetMetaValue("itemcount"))

        ' Paging applies only when it is enabled and itemcount is positive. Otherwise ListNonPaged
        ' uses itemcount as the number of items to fetch.
        If CBool(GetMetaValue("enablepaging")) AndAlso GetMetaValue("itemcount") > 0 Then
            Dim TotalRecords As Integer
            If MyItemCount = 0 Then MyItemCount = 10
            dlNews.DataSource = Management.Noticia.ListPaged(TotalRecords, CurrentPageIndex, MyItemCount, False, CInt(GetMetaValue("headlines")), 0, Categorias, myTags, StartDate, EndDate, KeyWords, 0)
            dlNews.DataBind()
            btnprevious.Text = Management.MngGlossary.GetText("previous")
            btnnext.Text = Management.MngGlossary.GetText("next")

            Dim start As Integer
            Dim finish As Integer
            ' For example, on page 3 with itemcount 10, start is 21 and finish is 30. If
            ' TotalRecords is 25, finish is capped to 25 and Next is disabled.
            start = (CurrentPageIndex - 1) * GetMetaValue("itemcount") + 1
            finish = (CurrentPageIndex * GetMetaValue("itemcount"))
            If finish > TotalRecords Then finish = TotalRecords
            lblindex.Text = String.Format(Management.MngGlossary.GetText("itemsmsg"), start, finish, TotalRecords)
            pager.Visible = True
            If (finish >= TotalRecords) Then
                btnnext.Enabled = False
            Else
                btnnext.Enabled = True
            End If
            If CurrentPageIndex = 1 Then
                btnprevious.Enabled = False
            Else
                btnprevious.Enabled = True
            End If
        Else
            pager.Visible = False
            dlNews.DataSource = Management.Noticia.ListNonPaged(False, MyItemCount, CInt(GetMetaValue("headlines")), 0, Categorias, myTags, StartDate, EndDate, KeyWords, 0)
            dlNews.DataBind()
        End If
        ' The "no news" label shows whenever the bind produced no rows, in both the paged and
        ' unpaged branches.
        If dlNews.Items.Count = 0 Then
            lblnoitems.Visible = True
        Else
            lblnoitems.Visible = False
        End If
    End Sub

    Private Sub dlNews_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles dlNews.ItemDataBound
        ' Header, footer and separator rows carry no news item, so they are skipped.
        If (e.Item.ItemType <> ListItemType.AlternatingItem) And (e.Item.ItemType <> ListItemType.Item) Then
            Exit Sub
        End If
        Dim myNews As NoticiaViewModel
        myNews = e.Item.DataItem
        Dim dateheader As HtmlTableRow
        dateheader = e.Item.FindControl("dateheader")
        ' With grouping on, a header row appears whenever an item's day differs from the last
        ' header's day. Headers therefore follow the order in which the query returns items.
        If (Not Boolean.Parse(GetMetaValue("groupbydate"))) OrElse (Date.Compare(myNews.Criacao.Date, Me.currentDate.Date) = 0) Then
            dateheader.Visible = False
        Else
            dateheader.Visible = True
            CType(e.Item.FindControl("lbldate"), Label).Text = DateTime.ToShortDate(myNews.Criacao)
            currentDate = myNews.Criacao.Date
        End If

        ' The image row is hidden along with the link when images are off or the item has none.
        ' This happens only if the template contains lnkimage.
        Dim imagecontainer As HtmlTableRow = e.Item.FindControl("imagecontainer")
        Dim lnkImage As HyperLink = e.Item.FindControl("lnkimage")
        If lnkImage IsNot Nothing Then
            If CBool(GetMetaValue("headlineimg")) AndAlso Not String.IsNullOrEmpty(myNews.ImgOlho) Then
                lnkImage.Visible = True
                lnkImage.NavigateUrl = CStr(SetURL(myNews))
                lnkImage.ImageUrl = Management.CentralNoticias.Tools.NewsPath(myNews.Id) & myNews.ImgOlho
            Else
                lnkImage.Visible = False
                imagecontainer.Visible = False
            End If
        End If

        Dim myLabel As Label
        myLabel = e.Item.FindControl("lbldata")
        If myLabel IsNot Nothing Then
            If CBool(GetMetaValue("showdate")) Then
                myLabel.Visible = True
                myLabel.Text = DateTime.ToShortDate(myNews.Criacao)
            Else
                myLabel.Visible = False
            End If
        End If

        myLabel = e.Item.FindControl("lblHora")
        If myLabel IsNot Nothing Then
            If CBool(GetMetaValue("showtime")) Then
                myLabel.Visible = True
                If CBool(GetMetaValue("showdate")) Then
                    ' The separator goes in front of the time only when the date label is also
                    ' shown, giving "date - time".
                    myLabel.Text = " - "
                Else
                    myLabel.Text = ""
                End If

                myLabel.Text += myNews.Criacao.ToShortTimeString
            Else
                myLabel.Visible = False
            End If
        End If

        myLabel = e.Item.FindControl("lblFonte")
        If myLabel IsNot Nothing Then
            If (CBool(GetMetaValue("showsource")) AndAlso Not String.IsNullOrEmpty(myNews.Fonte)) Then
                ' A source gets a leading separator when the date or the time is shown before it.
                If Boolean.Parse(GetMetaValue("showdate")) Or Boolean.Parse(GetMetaValue("showtime")) Then
                    myLabel.Text = " - "
                Else
                    myLabel.Text = ""
                End If

                myLabel.Visible = True
                myLabel.Text += myNews.Fonte
            Else
                myLabel.Visible = False
            End If
        End If

        myLabel = e.Item.FindControl("lblAuthor")
        If myLabel IsNot Nothing Then
            If CBool(GetMetaValue("showauthor")) Then

                myLabel.Visible = True

                ' The author gets a separator if any earlier element is shown: date, time, or a
                ' source that is enabled and non-empty. For example, with only time on and no
                ' source, the text reads "14:05 - Full Name".
                If Boolean.Parse(GetMetaValue("showdate")) Or Boolean.Parse(GetMetaValue("showtime")) Or (Boolean.Parse(GetMetaValue("showsource")) AndAlso Not String.IsNullOrEmpty(myNews.Fonte)) Then
                    myLabel.Text = " - "
                Else
                    myLabel.Text = ""
                End If

                Dim oUser As IUserInfo = AdvancedManagement.UserInfoManager.GetUser(myNews.Criador)
                If oUser IsNot Nothing Then
                    myLabel.Text = myLabel.Text + oUser.FullName
                Else
                    ' When the user lookup returns nothing, "N/A" is shown in place of a name.
                    myLabel.Text = myLabel.Text & "N/A"
                End If
            Else
                myLabel.Visible = False
            End If
        End If

        Dim lnklink As HyperLink
        lnklink = e.Item.FindControl("lnktitulo")
        If lnklink IsNot Nothing Then
            If CBool(GetMetaValue("showtitle")) Then
                lnklink.Visible = True
                lnklink.NavigateUrl = CStr(SetURL(myNews))
                lnklink.Text = myNews.Titulo
            Else
                lnklink.Visible = False
            End If
        End If


        myLabel = e.Item.FindControl("lblSubTitulo")
        If myLabel IsNot Nothing Then
            If CBool(GetMetaValue("showsubtitle")) AndAlso Not String.IsNullOrEmpty(myNews.Subtitulo) Then
                myLabel.Visible = True
                myLabel.Text = myNews.Subtitulo
            Else
                myLabel.Visible = False
            End If
        End If

        lnklink = e.Item.FindControl("lnkolho")
        If lnklink IsNot Nothing Then
            ' The headline link appears only when the setting is on and the item has headline
            ' text, and it points to the same target as the title.
            If CBool(GetMetaValue("showheadline")) And Not String.IsNullOrEmpty(myNews.OlhoNoticia) Then
                lnklink.Visible = True
                lnklink.NavigateUrl = CStr(SetURL(myNews))
                lnklink.Text = myNews.OlhoNoticia
            Else
                lnklink.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' An item with its own page id links to that page and builds the return and id parameters
    ''' directly. Any other item uses the ViewURL prefix from MontaTela, so both forms carry the
    ''' same parameters.
    ''' </summary>
    Private Function SetURL(ByVal Noticia As NoticiaViewModel)
        If Noticia.PageId > 0 Then
            Return PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & EncQueryStr(Settings.Request.ReturnURL) & "&CTRNOTID=" & EncNumber(Noticia.Id)
        Else
            Return ViewURL & EncNumber(Noticia.Id)
        End If
    End Function

    Private Sub rpttags_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)

        If (e.Item.ItemType <> ListItemType.AlternatingItem) And (e.Item.ItemType <> ListItemType.Item) Then
            Exit Sub
        End If
        Dim myTags As DrataVia.ValdaRex.ValueObjects.Tags
        myTags = e.Item.DataItem
        Dim lnklink As HyperLink
        lnklink = e.Item.FindControl("lnktags")
        lnklink.Text = myTags.Name

        ' The tag name is encoded onto the ListURL prefix. BindList on the target page decodes it
        ' from CTRTAGS.
        lnklink.NavigateUrl = ListURL & DrataVia.Library.Encryption.EncQueryStr(myTags.Name)

    End Sub

    Private Sub btnnext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnnext.Click
        ' This rebinds with the filters kept in ViewState. Enabling of the buttons in BindList
        ' keeps the index within range.
        CurrentPageIndex = CurrentPageIndex + 1
        BindList()
    End Sub

    Private Sub btnprevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnprevious.Click
        CurrentPageIndex = CurrentPageIndex - 1
        BindList()
    End Sub

    ''' <summary>
    ''' This runs after postback events, so a search string found in the request context overrides
    ''' any binding done in Page_Load or the pager handlers.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim SearchQueryString As String
        SearchQueryString = CStr(ContextManager.GetFromContext("WFCENTRALSEARCH"))
        If Not (String.IsNullOrEmpty(SearchQueryString)) Then
            ' The string uses the same parameter format as the URL query, so TrataQueryBusca
            ' handles both.
            TrataQueryBusca(SearchQueryString)
            BindList()
        End If
    End Sub

#End Region

End Class
