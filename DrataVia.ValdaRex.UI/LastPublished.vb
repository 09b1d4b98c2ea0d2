' Lists recently published pages with their approval comments in a grid. The list can be narrowed
' to one area or one publisher, or replaced by a detail panel for a single page. MontaGrid binds
' Management.ApprovalComment.ListLastPublished for the chosen filter and records that filter in
' view state. Grid commands, the view buttons and paging all route back through MontaGrid, while
' ShowDetails swaps the grid for the panel. The allowdetails, pagesize and showpublisher settings,
' read through GetMetaValue, control paging, the publisher column and whether page titles open
' details.
Imports DrataVia.Globalization.Glossary
Imports DrataVia.ValdaRex.Controls.Content
Imports DrataVia.Library
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.Management
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports SELVILOR.License
Imports DrataVia.Monitoring

Public Class LastPublished
    Inherits DrataVia.ValdaRex.Controls.ModulesFactory
    Implements ILicensedModule

    Protected WithEvents grdpages As RadGrid
    Protected WithEvents pnldetail As Panel
    Protected WithEvents lnkpagetitle As HyperLink
    Protected WithEvents lbltimestamp As Label
    Protected WithEvents lblareatit As Label
    Protected WithEvents lblarea As Label
    Protected WithEvents lblcomment As Label
    Protected WithEvents btnviewarea As LinkButton
    Protected WithEvents btnviewpublisher As LinkButton
    Protected WithEvents btnviewall As LinkButton
    ''' <summary>
    ''' Only grdpages_PageIndexChanged sets these, just before it rebinds, and they are not kept
    ''' between requests. On every other request _PageIndex is 0, so grdpages_ItemDataBound fills in
    ''' every row it receives.
    ''' </summary>
    Private _PageIndex As Integer = 0
    Private _StartIndex As Integer = 0
    Private _EndIndex As Integer = 0

    Public ReadOnly Property Category() As String
        Get
            Return "App Modules"
        End Get
    End Property

    Public ReadOnly Property ModuleOwner() As String
        Get
            Return "42D7AE1F-1750-4511-A882-C19DD52D4174"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' LicenseOK checks this same identifier, and ApprovalComment uses it for its own license
    ''' check.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "A7642549-6E88-46ae-9C3E-F23A955A3161"
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ModuleName() As String
        Get
            Return "lastpublished"
        End Get
    End Property

    Public Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        Return SELVILOR.License.Manager.IsFeatureLicensed(Me.ModuleGUID)
    End Function


    ''' <summary>
    ''' Declares the settings read later through GetMetaValue: allowdetails and showpublisher
    ''' default to True, and pagesize defaults to 0, which MontaGrid treats as no paging.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As System.Collections.Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim MyMeta As New Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
            Me.AddMetaData(MyMeta, Metadata.InputTypes.yesno, "allowdetails", "allowdetails", True)
            Me.AddMetaData(MyMeta, Metadata.InputTypes.Numeric, "pagesize", "pagesize", 0)
            Me.AddMetaData(MyMeta, Metadata.InputTypes.yesno, "showpublisher", "showpublisher", True)
            Return MyMeta
        End Get
    End Property

    ''' <summary>
    ''' Captura texto do Glossário do Portal
    ''' </summary>
    ''' <param name="NameKey">CHave do Glossário</param>
    ''' <returns>Texto da Chave</returns>
    Public Overrides Function GetText(ByVal NameKey As String) As String
        Return MngGlossary.GetText(NameKey)
    End Function

