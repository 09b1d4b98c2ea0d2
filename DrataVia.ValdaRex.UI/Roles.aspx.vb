' Admin page that lists roles, shown to users as "groups", in a Telerik grid and drives adding,
' editing, deleting and refreshing through client scripts. Page_Load checks admin access. On first
' load it also sets the localized text and registers the scripts. On every load it reads
' PostBackHidden to decide between deleting a role and rebinding the grid. Clicking a row stores
' its encoded id in the client variable MySelectedItem, which the edit and delete scripts read,
' and LoadComplete passes the current portal to the edit dialog through SelectedPortalId.
Imports System.Web.Security
Imports System.Web.UI
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.AccessManagement.RoleManager.RoleManagement
Imports DrataVia.Globalization
Imports System.Web.UI.WebControls

Public Class Roles
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' The access check runs on every request, postbacks included, before any delete is handled.
    Global.DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Roles.aspx")
    If Not IsPostBack Then
      TrataRegionalization()
      InicializaScripts()
    End If

    ' A value starting with "DEL" is a delete request: "DELETE" is removed and the rest is decoded
    ' with DecNumber into the role id. Any other non-blank value, as posted by the refresh link or
    ' refreshGrid, only rebinds the grid.
    If PostBackHidden.Value.StartsWith("DEL") Then
      DeleteItem(DrataVia.Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
    ElseIf PostBackHidden.Value.Trim <> "" Then
      grdRole.DataBind()
    End If

    Page.Header.Title = Glossary.GetText("groups")

    ' Pressing Enter in the form runs the search.
    Form.DefaultButton = btnbuscar.UniqueID
  End Sub

  Private Sub TrataRegionalization()
    'Labels
    lblname.Text = Glossary.GetText("name")
    ' Formatting with an empty argument fills the glossary text's placeholder, and Trim drops the
    ' space it leaves.
    lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
    lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
    lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
    lnkrefresh.Text = Glossary.GetText("refresh").ToLower
    lnkExport.Text = Glossary.GetText("export").ToLower
    btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

    'Grids

    grdRole.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
    grdRole.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
    grdRole.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), Glossary.GetText("group").ToLower)
    ' These indexes follow grdRole's column order, so moving a column means changing them here.
    grdRole.Columns(0).HeaderText = Glossary.GetText("id")
    grdRole.Columns(1).HeaderText = Glossary.GetText("itemguid")
    grdRole.Columns(2).HeaderText = Glossary.GetText("name")
    grdRole.Columns(3).HeaderText = Glossary.GetText("enabledm")
    grdRole.Columns(4).HeaderText = Glossary.GetText("system")
    grdRole.Columns(5).HeaderText = "Windows"

  End Sub

  Private Sub InicializaScripts()
    lnkdelete.NavigateUrl = "javascript:CheckDelete();"
    lnkadd.NavigateUrl = "javascript:ShowNewForm();"
    lnkedit.NavigateUrl = "javascript:ShowEditForm();"
    lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

    Dim stscript As String = ""
    ' Glossary texts go inside single-quoted JavaScript strings. ShowEditForm and CheckDelete act
    ' only when MySelectedItem is nonzero and otherwise show the "selectitem" message.
    stscript = stscript & "function ShowNewForm() {var hiddenField = $get('" & SelectedPortalId.ClientID & "');window.radopen(""RoleEdit.aspx?PORTALID=""+hiddenField.value, ""EditDialog"");}" & vbCrLf &
"function ShowEditForm(){var hiddenField = $get('" & SelectedPortalId.ClientID & "');if (MySelectedItem!=0){window.radopen(""RoleEdit.aspx?PORTALID="" + hiddenField.value + ""&Id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf &
"function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("group").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf &
"function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
    Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "PageScripts", stscript, True)
  End Sub

  Private Sub DeleteItem(ByVal ItemId As Integer)
    ' Ids of zero or below return at once and leave the hidden field unchanged.
    If ItemId <= 0 Then Exit Sub
    ' Clearing the field keeps the next postback from repeating this delete.
    PostBackHidden.Value = ""

    ' System roles are refused with the same alert shown when DeleteRole fails.
    If GetRole(ItemId).SystemRole Then
      ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" + Glossary.GetText("errdelete") + "')", True)
      Exit Sub
    End If

    If DeleteRole(ItemId) Then
      ' If the removed row was the only one on a later page, the grid steps back a page. For
      ' example, page index 3 with one item becomes 2, so the rebind does not show an empty page.
      If grdRole.Items.Count = 1 And grdRole.CurrentPageIndex > 0 Then
        grdRole.CurrentPageIndex -= 1
      End If
      grdRole.DataBind()
      ' The selected row no longer exists, so the client selection is reset.
      ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ResetSelection", "MySelectedItem = 0;", True)
    Else
      ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" + Glossary.GetText("errdelete") + "')", True)
    End If
  End Sub

  Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdRole.ItemCreated
    If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And Not (e.Item.DataItem Is Nothing) Then
      ' The row keeps its id encoded with EncNumber, and DeleteItem decodes it with DecNumber.
      ' DataItem.Id is read late-bound.
      CType(e.Item, WebControl).Attributes.Add("onclick", "javascript:MySelectedItem = '" & DrataVia.Library.Encryption.EncNumber(CInt(e.Item.DataItem.[Id])) & "';")
      CType(e.Item, WebControl).Attributes.Add("onDblClick", "return ShowEditForm();")
    End If
  End Sub

  Protected Sub imgExport_Click(sender As Object, e As System.EventArgs) Handles lnkExport.Click
    ' Export runs only when the current page has rows.
    If grdRole.Items.Count > 0 Then
      grdRole.MasterTableView.ExportToExcel()
    End If
  End Sub

  Private Sub Page_LoadComplete(sender As Object, e As System.EventArgs) Handles Me.LoadComplete
    ' Set at LoadComplete, after event handlers, so it carries the portal picker's value from this
    ' request. ShowNewForm and ShowEditForm send it as PORTALID.
    SelectedPortalId.Value = DrataVia.Library.Encryption.EncNumber(portalpicker.CurrentPortal)
  End Sub

  Private Sub btnbuscar_Click(sender As Object, e As System.EventArgs) Handles btnbuscar.Click
    ' A new search starts again from the first page.
    grdRole.CurrentPageIndex = 0
    grdRole.DataBind()
  End Sub

  Private Sub grdRole_PageIndexChanged(ByVal source As Object, ByVal e As Telerik.Web.UI.GridPageChangedEventArgs) Handles grdRole.PageIndexChanged
    grdRole.DataBind()
  End Sub

End Class
