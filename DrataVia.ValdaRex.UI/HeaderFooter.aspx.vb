' Serves an admin list of header/footer items in a Telerik grid whose rows are selected, edited,
' deleted and previewed from client script. On the first request the page checks a feature
' license, localizes its labels and registers the client functions. Each row's click handler
' stores an encrypted id in MySelectedItem, which the dialog and delete functions read. Actions
' come back as postbacks carrying PostBackHidden: a "DEL" prefix triggers a delete, and any other
' non-blank value rebinds the grid. LoadComplete writes the encrypted current portal into
' SelectedPortalId, and the dialog scripts pass that value to HeaderFooterConfig.aspx.
Imports System.Web.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.PortalCore
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library
Imports SELVILOR.License
Imports DrataVia.Globalization

Public Class HeaderFooter
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' Response.Redirect ends the response here, so the setup runs only for a licensed
            ' feature.
            If Not Manager.IsFeatureLicensed("F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF") Then
                Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")
            End If
            TrataRegionalization()
            InicializaScripts()
        End If
        ' The access check runs on every request, postbacks (the delete below) included.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Pages/HeaderFooter.aspx")

        ' The value is expected to be "DELETE" followed by an encrypted id, so only that prefix is
        ' stripped before the rest is decrypted.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.Trim <> "" Then
            grdHF.DataBind()
        End If

        Me.Page.Header.Title = MngGlossary.GetText("headerfooter")
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        ' LoadComplete runs after postback events, so a portal changed in the picker during this
        ' request is the one the New and Edit dialogs receive.
        SelectedPortalId.Value = Library.Encryption.EncNumber(portalpicker.CurrentPortal)
    End Sub

    Private Sub TrataRegionalization()
        ' Formatting with "" fills the text's placeholder and Trim drops the leftover space, so a
        ' text like "Add {0}" becomes "Add".
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh")
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

        ' Traducción del Grid
        grdHF.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdHF.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdHF.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), MngGlossary.GetText("headerfooter").ToLower)
        ' The column indexes follow the order of the grid's columns in the markup: 0 is the id, 1
        ' the alias.
        grdHF.Columns(0).HeaderText = Glossary.GetText("id")
        grdHF.Columns(1).HeaderText = Glossary.GetText("msgalias")
    End Sub

    Private Sub InicializaScripts()
        ' Each link calls a client function defined in the block registered below.
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Dim js As String = ""
        ' The scripts read SelectedPortalId when clicked, not when rendered, and treat a
        ' MySelectedItem of 0 as no row selected.
        js = js & "function ShowNewForm() {var hiddenField = $get('" & SelectedPortalId.ClientID & "');window.radopen(""HeaderFooterConfig.aspx?PORTALID=""+hiddenField.value, ""EditDialog"");}" & vbCrLf
        js = js & "function ShowEditForm(){var hiddenField = $get('" & SelectedPortalId.ClientID & "');if (MySelectedItem!=0){var oWnd = window.radopen(""HeaderFooterConfig.aspx?PORTALID="" + hiddenField.value + ""&Id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf
        js = js & "function OpenPreview(){if (MySelectedURL!='') {window.open(MySelectedURL, 'PREVIEW');} else {alert('" & MngGlossary.GetText("errpagselected") & "');}}" & vbCrLf
        js = js & "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & String.Format(Glossary.GetText("msgsurem"), MngGlossary.GetText("headerfooter").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf
        js = js & "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"

        ' The functions are registered only on the first request.
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", js, True)
    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        If ItemId = 0 Then
            Return
        End If
        ' The hidden field round-trips, so clearing it keeps the next postback from repeating the
        ' delete.
        PostBackHidden.Value = ""
        If Management.HeaderFooter.Delete(ItemId) Then
            ' Items.Count still holds the rows from before the delete, so removing the only row
            ' on, say, page 3 moves back to page 2 instead of showing an empty page.
            If grdHF.Items.Count = 1 And grdHF.CurrentPageIndex > 0 Then
                grdHF.CurrentPageIndex -= 1
            End If
            grdHF.DataBind()
            ' The deleted row no longer exists, so the client selection is reset; registering
            ' through ScriptManager lets the script run after a partial update.
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
        Else
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
        End If
    End Sub

    Private Sub grdMenu_ItemCreated(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles grdHF.ItemCreated
        ' DataItem is set only while the grid binds data, so header, pager and non-bound items get
        ' no handlers.
        If TypeOf e.Item Is GridDataItem And Not e.Item.DataItem Is Nothing Then
            ' The preview URL carries the encrypted page id and an encrypted action value of 2.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';MySelectedURL = '" & Management.Settings.AppSettings.Paths.Templates() & "HeaderFooter.aspx?PAGEID=" & Encryption.EncNumber(e.Item.DataItem.PageId) & "&ACTION=" & Encryption.EncNumber(2) & "';")
            e.Item.Attributes.Add("onDblClick", "return OpenPreview();")
        End If
    End Sub

    Private Sub btnbuscar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnbuscar.Click
        ' A new search can return fewer pages than the current index, so paging restarts at the
        ' first page.
        grdHF.CurrentPageIndex = 0
        grdHF.DataBind()
    End Sub
End Class
