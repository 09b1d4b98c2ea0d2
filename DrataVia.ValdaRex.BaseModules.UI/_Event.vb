' Lists the event records of one content in a Repeater, with optional paging, edit and delete
' controls for content editors in edit mode, and a per-event calendar link. Page_Load builds the
' edit form URL and caches it in ViewState on first load or when a refresh is requested, then sets
' texts and binds the data. On every load, InitHandlers reattaches the pager's command handler,
' because handlers added at run time are not kept across postbacks. CurrentPage and ItemCount live
' in ViewState, and BindDataBase turns the pageitems setting and CurrentPage into a take/skip pair
' for Management.Events.List. Duplication and deletion copy or remove the event records of a
' content.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Globalization.Glossary
Imports Settings = DrataVia.ValdaRex.Management.Settings
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary
Imports DateTime = System.DateTime

Partial Public Class _Event
    Inherits BaseModulesFactory

#Region "Variable Declaration Section"
    ''' <summary>
    ''' Its ItemCommand and ItemDataBound events drive deletion and per-row rendering.
    ''' </summary>
    Protected WithEvents repevent As Repeater
    ''' <summary>
    ''' Shown only when both the txtseemore and lnkseemore settings are filled.
    ''' </summary>
    Protected WithEvents lnkseemore As HyperLink
#End Region

#Region "Module properties"
    ''' <summary>
    ''' Module GUID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "22298063-DDCC-42C1-95B3-953B92B85B48"
        End Get
    End Property
    ''' <summary>
    ''' Module name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "event"
        End Get
    End Property
    ''' <summary>
    ''' Configuration page name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Event.aspx"
        End Get
    End Property
    ''' <summary>
    ''' Edit operation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property EditText() As String
        Get
            Return "insert"
        End Get
    End Property
    ''' <summary>
    ''' Interactive
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Metadata Collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The AddMetaData function is called.</remarks>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            ' Declares the module settings with their defaults: showoutlook on, an empty see-more
            ' link and text, and pageitems 0, which turns paging off in SetPager and BindDataBase.
            Dim Metadatacol As New List(Of Metadata)
            AddMetaData(Metadatacol, Metadata.InputTypes.Checkbox, "showoutlook", True)
            AddMetaData(Metadatacol, Metadata.InputTypes.Link, "lnkseemore", "")
            AddMetaData(Metadatacol, Metadata.InputTypes.Text, "txtseemore", "")
            AddMetaData(Metadatacol, Metadata.InputTypes.TextNumber, "pageitems", 0)
            Return Metadatacol
        End Get
    End Property
#End Region

#Region "Create - Duplicate - Delete - Export Content"
    ''' <summary>
    ''' Delete Content
    ''' </summary>
    ''' <param name="ContentId">The content_id</param>
    ''' <returns></returns>
    ''' <remarks>The Events Management-DeleteAll function is called</remarks>
    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        Management.Events.DeleteAll(ContentId)
        Return True
    End Function
    ''' <summary>
    ''' Duplicate a Content
    ''' </summary>
    ''' <param name="BaseContentId">The original_content_id.</param>
    ''' <param name="NewContentId">The content_id that is new.</param>
    ''' <returns></returns>
    ''' <remarks>The Events Management-List function is called.
    ''' The Events Management-Create function is called.</remarks>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
        Try
            Dim oTable As List(Of ValueObjects.Events)
            oTable = Management.Events.List(BaseContentId)
            ' The List result is indexed directly, so a Nothing result throws and the Catch
            ' reports it as False.
            For i As Integer = 0 To oTable.Count - 1
                Dim oMntEvent As New ValueObjects.Events
                DrataVia.Library.Objects.Clone(oMntEvent, oTable(i))
                oMntEvent.Id = 0
                oMntEvent.ContentId = NewContentId
                ' Stops at the first Create that returns 0, leaving earlier copies in place and
                ' returning False.
                If Management.Events.Create(oMntEvent) = 0 Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Export Content
    ''' </summary>
    ''' <param name="ContentId">The content_id to export</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
        Return ""
    End Function
    ''' <summary>
    ''' Get COntent Dependencies
    ''' </summary>
    ''' <param name="ContentId">The content_id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As ArrayList
    End Function
    ''' <summary>
    ''' Import Content
    ''' </summary>
    ''' <param name="ContentId">The content_id to import</param>
    ''' <param name="ContentConfig">The configuration that will be used</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
    End Function
#End Region

#Region "Module Management"
#Region "Private Members"
    ''' <summary>
    ''' Defaults to page 1 when nothing has been stored for this control yet.
    ''' </summary>
    Private Property CurrentPage() As Integer
        Get
            If ViewState("CurrentPage") Is Nothing Then
                Return 1
            End If
            Return ViewState("CurrentPage")
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("CurrentPage", value)
        End Set
    End Property

    ''' <summary>
    ''' Filled lazily: the first read calls GetItemCount, which writes back through the setter, so
    ''' later reads skip the count query.
    ''' </summary>
    Private Property ItemCount() As Integer
        Get
            If ViewState("ItemCount") Is Nothing Then
                GetItemCount()
            End If
            Return CInt(ViewState("ItemCount"))
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("ItemCount", Value)
        End Set
    End Property
