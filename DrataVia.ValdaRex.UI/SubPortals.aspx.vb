' Lists sub-portals in a Telerik grid and lets administrators add, edit, delete, refresh and
' export them. The first load checks the feature licence, localizes the labels and registers the
' client functions, while every request checks admin access. A row click stores that row's
' encrypted id in MySelectedItem, which the edit dialog and the delete confirmation read. Actions
' return through the PostBackHidden field, and Page_Load reads its value to either delete a record
' or rebind the grid.
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management

Public Class SubPortals
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    If Not IsPostBack Then
      If Not SELVILOR.License.Manager.IsFeatureLicensed("B2A67DE3-DC04-42b3-8401-FA3E0B9659A9") Then
        Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=" & "B2A67DE3-DC04-42b3-8401-FA3E0B9659A9")
      End If
      'Trata la regionalizacion
      TrataRegionalization()
      'Inicializar Scripts
      Call InicializaScripts()
    End If
    ' The access check runs on every request, postbacks (the delete below) included.
    PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/SubPortals.aspx")

    ' A value starting with DEL is a delete request: the DELETE text is removed and the rest is
    ' decrypted to the portal id. Any other non-blank value, such as a refresh, only rebinds the
    ' grid.
    If PostBackHidden.Value.StartsWith("DEL") Then
      'Borra registro
      DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))

    ElseIf (PostBackHidden.Value.Trim() <> "") Then

      grdPortal.DataBind()

    End If

    Page.Title = Glossary.GetText("subportals")

  End Sub
  Private Sub TrataRegionalization()

    ' Formatting with an empty string fills the text's placeholder with nothing, and Trim removes
    ' the leftover spaces.
    lnkadd.Text = String.Format(Glossary.GetText("add"), "").trim()
    lnkedit.Text = String.Format(Glossary.GetText("edit"), "").trim()
    lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").trim()
    lnkrefresh.Text = Glossary.GetText("refresh").ToLower()
    lnkExport.Text = Glossary.GetText("export").ToLower()

    ' Header indexes follow the column order defined in the grid markup.
    grdPortal.Columns(0).HeaderText = Glossary.GetText("id")
    grdPortal.Columns(1).HeaderText = Glossary.GetText("name")
    grdPortal.Columns(2).HeaderText = Glossary.GetText("folder")
    grdPortal.Columns(3).HeaderText = Glossary.GetText("strculture")

    grdPortal.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
    grdPortal.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
    grdPortal.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), Glossary.GetText("subportal").ToLower)

  End Sub

  Private Sub InicializaScripts()

    lnkdelete.NavigateUrl = "javascript:CheckDelete();"
    lnkadd.NavigateUrl = "javascript:ShowNewForm();"
    lnkedit.NavigateUrl = "javascript:ShowEditForm();"
    lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

    ' These functions read MySelectedItem, which row clicks set in grdPortal_ItemCreated, and they
    ' treat 0 as no selection. Localized messages are placed inside single-quoted script strings.
    Dim Script As String = "function ShowEditForm(){if (MySelectedItem!=0){window.radopen(""SubPortalEdit.aspx?Id=" & _
                              """ + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbNewLine & _
                              "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & _
                              String.Format(Glossary.GetText("msgsurem"), Glossary.GetText("portal").ToLower) & _
                              "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & _
                              "');}}" & vbNewLine & "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"

    Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", Script, True)

  End Sub

  Private Sub DeleteItem(ByVal ItemId As Integer)

    ' Clearing the field first stops a later postback from repeating the delete.
    PostBackHidden.Value = ""
    'Coge la informacion de Portales
    Dim infoPortal As ValueObjects.Portal = Management.Portal.GetInfo(ItemId)
    'Comprueba que existe
    If infoPortal.Id <> 0 Then

      ' An Id of 0 is treated as not found and does nothing. System portals are refused with the
      ' same message as a failed delete.
      If infoPortal.SystemPortal Then
        ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
      ElseIf Not Management.Portal.Delete(ItemId) Then
        ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "');", True)
      Else

        'Por el multiselect
        If grdPortal.Items.Count = 1 And grdPortal.CurrentPageIndex > 0 Then
          ' If the deleted row was the only one on a later page, move back a page. For example,
          ' page index 2 with one row becomes page 1, so the rebind doesn't show an empty page.
          grdPortal.CurrentPageIndex -= 1
        End If
        grdPortal.DataBind()
        ' Resetting the selection makes edit and delete ask for a new choice.
        ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ResetSelection", "MySelectedItem = 0;", True)

      End If

    End If


  End Sub

  Private Sub grdPortal_ItemCreated(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdPortal.ItemCreated
    ' Rows created without a data item are skipped, since the encrypted id comes from the bound
    ' record.
    If TypeOf (e.Item) Is Telerik.Web.UI.GridDataItem And e.Item.DataItem IsNot Nothing Then
      e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';")
      e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
    End If
  End Sub

  Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
    ' Export runs only when the grid currently shows rows.
    If grdPortal.Items.Count > 0 Then
      grdPortal.MasterTableView.ExportToExcel()
    End If
  End Sub
End Class