#Region "ViewState Management - Session Unique Keys"
    Private Enum BindMode As Short
        All = 1
        Area = 2
        User = 3
    End Enum

    ''' <summary>
    ''' Remembers which filter the grid last used so that a page change can rebind the same list;
    ''' when nothing is stored, it reads as All.
    ''' </summary>
    Private Property LastBindMode() As BindMode
        Get
            If ViewState("LastBindMode") Is Nothing Then Return BindMode.All
            Return CType(ViewState("LastBindMode"), Short)
        End Get
        Set(ByVal value As BindMode)
            ViewState.Add("LastBindMode", value)
        End Set
    End Property

    ''' <summary>
    ''' CurrentArea and CurrentPublisher live in view state so the detail buttons and paging can
    ''' rerun a filter on a later postback; 0 and "" mean no filter, as they do in MontaGrid.
    ''' </summary>
    Private Property CurrentArea() As Integer
        Get
            If ViewState("CurrentArea") Is Nothing Then Return 0
            Return CType(ViewState("CurrentArea"), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("CurrentArea", value)
        End Set
    End Property

    Private Property CurrentPublisher() As String
        Get
            If ViewState("CurrentPublisher") Is Nothing Then Return ""
            Return CType(ViewState("CurrentPublisher"), String)
        End Get
        Set(ByVal value As String)
            ViewState.Add("CurrentPublisher", value)
        End Set
    End Property

    ''' <summary>
    ''' Once set, later postbacks skip rebuilding the texts and rebinding the grid, unless the
    ''' request reports that it needs a refresh.
    ''' </summary>
    Private Property Initialized() As Boolean
        Get
            If ViewState("Initialized") Is Nothing Then Return False
            Return CType(ViewState("Initialized"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("Initialized", value)
        End Set
    End Property
#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Initialized Or (Management.Settings.Request.NeedsRefresh) Then
            TrataRegionalization()
            MontaGrid(0)
            Initialized = True
        End If
    End Sub
    Private Sub TrataRegionalization()
        Me.btnviewall.Text = MngGlossary.GetText("allupdates")
        Me.lblareatit.Text = Globalization.Glossary.GetText("area", Nothing)
        Me.grdpages.Columns(0).HeaderText = Globalization.Glossary.GetText("msgdate", Nothing)
        Me.grdpages.Columns(1).HeaderText = Globalization.Glossary.GetText("area", Nothing)
        Me.grdpages.Columns(2).HeaderText = Globalization.Glossary.GetText("page", Nothing)
        ' The publisher column is shown only when showpublisher is on; grdpages_ItemDataBound
        ' fills its link under the same setting.
        If CBool(Me.GetMetaValue("showpublisher")) Then
            Me.grdpages.Columns(3).HeaderText = MngGlossary.GetText("publisher")
            Me.grdpages.Columns(3).Visible = True
        Else
            Me.grdpages.Columns(3).Visible = False
        End If
        Me.grdpages.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        Me.grdpages.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        Me.grdpages.MasterTableView.NoMasterRecordsText = String.Format(Globalization.Glossary.GetText("errnotfoundf", Nothing), Globalization.Glossary.GetText("page", Nothing).ToLower)
    End Sub

    Private Sub MontaGrid(ByVal AreaId As Integer, Optional ByVal PublisherName As String = "")
        ' A pagesize below 1 turns paging off and lists every returned row.
        If Integer.Parse(CStr(Me.GetMetaValue("pagesize"))) < 1 Then
            Me.grdpages.AllowPaging = False
        Else
            Me.grdpages.AllowPaging = True
            Me.grdpages.PageSize = Integer.Parse(CStr(Me.GetMetaValue("pagesize")))
        End If
        'Bind Data
        Me.grdpages.MasterTableView.DataSource = Management.ApprovalComment.ListLastPublished(AreaId, PublisherName)
        Me.grdpages.DataBind()
        'define os botões
        If AreaId <> 0 Or PublisherName <> "" Then
            Me.btnviewall.Visible = True
        End If
        'define a exibição
        Me.pnldetail.Visible = False
        Me.grdpages.Visible = True
        ' An area filter takes precedence: when both an area and a publisher are passed, the mode
        ' becomes Area and CurrentPublisher is left unchanged.
        If AreaId <> 0 Then
            Me.LastBindMode = BindMode.Area
            Me.CurrentArea = AreaId
        Else
            If PublisherName <> "" Then
                Me.LastBindMode = BindMode.User
                Me.CurrentPublisher = PublisherName
            Else
                Me.LastBindMode = BindMode.All
            End If
        End If

    End Sub

    ''' <summary>
    ''' The command names are the ones grdpages_ItemDataBound assigns to each row's links, and each
    ''' carries an area id, a page id or a publisher name as its argument; any other command name is
    ''' ignored here.
    ''' </summary>
    Private Sub grdpages_ItemCommand(ByVal source As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles grdpages.ItemCommand
        If e.CommandName = "FILTERAREA" Then
            MontaGrid(CInt(e.CommandArgument))
        Else
            If e.CommandName = "DETAILPAGE" Then
                ShowDetails(CInt(e.CommandArgument))
            Else
                If e.CommandName = "DETAILPUBLISHER" Then
                    MontaGrid(0, CStr(e.CommandArgument))
                End If
            End If
        End If
    End Sub

    Private Sub grdpages_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdpages.ItemDataBound
        If e.Item.ItemType = GridItemType.Item Or e.Item.ItemType = GridItemType.AlternatingItem Then
            ' A row is filled in when no page change happened on this request, or when its
            ' DataSetIndex lies in the range that grdpages_PageIndexChanged computed.
            If _PageIndex = 0 OrElse (e.Item.DataSetIndex >= _StartIndex And e.Item.DataSetIndex <= _EndIndex) Then
                Dim comment As ValueObjects.ApprovalComment = CType(e.Item.DataItem, ValueObjects.ApprovalComment)
                Dim LabelQuando As Label = DirectCast(e.Item.FindControl("lblquando"), Label)
                LabelQuando.Text = comment.Timestamp.Value.ToShortDateString & " " & comment.Timestamp.Value.ToShortTimeString
                Dim linkArea As LinkButton = DirectCast(e.Item.FindControl("lnkarea"), LinkButton)
                linkArea.Text = comment.AreaName
                linkArea.CommandName = "FILTERAREA"
                linkArea.CommandArgument = CStr(comment.AreaId)
                ' From here on, linkArea and LabelQuando hold the page-title link and label, and
                ' only one of the two is shown.
                linkArea = DirectCast(e.Item.FindControl("lnkoque"), LinkButton)
                LabelQuando = DirectCast(e.Item.FindControl("lbloque"), Label)
                ' The title becomes a DETAILPAGE link only when the comment has text and
                ' allowdetails is on; otherwise it appears as plain label text.
                If comment.Commment <> "" AndAlso CBool(Me.GetMetaValue("allowdetails")) Then
                    linkArea.Text = comment.PageTitle
                    linkArea.CommandName = "DETAILPAGE"
                    linkArea.CommandArgument = CStr(comment.PageId)
                    linkArea.Visible = True
                    LabelQuando.Visible = False
                Else
                    LabelQuando.Text = comment.PageTitle
                    linkArea.Visible = False
                    LabelQuando.Visible = True
                End If
                If CBool(Me.GetMetaValue("showpublisher")) Then
                    linkArea = DirectCast(e.Item.FindControl("lnkpublisher"), LinkButton)
                    linkArea.Text = comment.Publisher
                    linkArea.CommandName = "DETAILPUBLISHER"
                    linkArea.CommandArgument = comment.Publisher
                End If
                Dim link As HyperLink = DirectCast(e.Item.FindControl("lnkgotopage"), HyperLink)
                ' The text fallback is used only when no image has been set on the link.
                If link.ImageUrl = "" Then
                    link.Text = "ver"
                End If
                link.NavigateUrl = Management.PortalPage.GetURL(comment.PageId)
            End If
        End If
    End Sub

    Private Sub btnviewall_Click(sender As Object, e As EventArgs) Handles btnviewall.Click
        MontaGrid(0)
        Me.btnviewall.Visible = False
    End Sub

    ''' <summary>
    ''' Fills the detail panel from the page info and its last comment. It stores the page's area
    ''' and last publisher so that btnviewarea and btnviewpublisher can filter by them, and leaves
    ''' LastBindMode as it was.
    ''' </summary>
    Private Sub ShowDetails(ByVal PageId As Integer)
        Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)
        Dim comment As ValueObjects.ApprovalComment = Management.ApprovalComment.GetLastComment(PageId)
        Me.CurrentArea = pageInfo.Area.Id
        Me.CurrentPublisher = pageInfo.LastPublisher
        Me.lblarea.Text = pageInfo.Area.Name
        ' The comment is HTML-encoded first, so the <br /> tags that replace CRLF breaks are the
        ' only markup the label receives.
        Me.lblcomment.Text = System.Web.HttpUtility.HtmlEncode(comment.Commment).Replace(vbCrLf, "<br />")
        Me.lbltimestamp.Text = pageInfo.LastPublish.Value.ToShortDateString & " " & pageInfo.LastPublish.Value.ToShortTimeString
        Me.lnkpagetitle.Text = pageInfo.Title
        Me.lnkpagetitle.NavigateUrl = Management.PortalPage.GetURL(PageId)
        Me.btnviewarea.Text = String.Format(MngGlossary.GetText("areaupdates"), pageInfo.Area.Name)
        Me.btnviewpublisher.Text = String.Format(MngGlossary.GetText("userupdates"), pageInfo.LastPublisher)
        Me.grdpages.Visible = False
        Me.pnldetail.Visible = True
        Me.btnviewall.Visible = True
    End Sub

    Private Sub btnviewarea_Click(sender As Object, e As EventArgs) Handles btnviewarea.Click
        MontaGrid(Me.CurrentArea)
    End Sub

    Private Sub btnviewpublisher_Click(sender As Object, e As EventArgs) Handles btnviewpublisher.Click
        MontaGrid(0, Me.CurrentPublisher)
    End Sub

    Private Sub grdpages_PageIndexChanged(ByVal source As Object, ByVal e As GridPageChangedEventArgs) Handles grdpages.PageIndexChanged
        _PageIndex = e.NewPageIndex
        ' Computes the new page's row range; for example, a pagesize of 10 and a NewPageIndex of 3
        ' give _StartIndex 30 and _EndIndex 39.
        _StartIndex = Integer.Parse(CStr(Me.GetMetaValue("pagesize"))) * _PageIndex
        _EndIndex = Integer.Parse(CStr(Me.GetMetaValue("pagesize"))) * (_PageIndex + 1) - 1
        ' Rebinding with the remembered mode keeps the same area or publisher filter across the
        ' page change.
        Select Case Me.LastBindMode
            Case BindMode.All
                MontaGrid(0)
            Case BindMode.Area
                MontaGrid(Me.CurrentArea)
            Case BindMode.User
                MontaGrid(0, Me.CurrentPublisher)
            Case Else
        End Select
    End Sub
End Class
