' Shows a set of news banner images, each linking to its news item's detail page.
' MetadataCollection builds and caches the settings schema: detail page, item count, delay and
' categories. Page_Load binds on the first load or on a refresh and then copies the delay into
' playSpeed. BindList resolves the URL prefix and the category filter, fetches the items and binds
' the repeater. banners_ItemDataBound sets each banner's link and image through SetURL, which
' needs _ViewURL from BindList.
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

Partial Public Class NewsBanner
    Inherits BaseModulesFactory
    Implements ValdaRex.ValueObjects.Modules.ILicensedModule

    Public Sub New()
    End Sub

#Region "Declarações Públicas"
    ' Detail page address (ends in "&CTRNOTID=") and scroll delay in seconds, set by BindList.
    Private _ViewURL As String
    ''' <summary>
    ''' Protected so the .ascx markup can read it; it is assigned in Page_Load only when binding, so
    ''' on other requests it keeps its default of 0.
    ''' </summary>
    Protected playSpeed As Integer

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    Public Overrides Function LicenseOK() As Boolean Implements ValdaRex.ValueObjects.Modules.ILicensedModule.LicenseOK
        Return SELVILOR.License.Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12")
    End Function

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

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on banners_ItemDataBound can attach to the
    ''' repeater.
    ''' </summary>
    Protected WithEvents banners As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Separate from HeadlineScroll's lock, so the two modules never block each other while
    ''' building metadata.
    ''' </summary>
    Private Shared syncObject As New Object()

