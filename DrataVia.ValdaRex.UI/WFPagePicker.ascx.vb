' Provides cascading portal, area and page drop-down lists, where picking a portal refills the
' areas and picking an area refills the pages. The first request loads the portals and may restore
' an earlier choice. Callers set a choice by ids, by an area or by a URL, and the Select methods
' walk it down from portal to area to page. In AdminMode each step is kept only if the user holds
' the roles for it. With AutoSelectLast on, the final choice is saved at PreRender into a session
' string and a cookie, and CheckAutoSelect reads it back on the next first load.
Imports System.Web
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects, DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore

Imports DrataVia.Globalization

Public Class WFPagePicker
    Inherits System.Web.UI.UserControl
#Region "  Page Specific Code  "

    '########################  Page Specific Code  ########################
    Private _loaded As Boolean = False

    ''' <summary>
    ''' ForceCheckEvenForSiteAdmin is a plain auto-property, so it is saved alongside the base view
    ''' state in a wrapper, and here it is taken back out before the base state is restored; any
    ''' other saved state, including Nothing, goes to the base class unchanged.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = savedState
        Dim pagePickerState = TryCast(savedState, PagePickerState)
        If pagePickerState IsNot Nothing Then
            state = pagePickerState.BaseState
            ForceCheckEvenForSiteAdmin = pagePickerState.ForceCheckEvenForSiteAdmin
        End If
        MyBase.LoadViewState(state)
    End Sub

    ''' <summary>
    ''' Marked serializable so the view-state machinery can persist the wrapper between requests.
    ''' </summary>
    <Serializable()>
    Private Class PagePickerState
        Public BaseState As Object
        Public ForceCheckEvenForSiteAdmin As Boolean
    End Class
    Protected Overrides Function SaveViewState() As Object
        Return New PagePickerState With {.BaseState = MyBase.SaveViewState(), .ForceCheckEvenForSiteAdmin = ForceCheckEvenForSiteAdmin}
    End Function
#Region "  Properties  "


    ''' <summary>
    ''' Only hides labels; setting False later does not show them again.
    ''' </summary>
    Public WriteOnly Property NoLabels() As Boolean
        Set(value As Boolean)
            If value Then
                lblportal.Visible = False
                lblarea.Visible = False
                lblpage.Visible = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Passed to the portal loader and to every role check, and carried across postbacks by
    ''' SaveViewState and LoadViewState.
    ''' </summary>
    Public Property ForceCheckEvenForSiteAdmin() As Boolean
    ''' <summary>
    ''' When True, ClearLists puts a localized "select" item with value 0 at the top of each list,
    ''' which the Current properties then read as 0; false when never set.
    ''' </summary>
    Public Property AddSelect() As Boolean
        Get
            Dim mAddSelect As Boolean = False
            If Me.ViewState("AddSelect") IsNot Nothing Then
                mAddSelect = CType(Me.ViewState("AddSelect"), Boolean)
            End If
            Return mAddSelect
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("AddSelect", Value)
        End Set
    End Property
    Public Property AutoSelectLast() As Boolean
        Get
            Dim mAutoSelectLast As Boolean = False
            If Me.ViewState("AutoSelectLast") IsNot Nothing Then
                mAutoSelectLast = CType(Me.ViewState("AutoSelectLast"), Boolean)
            End If
            Return mAutoSelectLast
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("AutoSelectLast", Value)
        End Set
    End Property
    Public Property AdminMode() As Boolean
        Get
            Dim mAdminMode As Boolean = False
            If Me.ViewState("AdminMode") IsNot Nothing Then
                mAdminMode = CType(Me.ViewState("AdminMode"), Boolean)
            End If
            Return mAdminMode
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("AdminMode", Value)
        End Set
    End Property
    Public Property ShowArea() As Boolean
        Get
            Dim mShowArea As Boolean = False
            If Me.ViewState("ShowArea") IsNot Nothing Then
                mShowArea = CType(Me.ViewState("ShowArea"), Boolean)
            End If
            Return mShowArea
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("ShowArea", Value)
            ' Hiding areas also hides pages, because the page list is only filled from a selected
            ' area.
            If Value = False Then
                Me.ShowPage = False
            End If
        End Set
    End Property
    Public Property ShowPage() As Boolean
        Get
            Dim mShowPage As Boolean = False
            If Me.ViewState("ShowPage") IsNot Nothing Then
                mShowPage = CType(Me.ViewState("ShowPage"), Boolean)
            End If
            Return mShowPage
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("ShowPage", Value)
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other flags this defaults to True; when False, LoadPortals leaves out the portal
    ''' whose id equals Constants.MainSubPortal.
    ''' </summary>
    Public Property AddSitePortal() As Boolean
        Get
            Dim mAddSitePortal As Boolean = True
            If Me.ViewState("AddSitePortal") IsNot Nothing Then
                mAddSitePortal = CType(Me.ViewState("AddSitePortal"), Boolean)
            End If
            Return mAddSitePortal
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Add("AddSitePortal", Value)
        End Set
    End Property
    '  If the current login does not have permissions to any portal, this will be 0
    Public ReadOnly Property CurrentPortal() As Integer
        Get
            ' With a single item its value is returned whatever the selection is, so a lone portal
            ' counts as chosen even when the list is disabled.
            If ddlPortal.Items.Count = 1 Then
                Return CInt(ddlPortal.Items(0).Value)
            ElseIf ddlPortal.Items.Count > 1 Then
                Return CInt(ddlPortal.SelectedValue)
            Else
                Return 0
            End If
        End Get
    End Property
    '  If the current login does not have permissions to any area, this will be 0
    Public ReadOnly Property CurrentArea() As Integer
        Get
            ' Returns 0 whenever neither areas nor pages are shown, even if the area list holds a
            ' selection, so a hidden level never leaks into PageURL or the saved state.
            If (Not (ShowArea Or ShowPage)) OrElse ddlArea.SelectedIndex = -1 Then
                Return 0
            ElseIf Not String.IsNullOrWhiteSpace(ddlArea.SelectedValue) Then
                Return CInt(ddlArea.SelectedValue)
            Else
                Return 0
            End If
        End Get
    End Property
    '  If the current login does not have permissions to any page, this will be 0
    Public ReadOnly Property CurrentPage() As Integer
        Get
            If Not ShowPage OrElse ddlPage.SelectedIndex = -1 Then
                Return 0
            ElseIf Not String.IsNullOrWhiteSpace(ddlPage.SelectedValue) Then
                Return CInt(ddlPage.SelectedValue)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property PortalCount() As Integer
        Get
            Return ddlPortal.Items.Count
        End Get
    End Property
    Public ReadOnly Property AreaCount() As Integer
        Get
            Return ddlArea.Items.Count
        End Get
    End Property
    Public ReadOnly Property PageCount() As Integer
        Get
            Return ddlPage.Items.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the URL of the most specific non-zero choice, page before area before portal, passed
    ''' through ClearSiteUrl with the request's site URL; empty when all three are 0.
    ''' </summary>
    Public Property PageURL() As String
        Get
            If CurrentPage <> 0 Then
                Return Management.Settings.ClearSiteUrl(Management.PortalPage.GetURL(CurrentPage), Management.Settings.Request.SiteURL)
            ElseIf CurrentArea <> 0 Then
                Return Management.Settings.ClearSiteUrl(Management.Area.GetURL(CurrentArea), Management.Settings.Request.SiteURL)
            ElseIf CurrentPortal <> 0 Then
                Return Management.Settings.ClearSiteUrl(Management.Portal.GetURL(CurrentPortal), Management.Settings.Request.SiteURL)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            InitializePageURL(Value)
        End Set
    End Property
