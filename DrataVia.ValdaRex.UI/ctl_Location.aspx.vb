' Lists locations in a Telerik grid, with add, edit, delete, refresh and Excel export links driven
' by client script. Clicking a row stores that row's encrypted id in the client variable
' MySelectedItem. Edit opens LocationEdit.aspx in a dialog with that id. Delete, after a confirm,
' posts back through the hidden field, and Page_Load decrypts the id and calls DeleteItem. Any
' other non-blank hidden-field value just rebinds the grid.
Imports System.Web.UI

Partial Public Class Location
    Inherits Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The access check runs on every request, postbacks (the delete below) included. The
        ' glossary texts and client scripts are set up on the first request only.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Locations.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
            InicializaScripts()
        End If

        ' A value starting with "DEL" is a delete request. The "DELETE" prefix is stripped and the
        ' rest is decrypted into the item id.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.Trim <> "" Then
            grdLocation.DataBind()
        End If

        Page.Title = Management.MngGlossary.GetText("locations")
    End Sub

    ''' <summary>
    ''' Traz o glossario para os controles.
    ''' </summary>
    Private Sub TrataRegionalization()
        ' The glossary texts are formatted with an empty argument and trimmed, so any placeholder
        ' leaves no stray spaces around the verb.
        lnkadd.Text = String.Format(Globalization.Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(Globalization.Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(Globalization.Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Globalization.Glossary.GetText("refresh").ToLower
        lnkExport.Text = Globalization.Glossary.GetText("export").ToLower
        grdLocation.Columns(0).HeaderText = Globalization.Glossary.GetText("id")
        grdLocation.Columns(1).HeaderText = Globalization.Glossary.GetText("name")
        grdLocation.Columns(2).HeaderText = Globalization.Glossary.GetText("timezone")
        grdLocation.PagerStyle.PagerTextFormat = Management.MngGlossary.GetText("pagertext")
        grdLocation.SortingSettings.SortToolTip = Management.MngGlossary.GetText("clicksort")
        grdLocation.MasterTableView.NoMasterRecordsText = String.Format(Globalization.Glossary.GetText("errnotfoundf"), Management.MngGlossary.GetText("location").ToLower)
    End Sub

    ''' <summary>
    ''' Inclui os scripts que dependem do glossário
    ''' </summary>
    Private Sub InicializaScripts()
        ' These links call the client functions defined in the script block registered below.
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        ' ShowEditForm and CheckDelete act only when MySelectedItem is non-zero and otherwise
        ' alert. The glossary texts are inserted into the script as it is built, on the first
        ' request only.
        Dim jscript As String = "function ShowEditForm(){" & _
                                "if (MySelectedItem!=0){" & _
                                "window.radopen(""LocationEdit.aspx?Id="" + MySelectedItem, ""EditDialog"");" & _
                                "}else{" & _
                                "alert('" & Management.MngGlossary.GetText("selectitem") & "');}}" & _
                                vbCrLf & _
                                "function CheckDelete(){" & _
                                "if (MySelectedItem!=0){" & _
                                "if (confirm('" & String.Format(Globalization.Glossary.GetText("msgsuref"), Management.MngGlossary.GetText("location").ToLower) & "')){" & _
                                "postBackDelete('" & PostBackHidden.ClientID & "')" & _
                                "};" & _
                                "}else{" & _
                                "alert('" & Management.MngGlossary.GetText("selectitem") & "');}}" & _
                                vbCrLf & _
                                "function refreshGrid(){" & _
                                "postBackHiddenField('" & PostBackHidden.ClientID & "');" & _
                                "}"

        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", jscript, True)
    End Sub

    ''' <summary>
    ''' Deleta o item no Banco de Dados.
    ''' </summary>
    ''' <param name="ItemId">Identificação do item a ser deletado</param>
    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' An id of 0 is ignored, and the hidden field keeps its value.
        If ItemId = 0 Then Exit Sub

        ' Cleared so that a later postback does not repeat the delete.
        PostBackHidden.Value = ""
        If AccessManagement.LocationManager.DeleteLocation(ItemId) Then
            ' When the only row on a later page is deleted, the grid steps back one page. For
            ' example, page index 2 holding one item moves to index 1 before rebinding.
            If grdLocation.Items.Count = 1 And grdLocation.CurrentPageIndex > 0 Then
                grdLocation.CurrentPageIndex -= 1
            End If
            grdLocation.DataBind()
            ' Resets the client selection so edit and delete cannot target the removed id. The
            ' script is registered through ScriptManager against updateform.
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
        Else
            ScriptManager.RegisterStartupScript(updateform, updateform.GetType, "ErrorMsg", "alert('" & Management.MngGlossary.GetText("errdellocation") & "')", True)
        End If
    End Sub

    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdLocation.ItemCreated
        ' Only data rows with a bound item get handlers. The id is encrypted here in the same form
        ' that Page_Load decrypts for delete.
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And e.Item.DataItem IsNot Nothing Then
            'Render client script code on each bound row
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Library.Encryption.EncNumber(CInt(e.Item.DataItem.Id)) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click
        ' Items holds the rows on the current grid page. When it is empty, nothing is exported.
        If grdLocation.Items.Count > 0 Then
            grdLocation.MasterTableView.ExportToExcel()
        End If
    End Sub
End Class
