' Renders a configurable list of news headlines. On the first load, or when the request asks for a
' refresh, Page_Load calls BindList for listing-type actions. BindList reads the module settings
' through GetMetaValue, builds a base detail URL, sets the DataList's column layout and loads the
' news items. Each bound row is then filled by dlNews_ItemDataBound, which shows or hides its
' image, date, time, source, author, title, subtitle and lnkolho controls according to the same
' settings. MetadataCollection describes those settings; it is built once and shared through a
' cache under a shared lock.
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports SELVILOR.License

Partial Public Class Headlines
    Inherits BaseModulesFactory
    Implements ILicensedModule

    ''' <summary>
    ''' Shared across all instances so that only one thread at a time builds the metadata list when
    ''' the cache is empty.
    ''' </summary>
    Private Shared syncObject As Object = New Object()
    Protected WithEvents dlNews As DataList
    ''' <summary>
    ''' Holds the base detail URL ending in "CTRNOTID="; SetURL appends an encrypted news id to it
    ''' for items that have no page of their own, so it must be set by BindList before rows are
    ''' bound.
    ''' </summary>
    Private _viewurl As String
#Region "Overrides"
    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "88F6B71F-B526-47a7-A99D-8A6C8A22FF9F"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "destaques"
        End Get
    End Property

    ''' <summary>
    ''' Licensing is checked against a fixed feature id through Manager, not against ModuleGUID.
    ''' </summary>
    Public Overrides Function LicenseOK() As Boolean
        Return Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

