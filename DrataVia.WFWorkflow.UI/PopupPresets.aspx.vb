' Lists the popup configurations in a Telerik grid and lets an admin add, edit, delete, refresh
' and export them to Excel. Row clicks store an encrypted ConfigId in the client variable
' MySelectedItem, which the registered edit and delete scripts read; editing opens
' PopupPreset.aspx in a dialog. Delete and refresh requests come back as postbacks that write into
' PostBackHidden. Page_Load reads that field and either deletes and rebinds or only rebinds.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports Telerik.Web.UI
Imports System.Linq
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Library
Imports DrataVia.ServerControls

Partial Public Class PopupPresets
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/PopupPresets.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
            BindList()
        End If
        InicializaScripts()
        ' A delete request also carries the encrypted id, which DecNumber turns back into a
        ' number. Clearing the field afterwards stops a later postback from repeating the delete.
        ' Any other non-blank value only triggers a rebind.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            PostBackHidden.Value = ""
        ElseIf PostBackHidden.Value.Trim <> "" Then
            'Executa apenas Rebind
            BindList()
        End If
        Page.Title = MngGlossary.GetText("popupcfgs")

    End Sub

    Private Sub TrataRegionalization()
        lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        grdPopUps.Columns(1).HeaderText = Glossary.GetText("id")
        grdPopUps.Columns(2).HeaderText = Glossary.GetText("name")
        grdPopUps.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdPopUps.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdPopUps.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), MngGlossary.GetText("popupcfg").ToLower)
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included, because client script blocks and link URLs are
    ''' only emitted for the request that registers them.
    ''' </summary>
    Private Sub InicializaScripts()
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        Dim str As String

        ' Both functions treat MySelectedItem = 0 as "nothing selected" and show an alert instead
        ' of acting.
        str = "function ShowEditForm(){if (MySelectedItem!=0){window.radopen(""PopupPreset.aspx?Id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbNewLine
        str &= "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & String.Format(DrataVia.Globalization.Glossary.GetText("msgsuref"), MngGlossary.GetText("popupcfg").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbNewLine
        str &= "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", str, True)
    End Sub

    Private Sub BindList()
        ' Reloads the full list sorted by ascending ConfigId. Paging is left to the grid.
        grdPopUps.DataSource = (From item In Configuration.AreaDeTrabalho.PopUpConfig.List()
                                Select item
                                Order By item.ConfigId)
        grdPopUps.DataBind()
    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' An id of 0 means nothing was decoded or selected, so nothing is deleted.
        If ItemId <> 0 Then
            Try
                Configuration.AreaDeTrabalho.PopUpConfig.DeleteInfo(configId:=ItemId, configAlias:="")
                ' If the removed row was the only one on a page past the first, the grid steps
                ' back a page. For example, index 2 becomes 1, so the rebind does not show an
                ' empty page.
                If (grdPopUps.Items.Count = 1 And grdPopUps.CurrentPageIndex > 0) Then grdPopUps.CurrentPageIndex -= 1

                BindList()
                ' Resets the client selection so a following edit or delete cannot target the
                ' removed row.
                ScriptManager.RegisterStartupScript(updateform, GetType(String), "ErrorMsg", "MySelectedItem=0;", True)

            Catch ex As Exception
                ' Any failure in the delete, rebind or paging step ends here and shows one generic
                ' localized alert.
                ScriptManager.RegisterStartupScript(updateform, GetType(String), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            End Try
        End If

    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click
        ' Items.Count covers only the rows shown on the current page, so an empty grid produces no
        ' export.
        If (grdPopUps.Items.Count > 0) Then grdPopUps.MasterTableView.ExportToExcel()
    End Sub

    Private Sub grdPopups_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdPopUps.ExportCellFormatting
        Dim currentData As Date
        ' Blank cells and the "&nbsp" placeholder of empty cells are skipped. Only text that
        ' parses as a date is rewritten, into one fixed layout for Excel.
        If Not String.IsNullOrEmpty(e.Cell?.Text.Trim) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso Date.TryParse(e.Cell.Text, currentData) Then
            ' The style marks the cell for Excel as a date-time value rather than plain text.
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = currentData.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    Private Sub grdPopUps_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdPopUps.ItemDataBound
        ' Header, footer and pager items are skipped. Only data rows bound to an ItemPageConfig
        ' are filled.
        If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then
            Dim Item As ItemPageConfig = CType(e.Item.DataItem, DrataVia.WFWorkflow.Objects.AreadeTrabalho.ItemPageConfig)
            Dim img As Image = CType(CType(e.Item, TableRow).Cells.Item(0).FindControl("imgDefault"), Image)
            ' The default marker icon shows only for the configuration flagged IsDefault.
            img.Visible = Item.IsDefault
            img.ToolTip = MngGlossary.GetText("defconfig")

            CType(CType(e.Item, TableRow).Cells.Item(0).FindControl("lblConfigId"), Label).Text = Item.ConfigId.ToString
            CType(CType(e.Item, TableRow).Cells.Item(0).FindControl("lblConfigAlias"), Label).Text = Item.ConfigAlias
            ' The id is stored encrypted, matching the DecNumber call used when the delete posts
            ' back.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" + DrataVia.Library.Encryption.EncNumber(Item.ConfigId) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")

        End If
    End Sub
End Class
