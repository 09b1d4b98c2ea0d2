' Serves an admin page that lists menus in a Telerik grid and lets the user add, edit, delete,
' import and export them. Clicking a row stores its encrypted id in the client variable
' MySelectedItem, and the registered script functions read it to open dialogs or to post back
' through a hidden field. On the first request the page checks a feature license and sets
' localized captions. On every request it checks admin access, registers the scripts, and reads
' the hidden field: a "DEL" value deletes and any other non-blank value rebinds. After load, the
' current portal id is written, encrypted, into a second hidden field that the dialog scripts
' read.
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Monitoring

Partial Public Class Menus2
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Se comprueba que se puede acceder a la pagina
        If Not IsPostBack Then
            ' Response.Redirect ends the response by default, so an unlicensed request never
            ' reaches localization or the later steps.
            If Not SELVILOR.License.Manager.IsFeatureLicensed("F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF") Then
                Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")
            End If
            'gestion internacionalizacion
            TrataRegionalization()
        End If
        ' The access check runs on every request, postbacks (the delete below) included.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Menus/Menus.aspx")
        'Establecemos los Scripts de la página
        InicializaScripts()
        ' The hidden field carries the command from client script: "DELETE" followed by an
        ' encrypted id has "DELETE" removed and is decrypted into the item id. Any other non-blank
        ' value only rebinds the grid.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.Trim <> "" Then
            Me.grdMenu.DataBind()
        End If

        Page.Header.Title = MngGlossary.GetText("menus")

        ' Pressing Enter in the form runs the search instead of another button.
        Me.Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        ' LoadComplete fires after every control's Load, so the field holds the portal selected
        ' during this request for the ShowNewForm, ShowEditForm and ShowImportForm scripts.
        SelectedPortalId.Value = Encryption.EncNumber(portalpicker.CurrentPortal)
    End Sub

    Private Sub TrataRegionalization()


        ' Formatting with an empty argument blanks a {0} placeholder, and Trim drops the space
        ' left behind: a glossary text of "Add {0}" becomes "Add".
        lnkadd.Text = String.Format(Globalization.Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Globalization.Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Globalization.Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Globalization.Glossary.GetText("refresh")
        lnkupload.Text = String.Format(MngGlossary.GetText("import"), "")
        lnkdownload.Text = MngGlossary.GetText("export")
        lnktranslations.Text = MngGlossary.GetText("translations")
        lnkclearcache.Text = MngGlossary.GetText("clearcache")
        btnbuscar.Text = String.Format(Globalization.Glossary.GetText("search"), "").Trim

        Me.grdMenu.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        Me.grdMenu.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        Me.grdMenu.MasterTableView.NoMasterRecordsText = String.Format(Globalization.Glossary.GetText("errnotfoundm"), Globalization.Glossary.GetText("group").ToLower)

        ' Header indices 0 to 3 must follow the column order declared for the grid.
        Me.grdMenu.Columns(0).HeaderText = Globalization.Glossary.GetText("id")
        Me.grdMenu.Columns(1).HeaderText = Globalization.Glossary.GetText("msgalias")
        Me.grdMenu.Columns(2).HeaderText = Globalization.Glossary.GetText("strculture")
        Me.grdMenu.Columns(3).HeaderText = Globalization.Glossary.GetText("system")
    End Sub

    ''' <summary>
    ''' The scripts are rebuilt on every request because they embed ClientIDs and glossary texts.
    ''' </summary>
    Private Sub InicializaScripts()

        lnktranslations.NavigateUrl = "/WFAdmin/Menus/MenuTranslations.aspx"
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkupload.NavigateUrl = "javascript:ShowImportForm();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Dim strScripts As String = ""

        strScripts = strScripts & "function ShowNewForm() {" & _
          "var hiddenField = $get('" & SelectedPortalId.ClientID & "');" &
          "var oWnd = window.radopen(""MenuEdit.aspx?PORTALID=""+hiddenField.value, ""EditDialog"");}" & Environment.NewLine


        strScripts = strScripts & "function ShowImportForm() {" & _
          "var hiddenField = $get('" & SelectedPortalId.ClientID & "');" &
          "window.radopen(""MenuImp.aspx?PORTALID=""+hiddenField.value, ""ImportDialog"");}" & Environment.NewLine

        ' MySelectedItem equal to 0 means no row is selected; otherwise its encrypted id is passed
        ' as the Id query parameter.
        strScripts = strScripts & "function ShowEditForm(){" & _
          "var hiddenField = $get('" & SelectedPortalId.ClientID & "');" &
        "if (MySelectedItem!=0){" &
            "var oWnd = window.radopen(""MenuEdit.aspx?PORTALID=" & """" & " + hiddenField.value + ""&Id=" & """" & " + MySelectedItem, ""EditDialog"");;" &
        "}else{" &
            "alert('" & MngGlossary.GetText("selectitem") & "');" &
        "}}" &
        Environment.NewLine

        ' After confirmation, postBackDelete posts the hidden field back, and Page_Load turns that
        ' into a DeleteItem call.
        strScripts = strScripts & "function CheckDelete(){" &
        "if (MySelectedItem!=0){" &
            "if (confirm('" & String.Format(Globalization.Glossary.GetText("msgsurem"), MngGlossary.GetText("menu").ToLower) & "')){" &
                "postBackDelete('" & PostBackHidden.ClientID & "')};" &
        "}else{" &
            "alert('" & MngGlossary.GetText("selectitem") & "');" &
        "}}" &
        Environment.NewLine

        ' Other script can call refreshGrid to ask for a rebind through the same hidden field.
        strScripts = strScripts & "function refreshGrid(){" & "postBackHiddenField('" & PostBackHidden.ClientID & "');" & "}"

        ' Se realiza el registro de los scripts.
        Me.Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "PageScripts", strScripts, True)
    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' La función se encargará de borrar el elemento que se le pasa por parámetro
        Dim aMenu As DrataVia.Objects.Menu
        Try
            ' Comparing an Integer with Nothing compares it with 0, so an id of 0 deletes nothing.
            If ItemId = Nothing Then Exit Try

            ' limpiamos el postbackHidden.
            PostBackHidden.Value = ""
            'Obtenemos el menu
            aMenu = Menu.Management.MenuConfig.GetInfo(ItemId)

            If aMenu IsNot Nothing Then
                ' Throwing sends system menus to the Catch block, so they are logged and the user
                ' sees the delete-error alert.
                If aMenu.SystemMenu Then
                    Throw New Exception(String.Format("System menu cannot {0}[{1}] be deleted!", aMenu.MenuAlias, aMenu.Id))
                End If
                'Borramos el menu
                Menu.Management.MenuConfig.Delete(ItemId)
            Else
                Exit Try
            End If

            ' Cargamos el grid.
            If (Me.grdMenu.Items.Count = 1 And Me.grdMenu.CurrentPageIndex > 0) Then
                Me.grdMenu.CurrentPageIndex -= 1
            End If

            ' Cargamos el grid
            Me.grdMenu.DataBind()
            ' The selection is cleared so edit and delete cannot act on the removed id.
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuItems", ex.ToString, EventCodes.MenuItemDeleteError, Nothing)
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Globalization.Glossary.GetText("errdelete") & "')", True)
        End Try
    End Sub

    ''' <summary>
    ''' The export acts only on the first selected row.
    ''' </summary>
    Protected Sub btndownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkdownload.Click
        '1st check there is data
        If Me.grdMenu.SelectedItems.Count = 0 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "SelectItem", "alert('" & MngGlossary.GetText("selectitem") & "');", True)
            Exit Sub
        End If
        Dim row As TableRow
        row = grdMenu.SelectedItems(0)
        Dim menuid As String
        ' The text of cell 2 serves both as the export key and as the file name.
        menuid = row.Cells(2).Text

        Dim path As String = Portal.GetPath(portalpicker.CurrentPortal)
        ' The sub-portal segment of the portal path is swapped for the app-data segment, so the
        ' file "<id>.info" is written under app data.
        path = path.Replace(Management.Settings.AppSettings.Paths.SubPortal, Management.Settings.AppSettings.Paths.AppData)
        path = path & String.Format("{0}.info", menuid)
        Menu.Export.MenuConfig.ExportToFile(menuid, Server.MapPath(path))
        ' The download handler link is built from the virtual path, not from the mapped physical
        ' path.
        Response.Redirect(PortalCore.Handlers.DownloadHandler.GetLink(path))
    End Sub

    Private Sub btnbuscar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnbuscar.Click
        ' A new search starts from the first page of results.
        Me.grdMenu.CurrentPageIndex = 0
        Me.grdMenu.DataBind()
    End Sub

    Private Sub grdMenu_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdMenu.ItemCreated
        ' DataItem is set only while the grid is being data-bound, so the click handlers are
        ' attached at binding time.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            CType(e.Item, WebControl).Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(CInt(e.Item.DataItem.Id)) & "';")
            CType(e.Item, WebControl).Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub

    Private Sub btnclearcache_Click(sender As Object, e As EventArgs) Handles lnkclearcache.Click
        ' Clears the menu caches so later reads reload the menus.
        Menu.Management.Cache.ClearAllCache()
    End Sub
End Class