#End Region
    Public Overrides ReadOnly Property MetadataCollection() As List(Of Metadata)
        Get
            Dim CacheKey As String = "WFCENTRAL.META.HEADLINES"
            ' Double-checked lookup: the read outside the lock keeps the common cached path
            ' lock-free, and the repeat read inside the lock stops a thread that waited from
            ' rebuilding a list another thread has just cached.
            Dim myList As List(Of Metadata) = CentralNoticias.Tools.GetFromCache(CacheKey)

            If myList Is Nothing Then
                SyncLock syncObject
                    myList = CentralNoticias.Tools.GetFromCache(CacheKey)
                    If myList Is Nothing Then
                        myList = New List(Of Metadata)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "searchenabled", False)
                        ' A default of 1 shows a single headline, while a stored 0 is turned into
                        ' 10 by BindList.
                        AddMetaData(myList, Metadata.InputTypes.NumericTextField, "itemcount", 1)
                        AddMetaData(myList, Metadata.InputTypes.NumericTextField, "columns", 1)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showtitle", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showsubtitle", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showdate", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showtime", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showsource", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showauthor", True)
                        AddMetaData(myList, Metadata.InputTypes.CheckBox, "showimage", True)

                        ' A detailurl of 0 means no page was chosen, and BindList then falls back
                        ' to the current page.
                        AddMetaData(myList, Metadata.InputTypes.URL, "detailurl", 0)

                        ' Radio choice whose selected value (0, 1 or 2) BindList passes unchanged
                        ' as the last argument of ListNonPaged.
                        Dim headlinesImages As New Metadata
                        With headlinesImages
                            .DefaultValue = 0
                            .InputType = Metadata.InputTypes.RadioButtonList
                            .PropertyName = "headlineimg"
                            .PropertyTitle = "headlineimg"
                            .Validation = ""
                            .ListItems = New List(Of ListItem)
                            .ListItems.Add(New ListItem(MngGlossary.GetText("optionany"), 0))
                            .ListItems.Add(New ListItem(MngGlossary.GetText("withimages"), 1))
                            .ListItems.Add(New ListItem(MngGlossary.GetText("noimages"), 2))
                        End With
                        myList.Add(headlinesImages)
                        ' Add editoria multilist
                        Dim EditMeta As New Metadata
                        With EditMeta
                            ' -1 is the marker BindList checks to skip category filtering; any
                            ' other value is read as ids joined by semicolons.
                            .DefaultValue = -1
                            .InputType = Metadata.InputTypes.MultiList
                            .PropertyName = "categories"
                            .PropertyTitle = "categories"
                            .Validation = ""
                            .ListItems = New List(Of ListItem)
                            ' Options come from the editorial list, with each name as the text and
                            ' each Id as the value.
                            Dim Editorials = Management.Editoria.List()
                            For i As Integer = 0 To Editorials.Count - 1
                                .ListItems.Add(New ListItem(Editorials(i).Nome, Editorials(i).Id))
                            Next
                        End With
                        myList.Add(EditMeta)

                        ' Only reached by the thread holding the lock after a second cache miss,
                        ' so the list is built and stored once until the cache entry goes away.
                        CentralNoticias.Tools.SaveToCache(CacheKey, myList, "WFCENTRAL.EDITORIAS.FULLLIST", True)
                    End If
                End SyncLock


            End If
            Return myList
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the flag survives postbacks; a missing entry reads as False, so the
    ''' first load of the control goes through the bind check.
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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Request actions outside the listed ones skip binding but still mark the control
        ' initialized, so later postbacks won't bind unless a refresh is requested.
        If Not Initialized Or ValdaRex.Management.Settings.Request.NeedsRefresh Then
            Select Case ValdaRex.Management.Settings.Request.Action
                Case ValdaRex.ValueObjects.RequestSettings.RequestAction.Show,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.Filtered,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.List,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.None,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.ShowTag,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.Tag,
                    ValdaRex.ValueObjects.RequestSettings.RequestAction.Search

                    BindList()

            End Select
            Initialized = True
        End If
        ' Runs on every load, whether or not the list was bound.
        CentralNoticias.Tools.AddCacheDependency()
    End Sub

    Private Sub BindList()
        ' Verify whether page or control url
        Dim iPage As Integer = GetMetaValue("detailurl")
        ' For example, with no detail page chosen and a current page id of 42, the detail links
        ' point back to page 42.
        If iPage = 0 Then
            iPage = ValdaRex.Management.Settings.Request.CurrentPage.Id
        End If
        'detailurl
        _ViewURL = ValdaRex.Management.PortalPage.GetURL(iPage) _
                    & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(ValdaRex.Management.Settings.Request.ReturnURL) _
                    & "&CTRNOTID="

        ' A columns value of 0 or less falls back to a single column.
        If GetMetaValue("columns") > 0 Then
            dlNews.RepeatColumns = CInt(GetMetaValue("columns"))
            ' Each column gets an equal share: with 3 columns every item is 100/3, about 33.3
            ' percent wide.
            dlNews.ItemStyle.Width = Unit.Percentage(100 / dlNews.RepeatColumns)
            dlNews.ItemStyle.VerticalAlign = VerticalAlign.Top
        Else
            dlNews.RepeatColumns = 1
        End If

        Dim Catlist As New ArrayList
        ' With categories "3;7" the filter list becomes "3" and "7"; with -1 it stays empty.
        If GetMetaValue("categories").ToString <> "-1" Then
            Dim Cats As String() = GetMetaValue("categories").ToString.Split(";")
            For i As Integer = 0 To UBound(Cats)
                Catlist.Add(Cats(i))
            Next
        End If

        ' Get itemcount
        Dim iItemCount As Integer = GetMetaValue("itemcount")
        ' A stored 0 falls back to 10 items.
        If iItemCount = 0 Then iItemCount = 10
        ' The other filter arguments are fixed (page 1, empty strings, minimum dates); only
        ' searchenabled, item count, categories and headlineimg vary with the settings.
        dlNews.DataSource = Management.Noticia.ListNonPaged(GetMetaValue("searchenabled"), iItemCount, 1, 0, Catlist, "", Date.MinValue, Date.MinValue, "", GetMetaValue("headlineimg"))
        dlNews.DataBind()

    End Sub

    Private Sub dlNews_ItemDataBound(ByVal sender As Object, ByVal e As DataListItemEventArgs) Handles dlNews.ItemDataBound
        If Not e.Item.ItemType = ListItemType.AlternatingItem And Not e.Item.ItemType = ListItemType.Item Then Return ' Do nothing if not item or alternating item

        ' The DataItem is converted implicitly, so the data source must yield NoticiaViewModel
        ' items.
        Dim Noticia As ValueObjects.NoticiaViewModel = e.Item.DataItem

        ' Each control is found by ID and skipped when the item template lacks it, so templates
        ' may leave any of them out.
        Dim hlImage As HyperLink = e.Item.FindControl("lnkimage")
        If Not hlImage Is Nothing Then
            ' The image needs both the setting and a non-empty ImgOlho; its URL is the news folder
            ' for the item's id followed by that file name.
            If CBool(GetMetaValue("showimage")) AndAlso Not String.IsNullOrEmpty(Noticia.ImgOlho) Then
                hlImage.Visible = True
                hlImage.NavigateUrl = SetURL(Noticia)
                hlImage.ImageUrl = CentralNoticias.Tools.NewsPath(Noticia.Id) & Noticia.ImgOlho
            Else
                hlImage.Visible = False
            End If
        End If

        Dim Tlabel As Label = e.Item.FindControl("lbldata")
        If Not Tlabel Is Nothing Then
            If CBool(GetMetaValue("showdate")) Then
                Tlabel.Visible = True
                Tlabel.Text = Library.DateTime.ToShortDate(Noticia.Criacao)
            Else
                Tlabel.Visible = False
            End If
        End If
        Tlabel = e.Item.FindControl("lblHora")
        If Not Tlabel Is Nothing Then
            If CBool(GetMetaValue("showtime")) Then
                Tlabel.Visible = True
                ' The " - " separator is added only when the date label shows before the time, so
                ' with both on the row reads as the date, " - ", then the time.
                If GetMetaValue("showdate") Then
                    Tlabel.Text = " - "
                Else
                    Tlabel.Text = ""
                End If
                Tlabel.Text &= Noticia.Criacao.ToShortTimeString
            Else
                Tlabel.Visible = False
            End If
        End If
        Tlabel = e.Item.FindControl("lblFonte")
        If Not Tlabel Is Nothing Then
            If CBool(GetMetaValue("showsource")) AndAlso Not String.IsNullOrEmpty(Noticia.Fonte) Then
                ' The separator depends only on the date and time settings, not on whether those
                ' labels exist in the template.
                If (Boolean.Parse(GetMetaValue("showdate")) = True) Or (Boolean.Parse(GetMetaValue("showtime")) = True) Then
                    Tlabel.Text = " - "
                Else
                    Tlabel.Text = ""
                End If
                Tlabel.Visible = True
                Tlabel.Text &= Noticia.Fonte
            Else
                Tlabel.Visible = False
            End If
        End If


        Tlabel = e.Item.FindControl("lblAuthor")
        If Not Tlabel Is Nothing Then
            If CBool(GetMetaValue("showauthor")) Then
                Tlabel.Visible = True
                ' The separator follows the showsource setting only when the item has a source,
                ' since the source label is hidden otherwise.
                If (Boolean.Parse(GetMetaValue("showdate")) = True) Or (Boolean.Parse(GetMetaValue("showtime")) = True) Or (Boolean.Parse(GetMetaValue("showsource")) = True AndAlso Not String.IsNullOrEmpty(Noticia.Fonte)) Then
                    Tlabel.Text = " - "
                Else
                    Tlabel.Text = ""
                End If
                ' The author is looked up by the Criador id for every row that shows it; an
                ' unknown user shows "N/A".
                Dim user As DrataVia.Objects.Interfaces.IUserInfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(Noticia.Criador)
                If Not user Is Nothing Then
                    Tlabel.Text &= user.FullName
                Else
                    Tlabel.Text &= "N/A"
                End If
            Else
                Tlabel.Visible = False
            End If
        End If

        ' hlImage is reused here for the title link.
        hlImage = e.Item.FindControl("lnktitulo")
        If Not hlImage Is Nothing Then
            If CBool(GetMetaValue("showtitle")) Then
                hlImage.Visible = True
                hlImage.NavigateUrl = SetURL(Noticia)
                hlImage.Text = Noticia.Titulo
            Else
                hlImage.Visible = False
            End If
        End If

        ' Load subtitle to Headline
        Tlabel = e.Item.FindControl("lblSubTitulo")

        If Not Tlabel Is Nothing Then
            ' The subtitle label stays hidden when the item has no subtitle, even if showsubtitle
            ' is on.
            If CBool(GetMetaValue("showsubtitle")) AndAlso Not String.IsNullOrEmpty(Noticia.Subtitulo) Then
                Tlabel.Visible = True
                Tlabel.Text = Noticia.Subtitulo
            Else
                Tlabel.Visible = False
            End If
        End If


        ' Unlike the other parts, this link has no setting of its own and shows whenever
        ' OlhoNoticia has text.
        hlImage = e.Item.FindControl("lnkolho")
        If Not hlImage Is Nothing Then
            If Not String.IsNullOrEmpty(Noticia.OlhoNoticia) Then
                hlImage.Visible = True
                hlImage.NavigateUrl = SetURL(Noticia)
                hlImage.Text = Noticia.OlhoNoticia
            Else
                hlImage.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items tied to a page of their own link there, with the return URL and encrypted id built
    ''' inline; the rest use the base URL from BindList, so a PageId of 0 gives _viewurl followed by
    ''' EncNumber of the item's Id.
    ''' </summary>
    Private Function SetURL(Noticia As DrataVia.ValdaRex.BaseModules.ValueObjects.NoticiaViewModel)
        If Noticia.PageId > 0 Then ''VERIFICA SE TEMOS PAGE ID
            Return ValdaRex.Management.PortalPage.GetURL(Noticia.PageId) _
            & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(ValdaRex.Management.Settings.Request.ReturnURL) _
            & "&CTRNOTID=" & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        Else
            Return _ViewURL & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        End If
    End Function
End Class