#End Region

#Region "Public Members"
    ''' <summary>
    ''' Calendar link text taken from the glossary; it is empty until set.
    ''' </summary>
    Public Property LinkOutlook() As String
        Get
            If ViewState("LinkOutlook") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("LinkOutlook"))
            End If
        End Get
        Set(ByVal value As String)
            ViewState.Add("LinkOutlook", value)
        End Set
    End Property
#End Region

#Region "Private Methods"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Runs only when no edit path is cached yet or the request asks for a refresh. On ordinary
        ' postbacks the Repeater is rebuilt from its ViewState, so TrataRegionalization and
        ' BindDataBase are skipped.
        If ViewState("EditPath") Is Nothing Or Settings.Request.NeedsRefresh Then
            Dim EditPath As String = DrataVia.ValdaRex.Management.Modules.GetByGuid(ModuleGUID).Component
            ' Keeps only the folder part of the module's component path. Example:
            ' "events/list.ascx" becomes "events/", while a path whose only slash is at index 0 is
            ' left whole.
            If EditPath.LastIndexOf("/") > 0 Then
                EditPath = EditPath.Substring(0, EditPath.LastIndexOf("/") + 1)
            End If
            EditPath = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Modules & EditPath
            If Not EditPath.EndsWith("/") Then
                EditPath = EditPath & "/"
            End If
            ' Collapses a double slash that can appear when the modules root and the folder are
            ' joined.
            EditPath = EditPath.Replace("//", "/")

            ' Ends with an empty ITEMID parameter so that each row can append its own encrypted
            ' event id.
            EditPath &= "Event.aspx?ID=" & Encryption.EncNumber(CInt(ID)) & "&PAGEID=" & Encryption.EncNumber(DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Id) & "&ACTION=" & Encryption.EncNumber(CInt(DrataVia.ValdaRex.Management.Settings.Request.Action)) & "&ITEMID="
            ViewState.Add("EditPath", EditPath)

            TrataRegionalization()
            BindDataBase()
        End If

        ' Runs on every load, postbacks included, so the pager's ItemCommand handler is attached
        ' before postback events are raised.
        InitHandlers()
    End Sub

    Private Sub TrataRegionalization()

        ' The glossary text is formatted with an empty argument, which empties any {0}
        ' placeholder, and then trimmed.
        LinkOutlook = String.Format(MngGlossary.GetText("outlooklink"), "").Trim()

        If Not (lnkseemore Is Nothing) Then
            If GetMetaValue("txtseemore") <> "" AndAlso GetMetaValue("lnkseemore") <> "" Then
                lnkseemore.Text = GetMetaValue("txtseemore")
                lnkseemore.NavigateUrl = GetMetaValue("lnkseemore")
                lnkseemore.Visible = True
            Else
                lnkseemore.Visible = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Any command, not only DELETE, ends in a rebind of the current page.
    ''' </summary>
    Private Sub repevent_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles repevent.ItemCommand
        Select Case e.CommandName
            Case "DELETE"
                Management.Events.Delete(CInt(e.CommandArgument))
                ' Recounts after a delete so that the pager works from the new total.
                GetItemCount()
        End Select

        BindDataBase()
    End Sub

    Private Sub repevent_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repevent.ItemDataBound

        ' The footer carries the pager, so it is set up before the guard that limits the rest of
        ' the method to data rows.
        If e.Item.ItemType = ListItemType.Footer Then SetPager(e.Item)
        If e.Item.ItemType <> ListItemType.Item And e.Item.ItemType <> ListItemType.AlternatingItem Then Exit Sub

        Dim eventItem As ValueObjects.Events = CType(e.Item.DataItem, ValueObjects.Events)

        ' An event counts as past only when it has an end date at or before the server's current
        ' time; past events get struck-through text below.
        Dim ActiveDatePassed As Boolean = eventItem.EndDate.HasValue AndAlso eventItem.EndDate.Value <= DateTime.Now

        If eventItem.EndDate IsNot Nothing Then
            Dim lbldateopen As Label
            lbldateopen = CType(e.Item.FindControl("lbldateopen"), Label)
            If Not lbldateopen Is Nothing Then
                ' Emits an HTML comment holding the end date as dd/MM/yyyy HH:mm:ss, closed by the
                ' lbldateclose label; with no end date both labels are hidden.
                lbldateopen.Text = "<!--ENDDATE DT=" & eventItem.EndDate.Value.ToString("dd/MM/yyyy HH:mm:ss") & "-->"
            End If
            lbldateopen = CType(e.Item.FindControl("lbldateclose"), Label)
            If Not lbldateopen Is Nothing Then
                lbldateopen.Text = "<!--/ENDDATE-->"
            End If
        Else
            Dim lbldateopen As Label
            lbldateopen = CType(e.Item.FindControl("lbldateopen"), Label)
            If Not lbldateopen Is Nothing Then
                lbldateopen.Visible = False
            End If
            lbldateopen = CType(e.Item.FindControl("lbldateclose"), Label)
            If Not lbldateopen Is Nothing Then
                lbldateopen.Visible = False
            End If
        End If


        ' And evaluates both sides, so IsContentEditor is called even outside edit mode. The edit
        ' and delete controls stay visible only for content editors of this id in edit mode.
        If Settings.Request.IsEditMode And PortalCore.Security.User.IsContentEditor(CInt(ID)) Then
            Dim editlink As HyperLink
            editlink = CType(e.Item.FindControl("editlink"), HyperLink)
            If Not editlink Is Nothing Then
                ' Appends the encrypted event id to the cached edit path, which ends with ITEMID=.
                editlink.NavigateUrl = "javascript:ShowNewForm('" & ViewState("EditPath") & Encryption.EncNumber(eventItem.Id) & "');"
                editlink.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/common/Images/Icons/edit.png"
            End If

            Dim btndel As ImageButton
            btndel = CType(e.Item.FindControl("btndel"), ImageButton)
            If Not btndel Is Nothing Then
                btndel.Attributes.Add("onclick", "return confirm('" & String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("item").ToLower) & "');")
                btndel.CommandName = "DELETE"
                ' The event id travels as the CommandArgument to repevent_ItemCommand, which
                ' converts it back with CInt.
                btndel.CommandArgument = eventItem.Id
                btndel.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/delete.png"
            End If

        Else
            Dim editlink As HyperLink
            editlink = CType(e.Item.FindControl("editlink"), HyperLink)
            If Not editlink Is Nothing Then
                editlink.Visible = False
            End If
            Dim btndel As ImageButton
            btndel = CType(e.Item.FindControl("btndel"), ImageButton)
            If Not btndel Is Nothing Then
                btndel.Visible = False
            End If
        End If

        Dim imgevent As Image
        imgevent = CType(e.Item.FindControl("imgevent"), Image)
        ' imgevent and eventItem.Image are used without a Nothing check, so the item template must
        ' contain imgevent and every event must have a non-null Image.
        If eventItem.Image.Trim <> "" Then
            ' Image names are relative to the current page's area path. Example: "/files/" plus
            ' "/x.jpg" gives "/files//x.jpg", and the next line collapses it to "/files/x.jpg".
            imgevent.ImageUrl = DrataVia.ValdaRex.Management.Area.GetPath(Settings.Request.CurrentPage.Area.Id) & eventItem.Image
            imgevent.ImageUrl = imgevent.ImageUrl.Replace("//", "/")
            imgevent.Visible = True
        Else
            imgevent.Visible = False
        End If

        Dim lbltitle As Label
        lbltitle = CType(e.Item.FindControl("lbltitle"), Label)
        If Not lbltitle Is Nothing Then
            If eventItem.Title <> "" Then
                lbltitle.Text = eventItem.Title
                lbltitle.Font.Strikeout = ActiveDatePassed
            Else
                lbltitle.Visible = False
            End If
        End If

        Dim lbldate As Label
        lbldate = CType(e.Item.FindControl("lbldate"), Label)
        If Not lbldate Is Nothing Then
            If eventItem.BeginDate IsNot Nothing Then
                ' Nullable dates use ToString, so a missing EndDate gives an empty string and the
                ' text ends with " - ".
                lbldate.Text = eventItem.BeginDate.ToString & " - " & eventItem.EndDate.ToString()
                lbldate.Font.Strikeout = ActiveDatePassed
            Else
                lbldate.Visible = False
            End If
        End If

        Dim lbltext As Label
        lbltext = CType(e.Item.FindControl("lbltext"), Label)
        If Not lbltext Is Nothing Then
            ' The description and location are shown only when the event has a begin date.
            If eventItem.BeginDate IsNot Nothing Then
                lbltext.Text = eventItem.Description
                lbltext.Font.Strikeout = ActiveDatePassed
            Else
                lbltext.Visible = False
            End If
        End If


        Dim lbllocal As Label
        lbllocal = CType(e.Item.FindControl("lbllocal"), Label)
        If Not lbllocal Is Nothing Then
            If eventItem.BeginDate IsNot Nothing Then
                lbllocal.Text = eventItem.Local
                lbllocal.Font.Strikeout = ActiveDatePassed
            Else
                lbllocal.Visible = False
            End If
        End If


        Dim imgcalendar As Image
        imgcalendar = CType(e.Item.FindControl("imgcalendar"), Image)
        If Not imgcalendar Is Nothing Then
            If CBool(GetMetaValue("showoutlook")) Then
                imgcalendar.ImageUrl = Settings.AppSettings.Paths.Root & "WFResources/Common/Images/Icons/calendar.png"
                imgcalendar.Visible = True
            Else
                imgcalendar.Visible = False
            End If
        End If

        Dim lnkoutlook As HyperLink
        lnkoutlook = CType(e.Item.FindControl("lnkoutlook"), HyperLink)
        If Not lnkoutlook Is Nothing Then
            If CBool(GetMetaValue("showoutlook")) Then
                ' Text is set only when the template gives the link no image.
                If lnkoutlook.ImageUrl = "" Then lnkoutlook.Text = LinkOutlook
                ' Points to a relative page and passes the encrypted event id.
                lnkoutlook.NavigateUrl = "AddEventOutlook.aspx?EID=" & Encryption.EncNumber(eventItem.Id)
                lnkoutlook.Font.Strikeout = ActiveDatePassed
                lnkoutlook.Visible = True
            Else
                lnkoutlook.Visible = False
            End If
        End If
    End Sub

    Private Sub GetItemCount()
        ItemCount = Management.Events.ListCount(CInt(ID))
    End Sub

    Private Sub SetPager(ByVal rptPager As RepeaterItem)
        ' No pager is shown when paging is off (pageitems 0) or when all items fit on one page.
        If GetMetaValue("pageitems") = 0 Then Exit Sub
        If ItemCount <= GetMetaValue("pageitems") Then Exit Sub

        Dim pagerrow As HtmlTableRow
        ' The footer template must contain the pager row, the lblpagina label and the rptpager
        ' repeater, because none of them is checked for Nothing.
        pagerrow = CType(rptPager.FindControl("pager"), HtmlTableRow)
        pagerrow.Visible = True

        Dim lblpagina As Label
        lblpagina = CType(rptPager.FindControl("lblpagina"), Label)
        lblpagina.Text = String.Format(MngGlossary.GetText("page"), CurrentPage)

        Dim pagerRepeater As Repeater
        pagerRepeater = CType(rptPager.FindControl("rptpager"), Repeater)
        Dim DataSource As New List(Of Integer)
        ' The page count is the ceiling of ItemCount / pageitems. Example: 23 items at 10 per page
        ' gives Int(2.3) = 2, and the remainder of 3 adds one page, so 3 pages.
        Dim NumPages As Integer = Int(ItemCount / GetMetaValue("pageitems"))
        If ItemCount Mod GetMetaValue("pageitems") <> 0 Then NumPages = NumPages + 1
        For ix As Integer = 1 To NumPages
            DataSource.Add(ix)
        Next
        ' A handler is added each time the footer is bound.
        AddHandler pagerRepeater.ItemDataBound, AddressOf PagerDataBound
        pagerRepeater.DataSource = DataSource
        pagerRepeater.DataBind()
    End Sub

    Private Sub PagerDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        If e.Item.ItemType <> ListItemType.AlternatingItem And e.Item.ItemType <> ListItemType.Item Then Exit Sub
        Dim lnkpage As LinkButton
        lnkpage = CType(e.Item.FindControl("lnkpage"), LinkButton)
        ' The page number serves both as the command argument read by PagerCommand and as the link
        ' text.
        lnkpage.CommandArgument = e.Item.DataItem
        lnkpage.Text = e.Item.DataItem
        ' The link for the page already shown is disabled.
        If CDbl(lnkpage.CommandArgument) = CurrentPage Then
            lnkpage.Enabled = False
        End If
    End Sub

    Private Sub InitHandlers()
        ' With no data rows, no pager handler is attached.
        If repevent.Items.Count = 0 Then Exit Sub
        Dim LastItem As RepeaterItem
        For i As Integer = 0 To repevent.Controls.Count - 1
            ' Compares exact type names, so subclasses of RepeaterItem are not matched while the
            ' loop searches for the footer item.
            If repevent.Controls(i).GetType.ToString = GetType(RepeaterItem).ToString Then
                If CType(repevent.Controls(i), RepeaterItem).ItemType = ListItemType.Footer Then
                    LastItem = CType(repevent.Controls(i), RepeaterItem)
                    Exit For
                End If
            End If
        Next
        If LastItem Is Nothing Then Exit Sub
        ' The footer of a non-empty list must contain rptpager, since the cast result is used
        ' without a check.
        AddHandler CType(LastItem.FindControl("rptpager"), Repeater).ItemCommand, AddressOf PagerCommand
    End Sub

    Private Sub PagerCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs)
        ' The clicked page number arrives as the CommandArgument set in PagerDataBound.
        CurrentPage = e.CommandArgument
        BindDataBase()
    End Sub

    ''' <summary>
    ''' Converts the settings into a take/skip pair. Example: pageitems 10 on page 3 gives numitems
    ''' 10 and numoffset 20, and with pageitems 0 both stay 0.
    ''' </summary>
    Private Sub BindDataBase()
        Dim numitems As Integer = 0
        Dim numoffset As Integer = 0
        If GetMetaValue("pageitems") > 0 Then
            numoffset = GetMetaValue("pageitems") * (CurrentPage - 1)
            numitems = GetMetaValue("pageitems")
        End If

        If Settings.Request.IsEditMode Then
            ' The two List calls differ only in their second argument: False in edit mode and True
            ' otherwise.
            repevent.DataSource = Management.Events.List(CInt(ID), False, numitems, numoffset)
        Else
            repevent.DataSource = Management.Events.List(CInt(ID), True, numitems, numoffset)
        End If
        repevent.DataBind()
    End Sub

#End Region
#End Region

End Class