#End Region
#Region "  Initalize Page   "
    ''' <summary>
    ''' All zeros rebuild the portal list from scratch and empty the area and page lists. Otherwise
    ''' the portals are loaded and the most specific id wins: PageId, then AreaId, then PortalId
    ''' alone; higher ids are looked up so their parents are selected first.
    ''' </summary>
    Public Sub InitializeValues(Optional ByVal PortalId As Integer = 0,
       Optional ByVal AreaId As Integer = 0,
       Optional ByVal PageId As Integer = 0)

        If (PortalId = 0 And AreaId = 0 And PageId = 0) Then
            ddlPortal.SelectedIndex = 0
            ClearLists(True, True, True)
            LoadPortals()
        Else
            LoadPortals()
            If PageId <> 0 Then
                Dim p = Management.PortalPage.GetInfo(PageId)
                Initialize(p)
            ElseIf (AreaId <> 0) Then
                Dim a = Management.Area.GetInfo(AreaId)
                Initialize(a)
                TrySelectPortal(a.Portal.Id)
                TrySelectArea(a)
            Else
                TrySelectPortal(PortalId)
            End If
        End If
    End Sub
    Public Sub SelectArea(ByVal area As ValueObjects.Area)
        LoadPortals()
        Initialize(area)

    End Sub
    ''' <summary>
    ''' The page found for the URL drives the matching Initialize overload, which cascades the
    ''' selection down from its portal.
    ''' </summary>
    Private Sub InitializePageURL(ByVal PageURL As String)

        LoadPortals()
        Initialize(Management.PortalPage.GetPageFromURL(PageURL))

    End Sub
    ''' <summary>
    ''' A missing area, or one with Id 0, falls back to the first portal item, which requires the
    ''' portal list to be non-empty.
    ''' </summary>
    Private Sub Initialize(ByVal objArea As ValueObjects.Area)
        If objArea Is Nothing OrElse objArea.Id = 0 Then
            SelectPortal(CInt(ddlPortal.Items(0).Value))
        Else
            TrySelectPortal(objArea.Portal.Id)

            TrySelectArea(objArea)

        End If
    End Sub
    ''' <summary>
    ''' The fallback picks the first portal, whose UpdateAreas fills the area list, then the first
    ''' area by id; both lists must then have at least one item.
    ''' </summary>
    Private Sub Initialize(ByVal objpage As ValueObjects.PortalPage)
        If objpage Is Nothing OrElse objpage.Id = 0 Then
            SelectPortal(CInt(ddlPortal.Items(0).Value))
            TrySelectArea(CInt(ddlArea.Items(0).Value))
        Else
            TrySelectPortal(objpage.Area.Portal.Id)
            TrySelectArea(objpage.Area)
            TrySelectPage(objpage)

        End If
    End Sub
    ''' <summary>
    ''' On postbacks the lists come back from view state and the change handlers refresh them, so
    ''' loading and restoring happen only on the first request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadPortals()
            CheckAutoSelect()
        End If
    End Sub
    Private Sub ddlPortal_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlPortal.SelectedIndexChanged
        UpdateAreas()
    End Sub
    Private Sub ddlArea_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlArea.SelectedIndexChanged
        UpdatePages()
    End Sub
    ''' <summary>
    ''' Runs after the event handlers, so the saved state reflects this request's final choice. A
    ''' portal change posts back only when areas are shown, because the area list has to be refilled
    ''' on the server.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        UpdateAutoSelect()
        ddlPortal.AutoPostBack = ShowArea
        ddlArea.AutoPostBack = ShowPage
        phArea.Visible = ShowArea
        phPage.Visible = ShowPage
    End Sub
    ''' <summary>
    ''' The session value wins over the cookie. The session string must split into exactly three
    ''' parts, such as "3|7|12". A cookie key missing because that level was hidden becomes 0
    ''' through CInt(Nothing). Any exception while restoring is caught and ignored, leaving the
    ''' default from LoadPortals.
    ''' </summary>
    Private Sub CheckAutoSelect()
        If AutoSelectLast Then
            Try
                Dim settingPulled As Boolean = False

                If Session("Lorvavex.PortalSelPersistance") IsNot Nothing Then
                    Dim vals As String() = CStr(Session("Lorvavex.PortalSelPersistance")).Split("|"c)
                    If vals.Length = 3 Then
                        InitializeValues(CInt(vals(0)), CInt(vals(1)), CInt(vals(2)))
                        settingPulled = True
                    End If
                End If

                If Not settingPulled AndAlso Request.Cookies("Pagepicker") IsNot Nothing Then
                    Dim cookie As HttpCookie = Request.Cookies("Pagepicker")
                    InitializeValues(CInt(cookie.Values("CurrentPortal")),
                                     CInt(cookie.Values("CurrentArea")),
                                     CInt(cookie.Values("CurrentPage")))
                    cookie = Nothing
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' An existing session value keeps the hidden levels from before: with "3|7|12" stored, areas
    ''' shown but pages hidden, and a new choice of portal 4 and area 9, it becomes "4|9|12". This
    ''' relies on the stored string having three parts.
    ''' </summary>
    Private Sub UpdateAutoSelect()
        If AutoSelectLast = True Then

            If Session("Lorvavex.PortalSelPersistance") IsNot Nothing Then
                If Me.ShowPage Then
                    Session("Lorvavex.PortalSelPersistance") = $"{CurrentPortal}|{CurrentArea}|{CurrentPage}"
                ElseIf Me.ShowArea Then
                    Dim vals As String() = CStr(Session("Lorvavex.PortalSelPersistance")).Split("|"c)
                    Session("Lorvavex.PortalSelPersistance") = $"{CurrentPortal}|{CurrentArea}|{vals(2)}"
                Else
                    Dim vals As String() = CStr(Session("Lorvavex.PortalSelPersistance")).Split("|"c)
                    Session("Lorvavex.PortalSelPersistance") = $"{CurrentPortal}|{vals(1)}|{vals(2)}"
                End If
            Else
                Session.Add("Lorvavex.PortalSelPersistance", $"{CurrentPortal}|{CurrentArea}|{CurrentPage}")
            End If

            ' The request cookie is reused when present, but its values are cleared and only the
            ' shown levels are written. It lasts twenty days and is marked Secure only on secure
            ' connections.
            Dim reloadPageCookie As HttpCookie = Request.Cookies("PagePicker")
            If (reloadPageCookie Is Nothing) Then
                reloadPageCookie = New HttpCookie("PagePicker")
                reloadPageCookie.HttpOnly = True
            End If

            reloadPageCookie.Values.Clear()
            reloadPageCookie.Values.Add("CurrentPortal", CStr(CurrentPortal))
            If ShowArea Then reloadPageCookie.Values.Add("CurrentArea", CStr(CurrentArea))
            If ShowPage Then reloadPageCookie.Values.Add("CurrentPage", CStr(CurrentPage))
            reloadPageCookie.Expires = Now().AddDays(20)
            reloadPageCookie.Secure = Request.IsSecureConnection
            Response.Cookies.Add(reloadPageCookie)
        End If
    End Sub
    ''' <summary>
    ''' Each flag clears one list independently; the placeholder's value "0" makes the Current
    ''' properties return 0 while it is selected.
    ''' </summary>
    Private Sub ClearLists(ByVal portal As Boolean, ByVal area As Boolean, ByVal page As Boolean)
        If portal = True Then
            ddlPortal.Items.Clear()
            If AddSelect Then ddlPortal.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), CStr(0)))
        End If
        If area = True Then
            ddlArea.Items.Clear()
            If AddSelect Then ddlArea.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), CStr(0)))
        End If
        If page = True Then
            ddlPage.Items.Clear()
            If AddSelect Then ddlPage.Items.Add(New ListItem(Glossary.GetText("msgselect", Nothing), CStr(0)))
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds only when the list is empty or holds a single item, such as the placeholder, so
    ''' repeated calls do not discard a filled list. The labels are localized here, and a list left
    ''' with one entry is disabled.
    ''' </summary>
    Private Sub LoadPortals()
        If ddlPortal.Items.Count <= 1 Then
            ClearLists(True, False, False)
            For Each p As ValueObjects.Portal In PortalCore.Lists.Portal.LoadPortals(ForceCheckEvenForSiteAdmin, AdminMode)
                If p.Id <> ValueObjects.Constants.MainSubPortal OrElse AddSitePortal Then
                    ddlPortal.Items.Add(New ListItem(p.Name, CStr(p.Id)))
                End If
            Next
            lblportal.Text = Glossary.GetText("subportal", Nothing)
            lblarea.Text = Glossary.GetText("area", Nothing)
            lblpage.Text = Glossary.GetText("page", Nothing)
            If ddlPortal.Items.Count = 1 Then
                ddlPortal.Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' In AdminMode a portal whose admin roles the user lacks is silently not selected, so the
    ''' previous selection stays.
    ''' </summary>
    Private Sub TrySelectPortal(ByVal portalId As Integer)
        If AdminMode = False Then
            SelectPortal(portalId)
        Else
            If Security.User.IsInRoles(Management.Portal.GetInfo(portalId).AdminId, ForceCheckEvenForSiteAdmin) = True Then
                SelectPortal(portalId)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ids with no matching area are ignored.
    ''' </summary>
    Private Sub TrySelectArea(ByVal areaId As Integer)
        Dim objArea As ValueObjects.Area = Management.Area.GetInfo(areaId)
        If objArea IsNot Nothing Then TrySelectArea(objArea)

    End Sub
    ''' <summary>
    ''' Skipped entirely when neither areas nor pages are shown. In AdminMode the area's admin roles
    ''' decide, while pages use their Editors roles.
    ''' </summary>
    Private Sub TrySelectArea(ByVal objArea As ValueObjects.Area)
        If ShowArea Or ShowPage Then
            If AdminMode = False Then
                SelectArea(objArea.Id)
            Else
                If Security.User.IsInRoles(objArea.AdminId, ForceCheckEvenForSiteAdmin) = True Then
                    SelectArea(objArea.Id)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ids with no matching page are ignored.
    ''' </summary>
    Private Sub TrySelectPage(ByVal pageId As Integer)
        Dim objPage As ValueObjects.PortalPage = Management.PortalPage.GetInfo(pageId)
        If objPage IsNot Nothing Then TrySelectPage(objPage)

    End Sub
    Private Sub TrySelectPage(ByVal objPage As ValueObjects.PortalPage)
        If ShowPage Then
            If AdminMode = False Then
                SelectPage(objPage.Id)
            Else
                If Security.User.IsInRoles(objPage.Editors, ForceCheckEvenForSiteAdmin) = True Then
                    SelectPage(objPage.Id)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selecting cascades: SelectPortal refills the areas and SelectArea refills the pages. The
    ''' order must therefore be portal, then area, then page, or a later refill wipes an earlier
    ''' choice. Ids not in the list are ignored.
    ''' </summary>
    Private Sub SelectPortal(ByVal portalId As Integer)
        If ddlPortal.Items.Count <> 0 Then
            If ddlPortal.Items.FindByValue(CStr(portalId)) IsNot Nothing Then
                ddlPortal.ClearSelection()
                ddlPortal.Items.FindByValue(CStr(portalId)).Selected = True
                UpdateAreas()
            End If
        End If
    End Sub
    Private Sub SelectArea(ByVal areaId As Integer)
        If ddlArea.Items.Count <> 0 Then
            If ddlArea.Items.FindByValue(CStr(areaId)) IsNot Nothing Then
                ddlArea.ClearSelection()
                ddlArea.Items.FindByValue(CStr(areaId)).Selected = True
                UpdatePages()
            End If
        End If
    End Sub
    Private Sub SelectPage(ByVal pageId As Integer)
        If ddlPage.Items.Count <> 0 Then
            If ddlPage.Items.FindByValue(CStr(pageId)) IsNot Nothing Then
                ddlPage.ClearSelection()
                ddlPage.Items.FindByValue(CStr(pageId)).Selected = True
            End If
        End If
    End Sub
#End Region
#Region "  Update Page   "
    ''' <summary>
    ''' Clears both dependent lists and fills areas for the current portal, selecting the first item
    ''' (the placeholder when AddSelect is set). It does not call UpdatePages, so the page list
    ''' stays empty, or holds only the placeholder, until an area is chosen.
    ''' </summary>
    Private Sub UpdateAreas()
        ClearLists(False, True, True)
        If CurrentPortal <> 0 Then
            For Each a In ListAreas()
                ddlArea.Items.Add(New ListItem(a.Name, CStr(a.Id)))
            Next
            If ddlArea.Items.Count > 0 Then ddlArea.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' AdminMode loads the "AdminArea" set and keeps areas whose admin roles include the user, plus
    ''' the area with id 1 for site administrators. Otherwise the "FullPage" set is returned
    ''' unfiltered.
    ''' </summary>
    Private Function ListAreas() As IEnumerable(Of ValueObjects.Area)
        Dim loadmode = IIf(AdminMode, "AdminArea", "FullPage")
        Dim allAreas = (From a As ValueObjects.Area In PortalCore.Lists.Portal.GetAreas(loadmode, CurrentPortal)).ToArray()
        If loadmode = "AdminArea" Then
            Return (From a In allAreas
                    Where Security.User.IsInRoles(a.AdminId) OrElse (a.Id = 1 AndAlso Security.User.IsInRoles(ValueObjects.Constants.SiteAdministratorId))
                    Select a).ToArray()
        Else
            Return allAreas
        End If
    End Function
    ''' <summary>
    ''' Same pattern as UpdateAreas, one level down: refill the pages for the current area, or leave
    ''' them cleared when it is 0, and select the first item.
    ''' </summary>
    Private Sub UpdatePages()
        ClearLists(False, False, True)
        If CurrentArea <> 0 Then
            Dim loadmode = IIf(AdminMode, "AdminArea", "FullPage")
            For Each p As ValueObjects.PortalPage In PortalCore.Lists.Portal.GetPages(loadmode, CurrentArea)
                If loadmode <> "AdminPage" OrElse Security.User.IsInRoles(p.Readers) = True Then
                    ddlPage.Items.Add(New ListItem(p.Title, CStr(p.Id)))
                End If
            Next
            If ddlPage.Items.Count > 0 Then ddlPage.SelectedIndex = 0
        End If
    End Sub
#End Region
#End Region
End Class
