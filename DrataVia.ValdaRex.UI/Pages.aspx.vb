' Lists a portal's pages in a Telerik grid for the area chosen in a portal picker, and lets an
' administrator add, configure, copy, import, export, preview, delete or set a home page. Toolbar
' links call client functions registered here, which either open dialog windows or post back with
' a command in the PostBackHidden field. Page_Load reads that command and runs the delete,
' home-page or refresh action. Row clicks set the client globals MySelectedItem (encrypted page
' id) and MySelectedURL, which the dialog functions read. LoadComplete keeps the encrypted
' SelectedAreaId field in step with the picker and rebinds the grid when the area changes.
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces


Partial Class Pages
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The access check runs before any command is handled, so every postback action on this
        ' page is gated by it.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Pages/Pages.aspx")

        If Not IsPostBack Then
            TrataRegionalization()
            InicializaScripts()
        End If

        ' Commands from client script: a value starting with "DEL" has "DELETE" removed and the
        ' rest decrypted as the page id, "HP" takes everything after its two-letter prefix, and
        ' any other non-empty value only rebinds the grid as a refresh.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.StartsWith("HP") Then
            SetHomePage(Encryption.DecNumber(PostBackHidden.Value.Substring(2)))
            ' Cleared so a later unrelated postback does not run the home-page change again;
            ' DeleteItem clears the field itself.
            PostBackHidden.Value = ""
        ElseIf PostBackHidden.Value.Trim <> "" Then
            grdPage.DataBind()
        End If

        Me.Page.Header.Title = MngGlossary.GetText("pages")

        ' Pressing Enter anywhere in the form submits the search instead of the first button on
        ' the page.
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub


    Private Sub TrataRegionalization()
        ' Glossary texts with a {0} placeholder are formatted with an empty string so they read as
        ' bare verbs, e.g. "Add {0}" becomes "Add ".
        lnkadd.Text = String.Format(Glossary.GetText("add"), String.Empty)
        lnkconfig.Text = String.Format(Glossary.GetText("configure"), String.Empty)
        lnkpreview.Text = Glossary.GetText("preview")
        lnkhome.Text = Glossary.GetText("homepage")
        lnkcopy.Text = String.Format(Glossary.GetText("copy").ToLower, String.Empty)
        lnkdownload.Text = MngGlossary.GetText("export")
        lnkupload.Text = String.Format(MngGlossary.GetText("import"), String.Empty)
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), String.Empty)
        lnkrefresh.Text = Glossary.GetText("refresh")
        lnkExport.Text = Glossary.GetText("export")
        lnkTheme.Text = MngGlossary.GetText("theme")

        ' Trim drops the trailing space left once the placeholder is filled with an empty string.
        btnbuscar.Text = String.Format(Glossary.GetText("search"), String.Empty).Trim()

        'Grid Settings
        grdPage.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdPage.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdPage.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), Glossary.GetText("page").ToLower)
        grdPage.Columns(0).HeaderText = Glossary.GetText("id")
        grdPage.Columns(3).HeaderText = Glossary.GetText("msgalias")
        grdPage.Columns(4).HeaderText = Glossary.GetText("title")
        grdPage.Columns(5).HeaderText = Glossary.GetText("status")
        grdPage.Columns(6).HeaderText = MngGlossary.GetText("publishdate")
        grdPage.Columns(7).HeaderText = MngGlossary.GetText("publisher")

        lblstatus.Text = Glossary.GetText("status")
        ' Status filter values are 0 for all, 1 for published and 2 for not published.
        lststatus.Items.Add(New ListItem(Glossary.GetText("allf"), 0))
        lststatus.Items.Add(New ListItem(MngGlossary.GetText("published"), 1))
        lststatus.Items.Add(New ListItem(MngGlossary.GetText("notpublished"), 2))
        lblname.Text = Glossary.GetText("msgalias")
    End Sub

    Private Sub InicializaScripts()

        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkcopy.NavigateUrl = "javascript:ShowCopyForm();"
        lnkhome.NavigateUrl = "javascript:postBackHP('" & PostBackHidden.ClientID & "');"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkconfig.NavigateUrl = "javascript:ShowEditForm();"
        lnkpreview.NavigateUrl = "javascript:OpenPreview();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
        lnkTheme.NavigateUrl = "ThemeSettings.aspx"

        lnkupload.NavigateUrl = "javascript:ShowImportForm();"
        lnkdownload.NavigateUrl = "javascript:ShowExportForm();"

        Dim Scripts As String = ""

        ' Each function reads the encrypted area id from SelectedAreaId when it is clicked, not
        ' when the page loads, so an area picked later is used. A MySelectedItem of 0 means no row
        ' is selected, and the user gets an alert instead of a dialog.
        Scripts &= "function ShowNewForm() {" & _
            "var hiddenField = $get('" & SelectedAreaId.ClientID & "');" & _
            "window.radopen(""PageConfig.aspx?AREAID=""+hiddenField.value, ""EditDialog"");" & _
            "}" & vbCrLf & _
            "function ShowImportForm() {" & _
            "var hiddenField = $get('" & SelectedAreaId.ClientID & "');" & _
            "window.radopen(""PageImport.aspx?AREAID=""+hiddenField.value, ""ImportDialog"");" & _
            "}" & vbCrLf & _
            "function ShowExportForm(){" & _
            "var hiddenField = $get('" & SelectedAreaId.ClientID & "');" & _
            "if (MySelectedItem!=0){ window.radopen(""PageExport.aspx?AREAID="" + hiddenField.value + ""&ExportId="" + MySelectedItem, ""ImportDialog"");} else {alert('" & MngGlossary.GetText("errpagselected") & "');}" & _
            "}" & vbCrLf & _
            "function ShowEditForm(){" & _
            "var hiddenField = $get('" & SelectedAreaId.ClientID & "');" & _
            "if (MySelectedItem!=0){window.radopen(""PageConfig.aspx?AREAID="" + hiddenField.value + ""&Id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}" & _
            "}" & vbCrLf & _
            "function ShowCopyForm(){" & _
            "var hiddenField = $get('" & SelectedAreaId.ClientID & "');" & _
            "if (MySelectedItem!=0){window.radopen(""PageConfig.aspx?AREAID="" + hiddenField.value + ""&CopyId="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}" & _
            "}" & vbCrLf & _
            "function OpenPreview(){" & _
            "if (MySelectedURL!='') {window.open(MySelectedURL, 'PREVIEW');} else {alert('" & MngGlossary.GetText("errpagselected") & "');}" & _
            "}" & vbCrLf & _
            "function CheckDelete(){" & _
            "if (MySelectedItem!=0){if (confirm('" & String.Format(Glossary.GetText("msgsuref"), Glossary.GetText("page").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}" & _
            "}" & vbCrLf & _
            "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        ' The final True wraps the built text in script tags. The block is built and registered
        ' only on the first load.
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "PageScripts", Scripts, True)
    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' An id of 0 is ignored. A home page is never deleted; the user gets an error alert.
        If ItemId <> 0 Then
            PostBackHidden.Value = ""
            If Management.PortalPage.GetInfo(ItemId).IsHomePage Then
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & MngGlossary.GetText("errdelhome") & "')", True)
            Else
                If Management.PortalPage.Delete(ItemId) Then
                    ' If the deleted row was the only one on a later grid page, the grid moves
                    ' back one page so it does not show an empty page. For example, page index 2
                    ' holding one row becomes index 1.
                    If grdPage.Items.Count = 1 And grdPage.CurrentPageIndex > 0 Then grdPage.CurrentPageIndex -= 1
                    grdPage.DataBind()
                    ' Resets the client selection so the toolbar functions no longer act on the
                    ' deleted page's id.
                    ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
                Else
                    ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
                End If
            End If
        End If
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Column 3 (the alias column) is made visible before export so it is included in the Excel
        ' file. Nothing is exported when the grid has no rows.
        grdPage.Columns(3).Visible = True
        If grdPage.Items.Count > 0 Then grdPage.MasterTableView.ExportToExcel()
    End Sub

    Private Sub grdPage_ItemCreated(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles grdPage.ItemCreated
        ' DataItem is set only while rows are data-bound, so rows rebuilt from view state get no
        ' click handlers or labels here.
        If TypeOf e.Item Is GridDataItem And Not e.Item.DataItem Is Nothing Then
            ' DataItem is used late-bound, so Id, IsHomePage and Published are looked up at run
            ' time on whatever object the grid is bound to. The click stores the encrypted id and
            ' a preview URL built from GetURL with an encrypted ACTION value. The double-click
            ' handler then previews the row the first click selected.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';MySelectedURL = '" & Management.PortalPage.GetURL(e.Item.DataItem.Id) & "?ACTION=" & Encryption.EncNumber(2) & "';")
            e.Item.Attributes.Add("onDblClick", "return OpenPreview();")

            Dim selectedControl As Label = TryCast(e.Item.FindControl("lblHome"), Label)
            If Not selectedControl Is Nothing Then
                If e.Item.DataItem.IsHomePage Then
                    selectedControl.CssClass = "home"
                    selectedControl.Text = "Home"
                Else
                    selectedControl.CssClass = "not-home"
                    selectedControl.Text = String.Empty
                End If
            End If

            ' CType returns Nothing when the label is absent, matching the TryCast above, but it
            ' throws if a control with that id is not a Label.
            selectedControl = CType(e.Item.FindControl("lblPublished"), Label)
            If Not selectedControl Is Nothing Then
                If e.Item.DataItem.Published Then
                    selectedControl.CssClass = "published"
                    ' The pattern removes one final "s", ignoring case, to make the status list
                    ' label singular. For example, a text such as "Publicados" becomes
                    ' "Publicado".
                    selectedControl.Text = Regex.Replace(MngGlossary.GetText("published"), "(?is)s$", String.Empty)
                Else
                    selectedControl.CssClass = "not-published"
                    selectedControl.Text = Regex.Replace(MngGlossary.GetText("notpublished"), "(?is)s$", String.Empty)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' LoadComplete runs after postback events, so the picker already holds the user's latest
    ''' portal and area choice.
    ''' </summary>
    Private Sub Pages_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        'It is necessary to initialize values
        Dim _areaList As ArrayList
        Dim _roleName As String
        ' When no area is chosen yet, the portal's areas are listed by name and the first one
        ' whose Readers roles include the current user is selected and bound. If none match, the
        ' grid is not bound here.
        If portalpicker.CurrentArea = 0 Then
            'this section is executed on the first page load
            'It is necessary to initialize values
            If portalpicker.CurrentPortal <> 0 Then
                _areaList = Management.Area.List(New List(Of ISortCriteria)() From {Sort.CreateSortCriteria("Name", True)}, Nothing, portalpicker.CurrentPortal)

                For i As Short = 0 To _areaList.Count - 1
                    _roleName = CType(_areaList(i), ValueObjects.Area).Readers
                    If PortalCore.Security.User.IsInRoles(_roleName, True) Then
                        SelectedAreaId.Value = Encryption.EncNumber(CType(_areaList(i), ValueObjects.Area).Id)
                        portalpicker.InitializeValues(portalpicker.CurrentPortal, CType(_areaList(i), ValueObjects.Area).Id, 0)
                        grdPage.DataBind()
                        Exit For
                    End If
                Next
            End If
        Else
            ' Resyncs the hidden area id and reloads the grid only when the picker's area differs
            ' from the value the client functions use.
            If Encryption.DecNumber(SelectedAreaId.Value) <> portalpicker.CurrentArea Then
                'should be the same
                SelectedAreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)
                grdPage.DataBind()
            End If
        End If
    End Sub

    Private Sub SetHomePage(ByVal ItemId As Integer)
        ' Only a published page can become the home page, and a page that already is one is left
        ' alone.
        If ItemId <> 0 Then
            Dim pageValue As ValueObjects.PortalPage = Management.PortalPage.GetInfo(ItemId)
            If Not pageValue.Published Then
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & MngGlossary.GetText("errnotpublished") & "')", True)
            Else
                If Not pageValue.IsHomePage Then
                    ' Cached page and area data is cleared before the area's HomePageId changes,
                    ' so later reads load fresh values.
                    ClearCache(pageValue)
                    pageValue.Area.HomePageId = pageValue.Id
                    'if page is homepage of root Area then we must update setting
                    'for backward compatibility
                    If pageValue.Area.Portal.Id = -1 And pageValue.Area.Portal.RootAreaId = pageValue.Area.Id Then
                        ' The settings object is read, changed and assigned back through the
                        ' AppSettings property so the new HomePageId goes through its setter.
                        Dim _settings As ValueObjects.Settings = Management.Settings.AppSettings
                        _settings.HomePageId = pageValue.Id
                        Management.Settings.AppSettings = _settings
                    End If

                    ' The new home page is saved by updating the area. The grid is rebound only
                    ' when the update succeeds; otherwise an update-error alert is shown.
                    If Management.Area.Update(pageValue.Area, False) Then
                        grdPage.DataBind()
                    Else
                        ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & String.Format(Glossary.GetText("errupdatef"), Glossary.GetText("page").ToLower) & "');", True)
                    End If
                End If
            End If
        End If
    End Sub

    'Borra CACHE para refrescar propiedades
    Private Sub ClearCache(ByVal _Page As ValueObjects.PortalPage)
        ' Area entries are cached under "WFAREA" plus the area id, e.g. "WFAREA7" for area 7. A
        ' portal entry under "VALDAREX" plus the portal id is also removed only when this area is
        ' the portal's root area.
        Management.PortalPage.ClearPageCache()
        CacheManagement.RemoveFromCache("WFAREA" & _Page.Area.Id)
        If _Page.Area.Id = _Page.Area.Portal.RootAreaId Then
            CacheManagement.RemoveFromCache("VALDAREX" & _Page.Area.Portal.Id)
        End If
    End Sub

    Private Sub btnbuscar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnbuscar.Click
        ' Going back to the first grid page keeps the new results from opening on a page index
        ' past their end.
        grdPage.CurrentPageIndex = 0
        grdPage.DataBind()
    End Sub

End Class
