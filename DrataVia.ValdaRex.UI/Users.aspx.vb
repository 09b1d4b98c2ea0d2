' Lists users in a Telerik grid whose data comes from the control with ID UserODS, with links to
' add, edit, clone, delete, refresh and export users. On the first request the page translates its
' labels and registers client functions that open the edit page in a dialog, passing the encrypted
' portal id and the row selected by a click. Each later postback goes through LoadUsers, which
' clears the cache and reads PostBackHidden: a value starting with "DEL" deletes a user, and any
' other non-empty value rebinds the grid. SelectedPortalId is filled at LoadComplete, after the
' portal picker has loaded.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Public Class Users
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs first in Page_Load, before any control is touched; derived pages can override it to
    ''' check a different admin item.
    ''' </summary>
    Protected Overridable Sub CheckAccess()
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Users.aspx")
    End Sub
    ''' <summary>
    ''' Used as the dialog URL in every generated script, so overriding it changes where add, edit
    ''' and clone open.
    ''' </summary>
    Protected Overridable ReadOnly Property EditPage() As String
        Get
            Return "UserEdit.aspx"
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckAccess()
        If Not IsPostBack Then
            ' Returns false when Enter (keyCode 13) is pressed in the name box, so that key does
            ' not submit the form from there.
            txtusername.Attributes.Add("onkeypress", "return !(window.event && window.event.keyCode == 13);")
            'Regionalization
            TrataRegionalization()
            'Genera Scripts
            InicializaScripts()
            ' When users are not kept per portal, the portal area is hidden, and Page_LoadComplete
            ' falls back to MainSubPortal.
            If Not Management.Settings.Request.EncapsulateUsers Then phportal.Visible = False
        Else
            ' Every postback, including search and export, clears the whole cache before anything
            ' else runs.
            LoadUsers(True)
        End If
        Page.Header.Title = Glossary.GetText("users")
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub
    Private Sub LoadUsers(Optional ByVal clearCache As Boolean = False)
        If clearCache Then CacheManagement.ClearAllCache()

        ' The source is attached only when none is set; the master table gets the same ID so both
        ' stay in step.
        If grdUser.DataSourceID = "" Then
            grdUser.DataSourceID = "UserODS"
            grdUser.MasterTableView.DataSourceID = "UserODS"
        End If

        '***** Eliminaciones
        If PostBackHidden.Value.StartsWith("DEL") Then
            ' The client sends "DELETE" plus the encrypted id, e.g. "DELETEx9" becomes "x9" before
            ' decryption. Exit Sub skips the rebind below because DeleteItem binds itself.
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            Exit Sub
        End If

        'El PostBackHidden sólo trae contenido en caso de una eliminación. En caso de bindear, se deja vacío
        If PostBackHidden.Value.Trim <> "" Then grdUser.DataBind()

    End Sub
    Private Sub TrataRegionalization()
        'Botones
        ''Ex. Para el glosario de tipo SEARCH con un parametro = $1 => "Busca un brand por $1"
        lblname.Text = Glossary.GetText("name")
        lblgroup.Text = Glossary.GetText("group")
        lblprofile.Text = Glossary.GetText("profile")
        ' These glossary entries take a parameter; formatting with an empty string and trimming
        ' leaves only the bare word.
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkClone.Text = MngGlossary.GetText("clone").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim
        'Grid
        grdUser.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdUser.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdUser.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), Glossary.GetText("user").ToLower)
        'Columns
        grdUser.Columns(0).HeaderText = Glossary.GetText("id")
        grdUser.Columns(1).HeaderText = Glossary.GetText("itemguid")
        grdUser.Columns(1).Visible = False
        grdUser.Columns(2).HeaderText = Glossary.GetText("name")
        grdUser.Columns(3).HeaderText = Glossary.GetText("email")
        grdUser.Columns(4).HeaderText = Glossary.GetText("login")
        grdUser.Columns(5).HeaderText = Glossary.GetText("winlogin")

        lblStatus.Text = MngGlossary.GetText("usrstatus")
        ' The values ALL, ACTIVE and INACTIVE are the ones code reading the filter sees, while the
        ' text is translated.
        ddlStatus.Items.Add(New ListItem(MngGlossary.GetText("usrall"), "ALL"))
        ddlStatus.Items.Add(New ListItem(MngGlossary.GetText("usractive"), "ACTIVE"))
        ddlStatus.Items.Add(New ListItem(MngGlossary.GetText("usrinactive"), "INACTIVE"))
    End Sub
    Private Sub InicializaScripts()
        'Acciones botones
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        ' Refresh and refreshGrid both post back through PostBackHidden, so LoadUsers handles
        ' them.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
        lnkClone.NavigateUrl = "javascript:ShowCloneForm();"

        Dim str As String = ""
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("function ShowNewForm() {")
        sb.AppendLine("    var hiddenField = $get('" + SelectedPortalId.ClientID + "');")
        ' Builds e.g. UserEdit.aspx?PORTALID=<encrypted portal>, and edit adds &Id=<encrypted row
        ' id>.
        sb.AppendLine("    window.radopen(""" & EditPage & "?PORTALID=""+hiddenField.value, ""EditDialog"");")
        sb.AppendLine("}")

        sb.AppendLine("function ShowEditForm(){")
        sb.AppendLine("    var hiddenField = $get('" + SelectedPortalId.ClientID + "');")
        ' MySelectedItem holds 0 until a row click sets it to the encrypted id, and is set back to
        ' 0 after a delete.
        sb.AppendLine("    if (MySelectedItem!=0){")
        sb.AppendLine("        window.radopen(""" & EditPage & "?PORTALID=""" & " + hiddenField.value + """ & "&Id=" & """" & " + MySelectedItem, ""EditDialog"");")
        sb.AppendLine("    }else{")
        sb.AppendLine("        alert('" & MngGlossary.GetText("selectitem") & "');")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("function ShowCloneForm(){")
        sb.AppendLine("    var hiddenField = $get('" + SelectedPortalId.ClientID + "');")
        sb.AppendLine("    if (MySelectedItem!=0){")
        sb.AppendLine("        window.radopen(""" & EditPage & "?PORTALID=""" & " + hiddenField.value + """ & "&CloneId=" & """" & " + MySelectedItem, ""EditDialog"");")
        sb.AppendLine("    }else{")
        sb.AppendLine("        alert('" & MngGlossary.GetText("selectitem") & "');")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("function CheckDelete(){")
        sb.AppendLine("    if (MySelectedItem!=0){")
        sb.AppendLine("        if (confirm('" & String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("user").ToLower) & "')){")
        sb.AppendLine("            postBackDelete('" & PostBackHidden.ClientID & "')")
        sb.AppendLine("        }")
        sb.AppendLine("    }else{")
        sb.AppendLine("        alert('" & MngGlossary.GetText("selectitem") & "');")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("function refreshGrid(){")
        sb.AppendLine("    postBackHiddenField('" & PostBackHidden.ClientID & "');")
        sb.AppendLine("}")
        str = sb.ToString
        ' The key "PageScripts" registers the block once per page type; True wraps it in script
        ' tags.
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "PageScripts", str, True)
    End Sub
    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' A zero id is ignored. The hidden field is cleared next so the same delete is not
        ' repeated by a later postback.
        If ItemId = 0 Then Exit Sub
        PostBackHidden.Value = ""
        ' System users are never deleted; the alert is registered on updateform so it runs after
        ' the partial update.
        If UserInfoManager.GetUser(ItemId).SystemUser Then
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
        Else
            If UserInfoManager.DeleteUser(ItemId) Then
                ' Items.Count is read before the rebind: if the deleted row was the only one on a
                ' later page, step back, e.g. from index 3 to 2.
                If grdUser.Items.Count = 1 And grdUser.CurrentPageIndex > 0 Then grdUser.CurrentPageIndex -= 1
                grdUser.DataBind()
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
            Else
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' DataItem is set only while rows are created during binding, so rows rebuilt from view state
    ''' get no new handlers.
    ''' </summary>
    Private Sub grdLocation_ItemCreated(sender As Object, e As GridItemEventArgs) Handles grdUser.ItemCreated
        If TypeOf e.Item Is GridDataItem And Not e.Item.DataItem Is Nothing Then
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(CInt(e.Item.DataItem.Id)) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub
    Protected Sub imgExport_Click(sender As Object, e As System.EventArgs) Handles lnkExport.Click
        ' Showing the GUID column puts it into the Excel file; export runs only when the grid has
        ' rows.
        grdUser.Columns(1).Visible = True ' mostrar la columna oculta
        If grdUser.Items.Count > 0 Then grdUser.MasterTableView.ExportToExcel()
    End Sub
    ''' <summary>
    ''' Runs after all Load events, so the picker's selection from this postback is the one the
    ''' dialog scripts send.
    ''' </summary>
    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        If Management.Settings.Request.EncapsulateUsers Then
            SelectedPortalId.Value = Encryption.EncNumber(portalpicker.CurrentPortal)
        Else
            SelectedPortalId.Value = Encryption.EncNumber(ValueObjects.Constants.MainSubPortal)
        End If
    End Sub
    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
        ' A search starts at the first page, since an earlier page index could lie past the end of
        ' a shorter filtered result.
        grdUser.CurrentPageIndex = 0
    End Sub
End Class
