' Serves an admin page that lists log messages in a Telerik grid, filtered by category and a date
' range, with delete, refresh and Excel export. Page_Load checks the feature license on the first
' request and admin access on every request. On the first load it also localizes the controls and
' wires the client scripts. Client script writes commands into the PostBackHidden field and posts
' back. Page_Load then reads that field to either delete a message by id or rebind the grid.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Globalization
Imports DrataVia.Logs
Imports DrataVia.Library
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement
Imports DrataVia.ValdaRex.Management.Settings

Partial Class Messages
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The license check runs only on the first request; postbacks skip it.
            If SELVILOR.License.Manager.IsFeatureLicensed("F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF") = False Then
                Response.Redirect(AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")
            End If
        End If
        ' Admin access is checked on every request, postbacks included, against this page's path.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Reports/Messages.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
            InicializaScripts()
        End If
        ' The hidden field carries client commands. For a value such as DELETE42, DELETE is
        ' stripped to give id 42, that message is deleted and the field is cleared. Any other
        ' non-blank value just rebinds the grid.
        If PostBackHidden.Value.StartsWith("DEL") Then
            Me.DeleteItem(CType(PostBackHidden.Value.Replace("DELETE", ""), Integer))
            PostBackHidden.Value = ""
        Else
            If PostBackHidden.Value.Trim <> "" Then
                grdMessage.DataBind()
            End If
        End If

        Me.Page.Title = MngGlossary.GetText("messages")
    End Sub

    Private Sub TrataRegionalization()
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower

        lblcategory.Text = Glossary.GetText("category")
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")

        ' A prompt item with a blank value goes in at index 0, so leaving the list unselected
        ' gives an empty category.
        lstcategory.DataSource = DrataVia.Logs.Message.ListMessageCategories("")
        lstcategory.DataBind()
        lstcategory.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), ""))
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

        grdMessage.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext") 'Pager text
        grdMessage.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdMessage.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), MngGlossary.GetText("message").ToLower)
        grdMessage.Columns(0).HeaderText = Glossary.GetText("id")
        grdMessage.Columns(1).HeaderText = Glossary.GetText("category")
        grdMessage.Columns(2).HeaderText = MngGlossary.GetText("publishdate")
        grdMessage.Columns(3).HeaderText = MngGlossary.GetText("message")

        Page.Title = MngGlossary.GetText("messages")
    End Sub

    Private Sub InicializaScripts()
        ' Builds a confirm dialog; postBackDelete runs with the hidden field's client id only when
        ' the user accepts it.
        lnkdelete.NavigateUrl = "javascript:if (confirm('" & String.Format(Glossary.GetText("msgsuref"), MngGlossary.GetText("location").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
        ' Exposes refreshGrid so other client script can trigger the same refresh postback as the
        ' refresh link.
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "refreshGrid", "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}", True)
    End Sub
    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' An id of 0 returns without calling the delete.
        If ItemId = 0 Then Exit Sub
        If DrataVia.Logs.Message.DeleteMessage(ItemId) Then
            ' If the deleted row was the only one on a page after the first, step back one page so
            ' the rebind does not land on an empty page.
            If grdMessage.Items.Count = 1 And grdMessage.CurrentPageIndex > 0 Then grdMessage.CurrentPageIndex -= 1
            grdMessage.DataBind()
        Else
            ' When the delete fails, an alert is registered through the update panel so it shows
            ' after the partial postback.
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
        End If
    End Sub
    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdMessage.ItemCreated
        ' The DataItem check skips rows created without data binding, such as those rebuilt from
        ' view state on postback.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            ' Clicking a row stores its Id in the client variable MySelectedItem, and
            ' double-clicking calls ShowEditForm.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = " & e.Item.DataItem.Id & ";")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub


    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid currently shows at least one row.
        If grdMessage.Items.Count > 0 Then
            grdMessage.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
        ' A new search starts again at the first page before rebinding.
        grdMessage.CurrentPageIndex = 0
        grdMessage.DataBind()
    End Sub
End Class