#Region "Metadata"

    ''' <summary>
    ''' Same double-checked pattern as the headline module: the unlocked read serves hits, and a
    ''' miss locks and re-reads before building.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim cacheKey As String = "WFCENTRAL.META.NEWSBANNER"
            Dim objMeta As List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata) = CType(Management.CentralNoticias.Tools.GetFromCache(cacheKey), List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata))

            ' Verify whether the metadata exists in the cache or not. If not, we will grab a lock and double check.
            If (objMeta Is Nothing) Then
                SyncLock syncObject
                    objMeta = CType(Management.CentralNoticias.Tools.GetFromCache(cacheKey), List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata))

                    If (objMeta Is Nothing) Then

                        Dim Meta As New List(Of ValdaRex.ValueObjects.Modules.Metadata)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Page, "detailurl", 0)
                        ' Defaults of 5 items and a 5-second delay; detailurl 0 means the current
                        ' page.
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Integer, "itemcount", 5)
                        AddMetaData(Meta, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Integer, "newsdelay", 5)

                        Dim metaItem As New DrataVia.ValdaRex.ValueObjects.Modules.Metadata
                        With metaItem
                            ' -1 is the sentinel BindList checks before splitting the stored ids
                            ' on ';'.
                            .DefaultValue = -1
                            .InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.MultiList
                            .PropertyName = "categories"
                            .PropertyTitle = "categories"
                            .Validation = ""
                            .ListItems = New List(Of System.Web.UI.WebControls.ListItem)
                            Dim org As System.Collections.Generic.IEnumerable(Of DrataVia.ValdaRex.BaseModules.ValueObjects.Editoria) = Management.Editoria.List
                            For i As Integer = 0 To org.Count - 1
                                .ListItems.Add(New System.Web.UI.WebControls.ListItem(org(i).Nome, org(i).Id))
                            Next
                        End With
                        Meta.Add(metaItem)

                        ' Cached together with the category-list key, since the options embed that
                        ' list.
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
            If Me.ViewState.Item("Initialized") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState.Item("Initialized"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("Initialized", value)
        End Set
    End Property

#End Region

#Region "Carregamento"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Me.Initialized Or DrataVia.ValdaRex.Management.Settings.Request.NeedsRefresh Then
            Select Case DrataVia.ValdaRex.Management.Settings.Request.Action
                Case ValdaRex.ValueObjects.RequestSettings.RequestAction.LoadSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.EditSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.LoadPopupSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.EditPopupSettings, ValdaRex.ValueObjects.RequestSettings.RequestAction.Load, ValdaRex.ValueObjects.RequestSettings.RequestAction.ForceRefresh, ValdaRex.ValueObjects.RequestSettings.RequestAction.Refresh
                    ' carrega o post
                    BindList()
                    ' Taken directly from the setting with no lower bound, after BindList has run.
                    playSpeed = CType(GetMetaValue("newsdelay"), Integer)
            End Select
            Me.Initialized = True
        End If
        Management.CentralNoticias.Tools.AddCacheDependency()

    End Sub

#End Region


    Private Function CreateLinkButton(itemIndex As Integer) As System.Web.UI.WebControls.LinkButton
        Dim linkButton As New System.Web.UI.WebControls.LinkButton()

        ' Label is 1-based while the ID and the script argument are 0-based; e.g. index 2 gives
        ' text "3", ID "Button2" and the click script "showItemByIndex(2); return false;". The
        ' false return stops the postback.
        linkButton.Text = (itemIndex + 1).ToString()
        linkButton.ID = [String].Format("Button{0}", itemIndex)
        linkButton.OnClientClick = [String].Format("showItemByIndex({0}); return false;", itemIndex)
        linkButton.CssClass = "buttonClass"

        Return linkButton
    End Function


    Private Sub BindList()

        Dim intPage As Integer = CType(GetMetaValue("detailurl"), Integer)
        ' Falls back to the current page when no detail page is configured.
        If intPage = 0 Then
            intPage = DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Id
        End If
        _ViewURL = DrataVia.ValdaRex.Management.PortalPage.GetURL(intPage) & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(DrataVia.ValdaRex.Management.Settings.Request.ReturnURL) & "&CTRNOTID="

        Dim intItemCount, intNewsWidth, intNewsHeight As Integer
        Dim colCategories As New ArrayList

        'set filter
        If GetMetaValue("categories").ToString <> "-1" Then
            For Each strcat As String In GetMetaValue("categories").ToString.Split(";"c)
                colCategories.Add(strcat)
            Next
        End If

        'Change below for quantity of images here
        intItemCount = CType(GetMetaValue("itemcount"), Integer)
        ' Only 0 is replaced by 10; negative values pass through.
        If intItemCount = 0 Then intItemCount = 10
        intNewsHeight = CType(GetMetaValue("height"), Integer)
        intNewsWidth = CType(GetMetaValue("width"), Integer)

        ' The date arguments are DateTime.MinValue, the text arguments are empty, and the last
        ' argument is fixed at 0.
        banners.DataSource = Management.Noticia.ListNonPaged(False, intItemCount, 0, 1, colCategories, "", #12:00:00 AM#, #12:00:00 AM#, "", 0)

        ' Raises banners_ItemDataBound for each row; this happens after _ViewURL is set.
        banners.DataBind()
    End Sub

    Private Sub banners_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles banners.ItemDataBound
        ' Skips non-data items such as header, footer and separator.
        If e.Item.DataItem Is Nothing Then
            Return
        End If
        Dim oNot As ValdaRex.BaseModules.ValueObjects.NoticiaViewModel = CType(e.Item.DataItem, ValdaRex.BaseModules.ValueObjects.NoticiaViewModel)

        Dim lnk As System.Web.UI.WebControls.HyperLink
        lnk = CType(e.Item.FindControl("lnkbanner"), System.Web.UI.WebControls.HyperLink)

        lnk.NavigateUrl = CStr(SetURL(oNot))
        ' Banner image address is the news folder path for the id followed by ImgBanner.
        lnk.ImageUrl = Management.CentralNoticias.Tools.NewsPath(oNot.Id) & oNot.ImgBanner
    End Sub


    Private Function SetURL(ByVal Noticia As ValdaRex.BaseModules.ValueObjects.NoticiaViewModel)
        ' Uses the item's own page when PageId is above 0, and otherwise the BindList prefix plus
        ' the encoded id.
        If (Noticia.PageId > 0) Then
            Return ValdaRex.Management.PortalPage.GetURL(Noticia.PageId) & "?CTRRETURL=" & DrataVia.Library.Encryption.EncQueryStr(DrataVia.ValdaRex.Management.Settings.Request.ReturnURL) & "&CTRNOTID=" & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        Else
            Return _ViewURL & DrataVia.Library.Encryption.EncNumber(Noticia.Id)
        End If
    End Function

End Class
