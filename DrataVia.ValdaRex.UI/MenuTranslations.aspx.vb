' Lists menu translations in a Telerik grid and lets the admin add, edit, delete, refresh and
' export them. Clicking a row stores its encrypted id in the client variable MySelectedItem. The
' edit script opens TranslationEdit.aspx with that id, and the delete script posts it back through
' the PostBackHidden field. Page_Load reads that field and calls DeleteItem. Licence checking,
' labels and client scripts are set up only on the first request, while the access check and the
' hidden-field dispatch run on every request.
Imports DrataVia.Globalization

Public Class MenuTranslations
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The licence check, labels and client scripts are set up only on the first request, not
        ' on postbacks. The access check runs on every request, postbacks (the delete below)
        ' included.
        If Not (IsPostBack) Then
            ''En el caso de que no se haya licenciado el módulo, redireccionamos hacia la página de AccessDenied    
            If Not (SELVILOR.License.Manager.IsFeatureLicensed("F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")) Then
                Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")
            End If
            ''Tratamos la regionalización de la página
            TrataRegionalization()
            ''Inicializamos los objetos javascript de la página
            InicializaScripts()
        End If
        ''Comprobamos que el usuario tenga acceso a la zona
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Menus/Menus.aspx")
        ' A value beginning with "DEL" is a delete request: the "DELETE" text is removed and the
        ' rest is decoded with DecNumber into the row id.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(DrataVia.Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.Trim <> "" Then
            ' Any other non-blank value just rebinds the grid, and a blank value leaves it
            ' untouched.
            grdTranslation.DataBind()
        End If
        Page.Title = DrataVia.ValdaRex.Management.MngGlossary.GetText("translations")
    End Sub

    Private Sub TrataRegionalization()
        ' Formatting with an empty argument fills the glossary text's placeholder, and Trim drops
        ' the space left behind, so a text like "Add {0}" becomes "Add".
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim()
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim()
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim()
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        grdTranslation.Columns(0).HeaderText = Glossary.GetText("id")
        grdTranslation.Columns(1).HeaderText = Glossary.GetText("strculture")
        grdTranslation.Columns(2).HeaderText = Management.MngGlossary.GetText("namekey")
        grdTranslation.Columns(3).HeaderText = Glossary.GetText("text")
        grdTranslation.PagerStyle.PagerTextFormat = DrataVia.ValdaRex.Management.MngGlossary.GetText("pagertext")
        grdTranslation.SortingSettings.SortToolTip = DrataVia.ValdaRex.Management.MngGlossary.GetText("clicksort")
        grdTranslation.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), DrataVia.ValdaRex.Management.MngGlossary.GetText("translation").ToLower)
    End Sub

    ''' <summary>Procedimiento que inicializa los objetos javaScript de la página.</summary>
    Private Sub InicializaScripts()
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        ' The script is built on the server so the localized prompts and the hidden field's
        ' ClientID are baked into it. Both functions only show an alert while MySelectedItem is 0,
        ' the value meaning no row is selected.
        Dim myscript As String = "function ShowEditForm(){if (MySelectedItem!=0){window.radopen(""TranslationEdit.aspx?Id="" + MySelectedItem, ""EditDialog"");}else{" & _
                                 "alert('" & DrataVia.ValdaRex.Management.MngGlossary.GetText("selectitem") & "');}}" & ControlChars.CrLf & _
                                 "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & _
                                 String.Format(Glossary.GetText("msgsuref"), DrataVia.ValdaRex.Management.MngGlossary.GetText("translation").ToLower) & "')){" & _
                                 "postBackDelete('" & PostBackHidden.ClientID & "')};}else{" & _
                                 "alert('" & DrataVia.ValdaRex.Management.MngGlossary.GetText("selectitem") & "');}}" & ControlChars.CrLf & _
                                 "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"

        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "PageScripts", myscript, True)

    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        Try
            ' Zero is the client's "no selection" value, so nothing is deleted.
            If ItemId = 0 Then Exit Sub
            ' Clearing the field keeps a later postback from repeating the delete.
            PostBackHidden.Value = ""
            Menu.Management.MenuTranslation.Delete(ItemId)
            ' Items.Count still counts the rows shown before the delete. If the deleted row was
            ' the only one on page index 2, the grid moves to index 1 so the rebind does not show
            ' an empty page.
            If grdTranslation.Items.Count = 1 And grdTranslation.CurrentPageIndex > 0 Then grdTranslation.CurrentPageIndex -= 1
            grdTranslation.DataBind()

            ''Forzamos la liberación del elemento seleccionado
            ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "ResetSelection", "MySelectedItem = 0;", True)

        Catch ex As Exception
            ' The full exception text is logged and the user gets an alert instead of an error
            ' page.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation", ex.ToString)
            ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            Exit Sub
        End Try

    End Sub
    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdTranslation.ItemCreated

        ' Only data rows with a bound item get the click handlers.
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And Not e.Item.DataItem Is Nothing Then
            ' EncNumber encrypts the id here, and DecNumber decodes it both in TranslationEdit and
            ' on the delete path in Page_Load.
            CType(e.Item, Web.UI.WebControls.WebControl).Attributes.Add("onclick", "javascript:MySelectedItem = '" & DrataVia.Library.Encryption.EncNumber(CInt(e.Item.DataItem.Id)) & "';")
            ''Añadimos el ShowEditForm() al doble click de las filas del grid
            CType(e.Item, Web.UI.WebControls.WebControl).Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub
    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid's current page has rows.
        If grdTranslation.Items.Count > 0 Then
            grdTranslation.MasterTableView.ExportToExcel()
        End If
    End Sub
End Class
