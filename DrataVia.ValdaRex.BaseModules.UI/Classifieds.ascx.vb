' Shows a paged list of classified items for one content instance in a repeater, and handles
' deleting and duplicating that content. Page_Load builds an encrypted edit URL into ViewState on
' first load or when a refresh is requested, then binds the current slice through BindDataBase. On
' every request it registers the detail-popup script and hooks the pager's command handler. Rows
' are filled in repclassifieds_ItemDataBound, and the footer builds its page links through
' SetPager and PagerDataBound. CurrentPage and ItemCount persist in ViewState, so a page click or
' a row delete rebinds the right slice. Deletes also remove the item's image files and gallery
' folder.
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.BaseProviders
Imports Settings = DrataVia.ValdaRex.Management.Settings

Partial Public Class Classifieds
    Inherits BaseModulesFactory

    ''' <summary>
    ''' One-based page number. It reads as 1 until PagerCommand stores another value, so the first
    ''' request shows the first page.
    ''' </summary>
    Private Property CurrentPage() As Integer
        Get
            If Me.ViewState("CurrentPage") Is Nothing Then
                Return 1
            Else
                Return CInt(Me.ViewState("CurrentPage"))

            End If
        End Get
        Set(ByVal Value As Integer)
            ' StateBag.Add replaces any value already stored under the key, so each page change
            ' overwrites the previous number.
            Me.ViewState.Add("CurrentPage", Value)
        End Set
    End Property

    ''' <summary>
    ''' Counted from the store and then kept in ViewState across postbacks; GetItemCount fills
    ''' it through the setter.
    ''' </summary>
    Private Property ItemCount() As Integer
        Get
            ' On first read the count is fetched. GetItemCount writes it back through the setter,
            ' so the read below finds it.
            If Me.ViewState("ItemCount") Is Nothing Then
                GetItemCount()
            End If

            Return CInt(Me.ViewState("ItemCount"))
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState.Add("ItemCount", Value)
        End Set
    End Property

    ''' <summary>
    ''' Fixed identifier that Page_Load passes to Modules.GetByGuid to find this module's component
    ''' path.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "5C2DDA58-148B-45D8-90CD-1F75015CC2D8"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "classifieds"
        End Get
    End Property
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Classifieds.aspx"
        End Get
    End Property
    Public Overrides ReadOnly Property EditText() As String
        Get
            Return "insert"
        End Get
    End Property
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Declares the settings and defaults this module exposes. pageitems is read by BindDataBase
    ''' and SetPager, and 0 there turns paging off. linkonimage is read during row binding.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of Metadata)
        Get
            Dim mData As New List(Of Metadata)

            AddMetaData(mData, Metadata.InputTypes.WFPPagingCombo, "pageitems", 0)
            AddMetaData(mData, Metadata.InputTypes.WFPCheckBox, "linkonimage", False)
            AddMetaData(mData, Metadata.InputTypes.WFPCheckBox, "richdescription", False)
            AddMetaData(mData, Metadata.InputTypes.WFPCheckBox, "additempath", False)
            AddMetaData(mData, Metadata.InputTypes.WFPPagingCombo, "refreshtime", 8)

            Return mData
        End Get
    End Property
    ''' <summary>
    ''' Deletes every item's image files first, while the item list still supplies the file names.
    ''' It then removes the content's TMPCLASSIFIED_ folder and finally all item records for
    ''' ContentId.
    ''' </summary>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean

        ' Page size 0 and start 0 are the same arguments BindDataBase passes when paging is off,
        ' so every item of the content is listed.
        Dim items As List(Of ValueObjects.Classifieds) = Management.Classifieds.List(ContentId, 0, 0)
        ' Image paths stored on items are relative to the area path of the page that holds this
        ' content. The temporary folder below uses the same base.
        Dim path As String = ValdaRex.Management.Area.GetPath(ValdaRex.Management.PortalPage.GetInfo(ValdaRex.Management.Content.GetInfo(ContentId).PageId).Area.Id)

        For i As Integer = 0 To items.Count - 1
            DeleteImages(path, items(i))
        Next

        ' Borra los items del classifiedStore de la categoria
        Folders.Delete(Server.MapPath(String.Format("{0}TMPCLASSIFIED_{1}/", path, ContentId)), Nothing)
        Management.Classifieds.DeleteAll(ContentId)
        Return True

    End Function
    ''' <summary>
    ''' Copies each item record of BaseContentId under NewContentId. It returns False as soon as one
    ''' Create returns 0 or anything throws, and items created before that point stay in place.
    ''' </summary>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean

        Try
            Dim items As List(Of ValueObjects.Classifieds) = Management.Classifieds.List(BaseContentId, 0, 0)
            For i As Integer = 0 To items.Count - 1
                Dim cItem As New ValueObjects.Classifieds
                Library.Objects.Clone(cItem, items(i))
                ' The source id is cleared so the clone does not carry the original record's key,
                ' and ContentId moves it to the new content.
                cItem.Id = 0
                cItem.ContentId = NewContentId
                If Management.Classifieds.Create(cItem) = 0 Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String

        Return ""

    End Function
    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
        Return Nothing
    End Function
    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean

    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The edit URL and first binding happen only when nothing is stored yet or a refresh is
        ' requested. On ordinary postbacks the repeater rebuilds from ViewState, and the delete or
        ' pager handlers rebind as needed.
        If Me.ViewState("EditPath") Is Nothing Or Settings.Request.NeedsRefresh Then
            'proceso el pagepath 
            Dim EditPath As String = ValdaRex.Management.Modules.GetByGuid(Me.ModuleGUID).Component

            'elimino el filename si es que tiene
            If EditPath.LastIndexOf("/") > 0 Then
                ' Keeps everything up to and including the last slash, so "x/y.ascx" becomes "x/".
                ' A component with no slash, or only a leading one, is kept whole.
                EditPath = EditPath.Substring(0, EditPath.LastIndexOf("/") + 1)
            End If

            EditPath = Settings.AppSettings.Paths.Modules & EditPath
            If Not EditPath.EndsWith("/") Then EditPath &= "/"
            ' Joining the modules root with a component that starts with a slash can produce "//",
            ' which this collapses.
            EditPath = EditPath.Replace("//", "/")

            ' ITEMID is left empty on purpose: row binding appends each item's encrypted id to
            ' this stored string to form the edit link.
            EditPath &= "Classifieds.aspx?ID=" & Encryption.EncNumber(CInt(Me.ID)) & "&PAGEID=" & Encryption.EncNumber(Settings.Request.CurrentPage.Id) & "&ACTION=" & Encryption.EncNumber(CInt(Settings.Request.Action)) & "&ITEMID="
            ' Stored so later postbacks, LoadScript and row binding reuse the same URL without
            ' recomputing it.
            Me.ViewState.Add("EditPath", EditPath)

            'Cargo el repeater
            BindDataBase()
        End If

        ' Runs on every request, including postbacks that skip binding, because the rendered rows
        ' call ShowPopUpClassifiedDetail.
        LoadScript()

        ' Iniciliza los manejadores
        InitHandlers()


    End Sub
    ''' <summary>
    ''' Emits a client function that opens ClassifiedsDetail.aspx in the rwClassifiedsDetail window
    ''' for an encrypted item id. The base folder is everything in EditPath before
    ''' "Classifieds.aspx", so it depends on Page_Load having stored EditPath.
    ''' </summary>
    Private Sub LoadScript()
        Dim EditPath As String = CStr(ViewState("EditPath"))
        EditPath = EditPath.Substring(0, EditPath.IndexOf("Classifieds.aspx"))

        Dim script As New System.Text.StringBuilder
        script.AppendLine("function ShowPopUpClassifiedDetail(MySelectedItem){")
        script.AppendFormat("    window.radopen(""{0}ClassifiedsDetail.aspx?ITEMID="" + MySelectedItem + ""&PAGEID={1}", EditPath, Encryption.EncNumber(Settings.Request.CurrentPage.Id))
        ' ACTION is added only when the request carries an action, whereas the edit URL always
        ' includes it.
        If Settings.Request.Action <> RequestSettings.RequestAction.None Then
            script.AppendFormat("&ACTION={0}", Encryption.EncNumber(CInt(Settings.Request.Action)))
        End If
        script.AppendLine(""" , ""rwClassifiedsDetail"");")
        script.AppendLine("}")
      
        ' The fixed type and key mean the block is emitted once per page even if registered more
        ' than once.
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "ClassifiedsDetail", script.ToString, True)
    End Sub

    Private Sub repclassifieds_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles repclassifieds.ItemCommand
        Select Case e.CommandName
            ' The DELETE command comes from the btndel button set up in row binding, with the item
            ' id as its argument.
            Case "DELETE"

                'Elimina las imagenes asociadas al classified
                DeleteImages(ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id), Management.Classifieds.GetInfo(CInt(e.CommandArgument)))

                ' The record is read by GetInfo above before this delete, because its image names
                ' are needed to remove the files.
                Management.Classifieds.Delete(CInt(e.CommandArgument))
                ' Recounts so the pager rebuilt during the following bind reflects the smaller
                ' total.
                GetItemCount()
                BindDataBase()
        End Select
    End Sub
    ''' <summary>
    ''' Removes the main image, the thumbnail and each gallery image, all relative to basePath, then
    ''' the item's CLASSIFIED_&lt;id&gt; folder. Empty names are skipped, so no delete is issued
    ''' against basePath alone.
    ''' </summary>
    Private Sub DeleteImages(ByVal basePath As String, ByVal ClassifiedInfo As ValueObjects.Classifieds)

        If Not String.IsNullOrEmpty(ClassifiedInfo.Image) Then
            Files.DeleteFile(Server.MapPath(basePath & ClassifiedInfo.Image), Nothing)
        End If

        If Not String.IsNullOrEmpty(ClassifiedInfo.Thumbnail) Then
            Files.DeleteFile(Server.MapPath(basePath & ClassifiedInfo.Thumbnail), Nothing)
        End If

        For i As Integer = 0 To ClassifiedInfo.Images.Count - 1
            If Not String.IsNullOrEmpty(ClassifiedInfo.Images(i).Image) Then
                Files.DeleteFile(Server.MapPath(basePath & ClassifiedInfo.Images(i).Image), Nothing)
            End If
        Next

        'Elimina galeria
        Folders.Delete(Server.MapPath(String.Format("{0}CLASSIFIED_{1}/", basePath, ClassifiedInfo.Id)), Nothing)

    End Sub
    Private Sub repclassifieds_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repclassifieds.ItemDataBound

        Select Case e.Item.ItemType 'Tipo de fila
            ' The footer holds the pager; item rows get per-item links and labels.
            Case ListItemType.Footer
                'Configuro el pager
                SetPager(e.Item)

            ' Edit and delete controls appear only in edit mode for users who may edit this
            ' content instance; everyone else gets them hidden.
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim Item As ValueObjects.Classifieds = CType(e.Item.DataItem, ValueObjects.Classifieds)

                ' Acciones del authoring
                If Settings.Request.IsEditMode And PortalCore.Security.User.IsContentEditor(CInt(Me.ID)) Then
                    Dim editlnk As HyperLink = CType(e.Item.FindControl("editlink"), HyperLink)
                    If Not editlnk Is Nothing Then
                        ' The link is the stored EditPath with the item's encrypted id filling the
                        ' trailing ITEMID= parameter, opened through the client ShowNewForm
                        ' function.
                        editlnk.NavigateUrl = "javascript:ShowNewForm('" & ViewState("EditPath") & Encryption.EncNumber(Item.Id) & "');"
                    End If
                    editlnk.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/common/Images/icons/edit.png"
                    Dim btndel As ImageButton = CType(e.Item.FindControl("btndel"), ImageButton)
                    If Not btndel Is Nothing Then
                        ' The prompt fills the glossary "msgsurem" format with the lower-cased
                        ' word for item. Returning the confirm result lets Cancel stop the
                        ' postback.
                        btndel.Attributes.Add("onclick", "return confirm('" & String.Format(Glossary.GetText("msgsurem", Nothing), Glossary.GetText("item", Nothing).ToLower) & "');")
                        ' DELETE plus the item id routes the click to repclassifieds_ItemCommand.
                        btndel.CommandName = "DELETE"
                        btndel.CommandArgument = CStr(Item.Id)
                    End If
                    btndel.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/common/Images/Icons/delete.png"
                Else
                    Dim editlnk As HyperLink = CType(e.Item.FindControl("editlink"), HyperLink)
                    If Not editlnk Is Nothing Then editlnk.Visible = False

                    Dim btndel As ImageButton = CType(e.Item.FindControl("btndel"), ImageButton)
                    If Not btndel Is Nothing Then btndel.Visible = False
                End If

                'Configuro thumbnail
                Dim ImgThumb As Image = CType(e.Item.FindControl("imgthumbnail"), Image)
                Dim anchor As HyperLink = CType(e.Item.FindControl("lnkthumbnail"), HyperLink)
                ' With linkonimage set, the thumbnail becomes a link to the detail popup, shown
                ' only when the item has both a thumbnail and a title. Otherwise a plain image is
                ' shown when a thumbnail exists.
                If CBool(GetMetaValue("linkonimage")) Then

                    If Not anchor Is Nothing Then
                        anchor.Visible = True
                        If Item.Thumbnail <> "" Then
                            anchor.ImageUrl = ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id) & Item.Thumbnail
                            If Item.Title <> "" Then
                                anchor.NavigateUrl = "javascript:ShowPopUpClassifiedDetail(""" & Encryption.EncNumber(Item.Id) & """);"
                            Else
                                anchor.Visible = False
                            End If
                        Else
                            anchor.Visible = False
                        End If
                    End If
                    If Not ImgThumb Is Nothing Then ImgThumb.Visible = False
                Else
                    ImgThumb.Visible = True
                    'configuro la imagen
                    If Not ImgThumb Is Nothing Then
                        If Item.Thumbnail <> "" Then
                            ImgThumb.ImageUrl = ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id) & Item.Thumbnail
                        Else
                            ImgThumb.Visible = False
                        End If
                    End If
                    If Not anchor Is Nothing Then anchor.Visible = False

                End If

                'Configuro el titulo
                anchor = CType(e.Item.FindControl("lnktitle"), HyperLink)
                If Not anchor Is Nothing Then
                    If Item.Title <> "" Then
                        ' The title is HTML-encoded before display, and the link opens the same
                        ' detail popup by encrypted id.
                        anchor.Text = System.Web.HttpUtility.HtmlEncode(Item.Title)
                        anchor.NavigateUrl = "javascript:ShowPopUpClassifiedDetail(""" & Encryption.EncNumber(Item.Id) & """);"
                    Else
                        anchor.Visible = False
                    End If
                End If

                Dim lblText As Label = CType(e.Item.FindControl("lblprice"), Label)
                If Not lblText Is Nothing Then
                    ' A price of 0 shows the glossary "uprequest" text instead of an amount.
                    ' Nonzero prices are formatted as currency in the current culture.
                    If Item.Price <> 0 Then
                        lblText.Text = Format(Item.Price, "Currency")
                    Else
                        lblText.Text = Management.MngGlossary.GetText("uprequest")
                    End If

                End If

                anchor = CType(e.Item.FindControl("lnkusername"), HyperLink)
                If Not anchor Is Nothing Then
                    ' The user name is always encoded and shown; it becomes a mailto link only
                    ' when an email is present.
                    anchor.Text = System.Web.HttpUtility.HtmlEncode(Item.UserName)
                    If Item.UserEmail <> "" Then
                        anchor.NavigateUrl = "mailto:" & Item.UserEmail
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Stores the current total for this content through the ItemCount setter, so later reads skip
    ''' the store.
    ''' </summary>
    Private Sub GetItemCount()
        ItemCount = Management.Classifieds.ListCount(CInt(ID))
    End Sub
    Private Sub SetPager(ByVal rptPager As RepeaterItem)

        'Si no debe paginar
        If GetMetaValue("pageitems") = 0 OrElse GetMetaValue("pageitems") >= ItemCount Then
            Exit Sub
        End If

        ' Paging is active past this point, so the footer's hidden pager row is made visible.
        Dim tr As System.Web.UI.HtmlControls.HtmlTableRow = CType(rptPager.FindControl("pager"), System.Web.UI.HtmlControls.HtmlTableRow)
        tr.Visible = True

        'Mensaje actual
        Dim lblpagina As Label = CType(rptPager.FindControl("lblpagina"), Label)
        lblpagina.Text = String.Format(Management.MngGlossary.GetText("page"), CurrentPage)

        'enlaces
        Dim pagerRepeater As Repeater = CType(rptPager.FindControl("rptpager"), Repeater)
        Dim Pages As New List(Of Integer)
        ' Ceiling division. With pageitems 10 and 25 items, Int(2.5) gives 2, and the remainder 5
        ' adds one, giving pages 1 to 3.
        Dim lastPage As Integer = CInt(Int(ItemCount / GetMetaValue("pageitems")))
        If ItemCount Mod GetMetaValue("pageitems") <> 0 Then lastPage += 1

        For i As Integer = 1 To lastPage
            Pages.Add(i)
        Next

        ' The nested repeater is bound here, inside the outer footer's binding, so its row handler
        ' must be attached before DataBind.
        AddHandler pagerRepeater.ItemDataBound, AddressOf PagerDataBound
        pagerRepeater.DataSource = Pages
        pagerRepeater.DataBind()

    End Sub

    Private Sub PagerDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim lnk As LinkButton = CType(e.Item.FindControl("lnkpage"), LinkButton)
                lnk.CommandArgument = CStr(e.Item.DataItem)
                lnk.Text = CStr(e.Item.DataItem)
                ' The link for the page already shown is disabled so it cannot post back to
                ' itself.
                If CDbl(lnk.CommandArgument) = CurrentPage Then lnk.Enabled = False
        End Select

    End Sub

    ''' <summary>
    ''' The pager repeater's ItemCommand handler is attached in code rather than declared, so it
    ''' must be re-attached on every request once the outer repeater's controls exist. Without it, a
    ''' page-link click would reach no handler.
    ''' </summary>
    Private Sub InitHandlers()
        If repclassifieds.Items.Count = 0 Then
            Exit Sub
        End If

        Dim rpf As RepeaterItem = Nothing

        For i As Integer = 0 To repclassifieds.Controls.Count - 1
            ' Only RepeaterItem children are checked; the search stops at the first footer found.
            If repclassifieds.Controls(i).GetType.ToString = GetType(RepeaterItem).ToString Then
                If CType(repclassifieds.Controls(i), RepeaterItem).ItemType = ListItemType.Footer Then
                    rpf = CType(repclassifieds.Controls(i), RepeaterItem)
                    Exit For
                End If
            End If
        Next
        'Manejador de eventos del control anidado
        If rpf Is Nothing Then
            Exit Sub
        End If
        Dim rpt As Repeater = CType(rpf.FindControl("rptpager"), Repeater)

        AddHandler rpt.ItemCommand, AddressOf PagerCommand

    End Sub
    ''' <summary>
    ''' The clicked page number from the link's CommandArgument becomes CurrentPage, and the list is
    ''' rebound for that slice.
    ''' </summary>
    Private Sub PagerCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs)
        CurrentPage = CInt(e.CommandArgument)
        BindDataBase()
    End Sub

    ''' <summary>
    ''' Turns the page number into a start offset. With pageitems 10 and CurrentPage 3, sp is 20 and
    ''' rpp is 10. With pageitems 0 both stay 0 and the whole list is requested.
    ''' </summary>
    Private Sub BindDataBase()
        Dim rpp As Integer = 0
        Dim sp As Integer = 0
        If GetMetaValue("pageitems") > 0 Then
            sp = CInt(GetMetaValue("pageitems") * (CurrentPage - 1))
            rpp = CInt(GetMetaValue("pageitems"))
        End If

        repclassifieds.DataSource = Management.Classifieds.List(CInt(Me.ID), rpp, sp)
        repclassifieds.DataBind()


    End Sub



End Class
