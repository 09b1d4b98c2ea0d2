' Administration page that lists role groups (profiles) in a Telerik grid and lets the user add,
' edit, delete, refresh, search and export them. Row clicks store the row's encrypted id in the
' client variable MySelectedItem, which the registered client functions use to open the edit
' dialog or request a delete. Deletes and refreshes come back to the server through the
' PostBackHidden field, which Page_Load reads on every request to decide whether to delete an item
' or rebind the grid. The selected portal reaches the dialogs through the SelectedPortalId hidden
' field, which is filled at LoadComplete.
Imports System.Web.UI
Imports DrataVia.ValdaRex.Entities
Imports Telerik.Web.UI
Imports DrataVia.DataAccess
Imports DrataVia.ValdaRex.UI.Controls
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Library
Imports DrataVia.Globalization

Partial Public Class RoleGroups : Inherits System.Web.UI.Page

#Region "Eventos control de página"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Validamos si el usuario tiene acceso a esta funcionalidad
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/RoleGroups.aspx")
        If Not (IsPostBack) Then
            'Traduce el literal
            TrataRegionalization()
            'Inicializa los scripts que se utilizarán en la pàgina
            InicializaScripts()
        End If
        ' A value beginning with "DEL" is treated as a delete request: the "DELETE" marker is
        ' removed and the rest is decrypted to the role group id. Any other non-blank value, such
        ' as the one sent by refreshGrid, only rebinds the grid.
        If PostBackHidden.Value.StartsWith("DEL") Then
            Dim RoleId As Integer = DrataVia.Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", ""))
            DeleteItem(RoleId)
        Else
            If Not PostBackHidden.Value.Trim = "" Then
                grdRoleGroup.DataBind()
            End If
        End If

        Me.Page.Header.Title = Glossary.GetText("profiles")

        ' Pressing Enter in the form triggers the search button.
        Me.Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub TrataRegionalization()
        'Ajusta los literales
        lblname.Text = Glossary.GetText("name")
        ' Formatting with an empty argument fills the glossary text's placeholder with nothing,
        ' and Trim removes the space left behind.
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower()
        lnkExport.Text = Glossary.GetText("export").ToLower
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim
        grdRoleGroup.PagerStyle.PagerTextFormat = Management.MngGlossary.GetText("pagertext")
        grdRoleGroup.SortingSettings.SortToolTip = Management.MngGlossary.GetText("clicksort")
        grdRoleGroup.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), Glossary.GetText("profile").ToLower)


        'Literales de grilla
        grdRoleGroup.Columns(0).HeaderText = Glossary.GetText("id")
        grdRoleGroup.Columns(1).HeaderText = Glossary.GetText("itemguid")
        grdRoleGroup.Columns(2).HeaderText = Glossary.GetText("name")
        grdRoleGroup.Columns(3).HeaderText = Glossary.GetText("enabledm")
    End Sub


    Private Sub InicializaScripts()
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"

        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + PostBackHidden.ClientID + "');"

        'Registrates javascript code
        Dim JsScript As String = ""

        ' The client functions rely on MySelectedItem, which is set by the row click handler from
        ' ItemCreated; a value of 0 means nothing is selected, and edit or delete then show the
        ' "select an item" alert.
        JsScript = JsScript + "function ShowNewForm() {var hiddenField = $get('" + SelectedPortalId.ClientID + "');window.radopen(""RoleGroupEdit.aspx?PORTALID=""+hiddenField.value, ""EditDialog"");}" + vbCrLf
        JsScript = JsScript + "function ShowEditForm(){var hiddenField = $get('" + SelectedPortalId.ClientID + "');if (MySelectedItem!=0){window.radopen(""RoleGroupEdit.aspx?PORTALID="" + hiddenField.value + ""&Id="" + MySelectedItem, ""EditDialog"");}else{alert('" + Management.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
        JsScript = JsScript + "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" + String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("profile").ToLower) + "')){postBackDelete('" + PostBackHidden.ClientID + "')};}else{alert('" + Management.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
        JsScript = JsScript + "function refreshGrid(){postBackHiddenField('" + PostBackHidden.ClientID + "');}"


        ' The script block is registered only on the first load, under the key "PageScripts".
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "PageScripts", JsScript, True)

    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        'Antes de eliminarlo, se obtienen los objetos de rol que se desasociarán, como lo hace el procedimiento almacenado
        If ItemId = 0 Then Exit Sub
        ' Clearing the hidden field stops a later postback from repeating the delete.
        PostBackHidden.Value = ""
        Dim myRoleGroup As RoleGroup = RoleGroupManagement.GetRoleGroup(ItemId)

        If RoleGroupManagement.DeleteRoleGroup(ItemId) Then

            ' If the deleted row was the only one on a page after the first, the grid steps back
            ' one page. For example, a single row on page index 2 moves the grid to index 1 so
            ' that it does not bind an empty page.
            If grdRoleGroup.Items.Count = 1 And grdRoleGroup.CurrentPageIndex > 0 Then
                grdRoleGroup.CurrentPageIndex -= 1
            End If
            grdRoleGroup.DataBind()
            ' The selection is reset because the deleted id no longer exists in the grid.
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)

        Else
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" + Glossary.GetText("errdelete") + "')", True)
        End If
    End Sub

    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdRoleGroup.ItemCreated
        ' DataItem is only available when rows are created during data binding, so rows rebuilt
        ' from view state get no click handlers here.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            CType(e.Item, System.Web.UI.WebControls.WebControl).Attributes.Add("onclick", "javascript:MySelectedItem = '" + DrataVia.Library.Encryption.EncNumber(CInt(e.Item.DataItem.Id)) + "';")
            CType(e.Item, System.Web.UI.WebControls.WebControl).Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click

        ' Export runs only when the current grid has rows.
        If grdRoleGroup.Items.Count > 0 Then
            grdRoleGroup.MasterTableView.ExportToExcel()
        End If
    End Sub

#End Region
    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        ' This runs after the load events, so the hidden field holds the encrypted portal chosen
        ' in the picker for the dialogs opened by ShowNewForm and ShowEditForm.
        SelectedPortalId.Value = DrataVia.Library.Encryption.EncNumber(portalpicker.CurrentPortal)
    End Sub
    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click

        ' Returning to the first page keeps the current page index within range after the result
        ' set changes.
        grdRoleGroup.CurrentPageIndex = 0
        grdRoleGroup.DataBind()
    End Sub
End Class
