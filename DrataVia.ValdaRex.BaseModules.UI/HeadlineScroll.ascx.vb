' Renders a list of news headlines for scrolling, configured through per-instance settings.
' MetadataCollection builds the settings schema once and caches it. Page_Load calls BindList on
' the first load or when a refresh is requested. BindList resolves the detail-page URL prefix and
' the scroll delay, fetches the items and binds the repeater. Binding raises
' headlines_ItemDataBound once per row; it fills the image, date, time, source, author, title,
' subtitle and lead link from the settings, or hides the row. SetURL builds each row's link and
' uses _ViewURL, so it depends on BindList having run earlier in the same request.
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

Partial Public Class HeadlineScroll
    Inherits BaseModulesFactory
    Implements ValdaRex.ValueObjects.Modules.ILicensedModule

    Public Sub New()
    End Sub

#Region "Declarações Públicas"
    ' Detail page address (ends in "&CTRNOTID=") and scroll delay in seconds, set by BindList.
    Private _ViewURL As String
    ''' <summary>
    ''' Protected rather than Private so the .ascx markup, which derives from this class, can read
    ''' the delay.
    ''' </summary>
    Protected playSpeed As Integer
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Delegates to the licensing manager with a fixed feature id; NewsBanner passes the same id,
    ''' so one licence covers both modules.
    ''' </summary>
    Public Overrides Function LicenseOK() As Boolean Implements ValdaRex.ValueObjects.Modules.ILicensedModule.LicenseOK
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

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
    ''' Shared by every instance of this class, so only one thread at a time in the application can
    ''' rebuild this module's metadata; NewsBanner has its own separate lock.
    ''' </summary>
    Private Shared syncObject As New Object()

#Region "Metadata"
    ''' <summary>
    ''' Double-checked caching: the unlocked read serves the common hit, and a miss takes the lock
    ''' and reads again before building. Without the second read, threads that queued on the lock
    ''' would each rebuild and re-save the list.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim cacheKey As String = "WFCENTRAL.META.HEADSCROLL"
            Dim objMeta As List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata) = CType(Management.CentralNoticias.Tools.GetFromCache(cacheKey), List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata))

            ' Verify whether the metadata exists in the cache or not. If not, we will grab a lock and double check.
            If (objMeta Is Nothing) Then
                SyncLock syncObject
                    objMeta = CType(Management.CentralNoticias.Tools.GetFromCache(cacheKey), List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata))

                    If (objMeta Is Nothing) Then
                        Dim Meta As New List(Of ValdaRex.ValueObjects.Modules.Metadata)

                        ' Each call registers a setting name, input type and default; GetMetaValue
                        ' in BindList and headlines_ItemDataBound reads these same names, so
                        ' renaming one here means renaming it there too.
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "searchenabled", False)
                        ' Default of 1 item; BindList turns an explicit 0 into 10.
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Integer, "itemcount", 1)                       ' número de fotos a exibir
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Integer, "itemheight", 100)                    ' altura da imagem definida
                        ' Default delay of 5; BindList raises anything below 1 to 1.
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Integer, "newsdelay", 5)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showtitle", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showsubtitle", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showdate", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showtime", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showsource", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showauthor", True)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showimage", True)
                        ' Default 0 means no page is chosen, and BindList then falls back to the
                        ' current page.
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Page, "detailurl", 0)

                        ' Three-way choice with values 0, 1 and 2, labelled from glossary keys;
                        ' BindList passes the chosen value as an Integer in the last argument of
                        ' ListNonPaged.
                        Dim metaItem As New DrataVia.ValdaRex.ValueObjects.Modules.Metadata
                        With metaItem
                            .DefaultValue = 0
                            .InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.List
                            .PropertyName = "headlineimg"
                            .PropertyTitle = "headlineimg"
                            .Validation = ""
                            .ListItems = New List(Of System.Web.UI.WebControls.ListItem)
                            .ListItems.Add(New System.Web.UI.WebControls.ListItem(Management.MngGlossary.GetText("optionany"), 0))
                            .ListItems.Add(New System.Web.UI.WebControls.ListItem(Management.MngGlossary.GetText("withimages"), 1))
                            .ListItems.Add(New System.Web.UI.WebControls.ListItem(Management.MngGlossary.GetText("noimages"), 2))
                        End With
                        Meta.Add(metaItem)

                        metaItem = New DrataVia.ValdaRex.ValueObjects.Modules.Metadata
                        With metaItem
                            ' -1 is the "no selection" sentinel that BindList compares against as
                            ' text before splitting the stored value on ';'.
                            .DefaultValue = -1
                            .InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.MultiList
                            .PropertyName = "categories"
                            .PropertyTitle = "categories"
                            .Validation = ""
                            .ListItems = New List(Of System.Web.UI.WebControls.ListItem)
                            ' Options come from the category list, with the category Id as each
                            ' option's value, which is what ends up in the ';'-separated setting.
                            Dim org As System.Collections.Generic.IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Editoria) = Management.Editoria.List
                            For i As Integer = 0 To org.Count - 1
                                .ListItems.Add(New System.Web.UI.WebControls.ListItem(org(i).Nome, org(i).Id))
                            Next
                        End With
                        Meta.Add(metaItem)

                        ' Saved together with the category-list cache key, because the options
                        ' above are copied from that list.
                        Management.CentralNoticias.Tools.SaveToCache(cacheKey, Meta, "WFCENTRAL.EDITORIAS.FULLLIST", True)

                        objMeta = Meta
                    End If
                End SyncLock
            End If

            Return objMeta
        End Get
    End Property


#End Region

#Region "View State"

    Public Property Initialized() As Boolean
        Get
            ' A missing entry, as on the very first request, reads as False, so the first load
            ' always binds.
            If Me.ViewState.Item("Initialized") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState.Item("Initialized"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ' StateBag.Add replaces any existing value for the key, so setting it repeatedly is
            ' fine.
            Me.ViewState.Add("Initialized", value)
        End Set
    End Property

#End Region

#Region "Carregamento"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Binds when the control has not yet bound in this view state, or when the request asks
        ' for a refresh; `Or` evaluates both sides.
        If Not Me.Initialized Or DrataVia.ValdaRex.Management.Settings.Request.NeedsRefresh Then
            ' Only these actions bind; for any other action the control is still marked
            ' initialized, so later postbacks bind only if NeedsRefresh is set.
            Select Case DrataVia.ValdaRex.Management.Settings.Request.Action
                Case ValdaRex.ValueObjects.RequestSettings.RequestAction.LoadSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.EditSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.LoadPopupSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.EditPopupSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.Load, ValdaRex.ValueObjects.RequestSettings.RequestAction.ForceRefresh, ValdaRex.ValueObjects.RequestSettings.RequestAction.Refresh
                    ' carrega o post
                    BindList()
            End Select
            Me.Initialized = True
        End If
        ' Runs on every load, whether or not the list was bound.
        Management.CentralNoticias.Tools.AddCacheDependency()
    End Sub

#End Region


    Private Sub BindList()

        Dim intPage As Integer = CType(GetMetaValue("detailurl"), Integer)
        ' E.g. detailurl left at 0 on page 12 means item links point back to page 12.
        If intPage = 0 Then
            intPage = DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Id
        End If
        ' Prefix ends in "&CTRNOTID=" so that SetURL only has to append the encoded news id; the
        ' return URL is encoded before it goes into the query string.
        _ViewURL = DrataVia.ValdaRex.Management.PortalPage.GetURL(intPage) & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(DrataVia.ValdaRex.Management.Settings.Request.ReturnURL) & "&CTRNOTID="

        Dim intItemCount, intNewsDelay As Integer
        Dim colCategories As New ArrayList

        'set filter
        If GetMetaValue("categories").ToString <> "-1" Then
            ' E.g. a stored value "3;7" gives the filter list {"3", "7"}; the sentinel "-1" leaves
            ' the list empty.
            For Each strcat As String In GetMetaValue("categories").ToString.Split(";"c)
                colCategories.Add(strcat)
            Next
        End If

        'Change below for quantity of images here
        intItemCount = CType(GetMetaValue("itemcount"), Integer)
        ' Only 0 is replaced; a negative count passes through unchanged.
        If intItemCount = 0 Then intItemCount = 10
        intNewsDelay = CType(GetMetaValue("newsdelay"), Integer)
        ' E.g. 0 or -3 becomes 1, while 8 stays 8, so the markup always gets a delay of at least
        ' one second.
        If intNewsDelay < 1 Then
            intNewsDelay = 1
        End If
        playSpeed = intNewsDelay

        ' Both date arguments are DateTime.MinValue, since a VB date literal with only a time part
        ' has the date 1/1/0001; the text arguments are empty.
        headlines.DataSource = Management.Noticia.ListNonPaged(CType(GetMetaValue("searchenabled"), Boolean), intItemCount, 1, 0, colCategories, "", #12:00:00 AM#, #12:00:00 AM#, "", CType(GetMetaValue("headlineimg"), Integer))

        ' DataBind raises ItemDataBound synchronously for every row, which is why _ViewURL must
        ' already be set above.
        headlines.DataBind()
    End Sub

    Private Sub headlines_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles headlines.ItemDataBound

        ' Header, footer and separator items have no DataItem and are left as they are.
        If e.Item.DataItem Is Nothing Then
            Return
        End If
        Dim oNot As ValdaRex.BaseModules.ValueObjects.NoticiaViewModel = CType(e.Item.DataItem, ValdaRex.BaseModules.ValueObjects.NoticiaViewModel)

        ' Only items with an ImgOlho image are shown; the others are hidden below, so fewer rows
        ' than itemcount may appear.
        If Not String.IsNullOrEmpty(oNot.ImgOlho) Then
            With CType(e.Item.FindControl("lnkimage"), System.Web.UI.WebControls.HyperLink)
                .NavigateUrl = CStr(SetURL(oNot))
                ' Image address is the news item's folder path followed by the stored file name.
                .ImageUrl = Management.CentralNoticias.Tools.NewsPath(oNot.Id) & oNot.ImgOlho
            End With

            Dim lbl As System.Web.UI.WebControls.Label
            Dim label As System.Web.UI.WebControls.Label
            lbl = CType(e.Item.FindControl("lbldata"), System.Web.UI.WebControls.Label)
            ' FindControl returns Nothing when the template has no such control, and that field is
            ' then skipped.
            If Not lbl Is Nothing Then
                If CType(GetMetaValue("showdate"), Boolean) Then
                    lbl.Visible = True
                    lbl.Text = DrataVia.Library.DateTime.ToShortDate(oNot.Criacao)
                Else
                    lbl.Visible = False
                End If
            End If

            lbl = CType(e.Item.FindControl("lblHora"), System.Web.UI.WebControls.Label)
            If Not lbl Is Nothing Then
                If CType(GetMetaValue("showtime"), Boolean) Then
                    lbl.Visible = True
                    ' The time gets a " - " prefix only when the date is also shown, e.g. date and
                    ' time on gives "<date> - <time>".
                    If CType(GetMetaValue("showdate"), Boolean) Then
                        lbl.Text = " - "
                    Else
                        lbl.Text = ""
                    End If
                    label = lbl
                    label.Text = label.Text & oNot.Criacao.ToShortTimeString
                Else
                    lbl.Visible = False
                End If
            End If

            lbl = CType(e.Item.FindControl("lblFonte"), System.Web.UI.WebControls.Label)
            If Not lbl Is Nothing Then
                If (CType(GetMetaValue("showsource"), Boolean) AndAlso (Not String.IsNullOrEmpty(oNot.Fonte))) Then
                    ' The source gets a dash when the date or time setting is on; this goes by the
                    ' settings, not by whether those labels exist in the template.
                    If (Boolean.Parse(CStr(GetMetaValue("showdate"))) Or Boolean.Parse(CStr(GetMetaValue("showtime")))) Then
                        lbl.Text = " - "
                    Else
                        lbl.Text = ""
                    End If
                    lbl.Visible = True
                    label = lbl
                    label.Text = label.Text & oNot.Fonte
                Else
                    lbl.Visible = False
                End If
            End If


            lbl = CType(e.Item.FindControl("lblAuthor"), System.Web.UI.WebControls.Label)
            If Not lbl Is Nothing Then
                If CType(GetMetaValue("showauthor"), Boolean) Then
                    lbl.Visible = True
                    ' The dash follows the showsource setting only when a source was actually
                    ' written for this item.
                    If (Boolean.Parse(CStr(GetMetaValue("showdate"))) Or Boolean.Parse(CStr(GetMetaValue("showtime"))) Or (Boolean.Parse(CStr(GetMetaValue("showsource"))) AndAlso Not String.IsNullOrEmpty(oNot.Fonte))) Then
                        lbl.Text = " - "
                    Else
                        lbl.Text = ""
                    End If
                    ' The author is looked up from the creator id, and "N/A" is written when no
                    ' user is found.
                    Dim userinfo As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(oNot.Criador)
                    If (userinfo IsNot Nothing) Then
                        label = lbl
                        label.Text = label.Text & userinfo.FullName
                    Else
                        label = lbl
                        label.Text = label.Text & "N/A"
                    End If
                Else
                    lbl.Visible = False
                End If
            End If

            Dim lnk As System.Web.UI.WebControls.HyperLink
            lnk = CType(e.Item.FindControl("lnktitulo"), System.Web.UI.WebControls.HyperLink)
            If Not lnk Is Nothing Then
                If CType(GetMetaValue("showtitle"), Boolean) Then
                    lnk.Visible = True
                    lnk.NavigateUrl = CStr(SetURL(oNot))
                    lnk.Text = oNot.Titulo
                Else
                    lnk.Visible = False
                End If
            End If

            lbl = CType(e.Item.FindControl("lblSubTitulo"), System.Web.UI.WebControls.Label)
            If Not lbl Is Nothing Then
                ' The subtitle stays hidden when it is empty, even when showsubtitle is on.
                If (CType(GetMetaValue("showsubtitle"), Boolean) AndAlso (Not String.IsNullOrEmpty(oNot.Subtitulo))) Then
                    lbl.Visible = True
                    lbl.Text = oNot.Subtitulo
                Else
                    lbl.Visible = False
                End If
            End If

            lnk = CType(e.Item.FindControl("lnkolho"), System.Web.UI.WebControls.HyperLink)
            If Not lnk Is Nothing Then
                ' No setting governs the lead link; it shows whenever the item has lead text.
                If Not String.IsNullOrEmpty(oNot.OlhoNoticia) Then
                    lnk.Visible = True
                    lnk.NavigateUrl = CStr(SetURL(oNot))
                    lnk.Text = oNot.OlhoNoticia
                Else
                    lnk.Visible = False
                End If
            End If
        Else
            ' Rows without an image are hidden entirely rather than shown without one.
            e.Item.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' An item with its own PageId above 0 links to that page, with the same return parameter and
    ''' the encoded id. Otherwise, e.g. with PageId 0, the link is _ViewURL plus the encoded id.
    ''' There is no declared return type, so callers convert the result with CStr.
    ''' </summary>
    Private Function SetURL(ByVal Noticia As ValdaRex.BaseModules.ValueObjects.NoticiaViewModel)
        If (Noticia.PageId > 0) Then
            Return ValdaRex.Management.PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(DrataVia.ValdaRex.Management.Settings.Request.ReturnURL) & "&CTRNOTID=" & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        Else
            Return _ViewURL & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        End If
    End Function
End Class
