' Administers the SLA list: a grid of records with name, colour, order and a delay flag, plus
' links to add, edit, delete, refresh and export to Excel. Clicking a row stores its encoded id in
' the client variable MySelectedItem, and the registered script functions read that variable to
' open the edit dialog or request a delete. Delete and refresh both return through a postback that
' sets PostBackHidden, which Page_Load inspects to decide between deleting and rebinding. An SLA
' is deleted only when no step item still references it.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing

Partial Public Class EtapaSla
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs only on the first load. Columns are addressed by position, so the indices must match
    ''' the grid markup.
    ''' </summary>
    Private Sub TrataRegionalization()
        lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit", Nothing), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh", Nothing).ToLower()

        lnkExport.Text = Glossary.GetText("export", Nothing).ToLower()
        grdEtapaSla.Columns(1).HeaderText = Glossary.GetText("id", Nothing)
        grdEtapaSla.Columns(2).HeaderText = Glossary.GetText("name", Nothing)
        grdEtapaSla.Columns(3).HeaderText = MngGlossary.GetText("color")
        grdEtapaSla.Columns(4).HeaderText = MngGlossary.GetText("order")
        grdEtapaSla.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdEtapaSla.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdEtapaSla.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm", Nothing), MngGlossary.GetText("msgsla").ToLower())

    End Sub

    Private Sub InicializaScripts()
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        ' Refresh posts back through the hidden field. Any non-blank value makes Page_Load rebind
        ' the grid.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Dim ScriptStr As String

        ' Edit and Delete both demand a selected row first. The prompts and the hidden field's
        ' client id are embedded into the script text here.
        ScriptStr = "function ShowEditForm(){if (MySelectedItem!=0){window.radopen(""EtapaSlaEdit.aspx?Id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf & _
                   "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & String.Format(Glossary.GetText("msgsurem", Nothing), MngGlossary.GetText("msgsla").ToLower()) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf & _
                   "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        ' Registered on every request, postbacks included, so the functions exist whenever the
        ' page renders.
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", ScriptStr, True)
    End Sub

    Private Sub DeleteItem(ItemId As Integer)
        ' Zero means nothing was selected or the id did not decode, so nothing is deleted.
        If ItemId = 0 Then Exit Sub
        ' Every step item is scanned, and if any one points at this SLA the user is alerted and
        ' nothing is deleted.
        For Each oStep In Services.ItemProcesso.EtapaItem.List(-1, -1, False, 0, Nothing)
            If oStep.EtapaSla.Id = ItemId Then
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "Error", "alert('" & MngGlossary.GetText("usedsladelete") & "');", True)
                Exit Sub
            End If
        Next
        Try
            SLA.Delete(ItemId)
            ' When the last row on a later page is removed, the grid steps back one page (index 2
            ' becomes 1) so it does not land on an empty page.
            If (grdEtapaSla.Items.Count = 1 And grdEtapaSla.CurrentPageIndex > 0) Then
                grdEtapaSla.CurrentPageIndex -= 1
            End If
            grdEtapaSla.DataBind()
            ' Clears the client selection so Edit and Delete ask for a new row.
            ScriptManager.RegisterStartupScript(updateform, GetType(String), "ErrorMsg", "MySelectedItem=0;", True)
        Catch e2 As Objects.EtapaSla.FaltaAtraso
            ScriptManager.RegisterStartupScript(updateform, GetType(String), "ErrorMsg", "alert('" & MngGlossary.GetText("errnodelay") & "')", True)
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(updateform, GetType(String), "ErrorMsg", "alert('" & Glossary.GetText("errdelete", Nothing) & "')", True)
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The access check runs on every request, postbacks (the delete below) included.
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/EtapaSla.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        InicializaScripts()
        ' A value beginning with "DEL" is a delete request: the "DELETE" prefix is stripped and
        ' the remainder is passed to DecNumber. The field is then cleared so a later postback does
        ' not repeat the delete.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            PostBackHidden.Value = ""
        ElseIf PostBackHidden.Value.Trim <> "" Then
            grdEtapaSla.DataBind()
        End If

        Page.Title = MngGlossary.GetText("msgsla")
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Export runs only when the current page has rows.
        If grdEtapaSla.Items.Count > 0 Then
            grdEtapaSla.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub grdEtapaSla_ExcelExportCellFormatting(ByVal sender As Object, ByVal e As Telerik.Web.UI.ExportCellFormattingEventArgs) Handles grdEtapaSla.ExportCellFormatting
        Dim DateResult As DateTime
        ' Skip blank and &nbsp cells. Cells that parse as dates are rewritten in one fixed format.
        If Not String.IsNullOrEmpty(e.Cell?.Text.Trim) AndAlso Not e.Cell.Text.StartsWith("&nbsp") Then
            ' Parsing follows the server's current culture, so which texts count as dates depends
            ' on it.
            If DateTime.TryParse(e.Cell.Text, DateResult) Then
                e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
                e.Cell.Text = DateResult.ToString("yyyy-MM-dd HH:mm:ss")
            End If
        End If
    End Sub

    Private Sub grdEtapaSla_ItemDataBound(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles grdEtapaSla.ItemDataBound
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            Dim tmp As Objects.EtapaSla
            tmp = e.Item.DataItem
            ' The stored colour string is read with ColorTranslator.FromHtml, so it must be an
            ' HTML-style colour such as "#FF0000" or a named colour.
            CType(e.Item, TableRow).Cells(5).BackColor = ColorTranslator.FromHtml(tmp.Cor)


            Dim Img As System.Web.UI.WebControls.Image = CType(CType(e.Item, TableRow).Cells(0).FindControl("imgAtraso"), System.Web.UI.WebControls.Image)
            ' The delay icon shows only for SLAs that generate delay.
            Img.Visible = tmp.GeraAtraso
            Img.ToolTip = MngGlossary.GetText("defdelay")

            ' The row keeps the EncNumber form of the id, which the list script passes to the edit
            ' dialog and the delete postback.
            CType(e.Item, WebControl).Attributes.Add("onclick", "javascript:MySelectedItem = '" & EncNumber(tmp.Id) & "';")
            CType(e.Item, WebControl).Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub

End Class
