' Serves an admin page that lists areas in a grid, with add, edit, delete, refresh, search and
' Excel export actions. On the first request it checks a license feature and admin access,
' localizes the labels and registers the client script. Postbacks only recheck access. The client
' script stores the encrypted id of the clicked row in MySelectedItem and sends commands through
' the PostBackHidden field, which Page_Load reads on each request to either delete an item or
' rebind the grid. After load, the picker's current portal is written encrypted into
' SelectedPortalId so that the dialogs open for that portal.
Imports System.Web.Services
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Objects
Imports DrataVia.WebControls
Imports DrataVia.Providers
Imports DrataVia.BaseProviders
Imports DrataVia.DataMapper.SQL
Imports DrataVia.Logs.Management.Enums
Imports DrataVia.Menu
Imports DrataVia.Api
Imports DrataVia.DataAccess

Public Class Areas
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            'Verifică dacă în licența portalului este activat acest modul
            If Not SELVILOR.License.Manager.IsFeatureLicensed("F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF") Then
                ' Response.Redirect ends the response, so an unlicensed request goes no further.
                Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=F78CAF5A-2369-4a20-9E4A-F5B749B2EDFF")
            End If
            ' The access check runs here on the first request and in the Else branch on postbacks.
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Areas.aspx")

            TrataRegionalization()
            InicializaScripts()
        Else
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Areas.aspx")
        End If

        ' A value starting with "DEL" is a delete request: "DELETE" is stripped and the rest is
        ' decrypted to the area id. Any other non-blank value, such as the one the refresh link
        ' posts, only rebinds the grid.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        Else
            If PostBackHidden.Value.Trim <> "" Then
                Me.grdArea.DataBind()
            End If
        End If
        'We set up page's title
        Page.Header.Title = Glossary.GetText("areas")
        'We set up active defoult button for the form
        Form.DefaultButton = Me.btnbuscar.UniqueID
    End Sub

    Private Sub TrataRegionalization()
        ' Formatting with an empty argument fills the glossary text's placeholder, and Trim
        ' removes the surrounding spaces.
        Me.lnkadd.Text = String.Format(Glossary.GetText("add"), "").Trim
        Me.lnkedit.Text = String.Format(Glossary.GetText("edit"), "").Trim
        Me.lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        Me.lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        Me.lnkExport.Text = Glossary.GetText("export").ToLower
        Me.btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim
        '****************************** TRADUCERI GRID *******************************
        Me.grdArea.Columns(0).HeaderText = Glossary.GetText("id")
        Me.grdArea.Columns(1).HeaderText = Glossary.GetText("title")
        Me.grdArea.Columns(2).HeaderText = Glossary.GetText("folder")
        Me.grdArea.Columns(3).HeaderText = Glossary.GetText("template")

        Me.grdArea.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        Me.grdArea.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        ' The empty-grid message is built from the "errnotfoundf" pattern with the lowercased word
        ' for area.
        Me.grdArea.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), Glossary.GetText("area").ToLower)
    End Sub

    Private Sub InicializaScripts()
        Me.lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        Me.lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        Me.lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        ' Refresh posts back through the hidden field, so Page_Load sees a non-blank value and
        ' rebinds the grid.
        Me.lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & Me.PostBackHidden.ClientID & "');"

        ' Adds the script block
        Dim scriptBlock As String = ""
        ' The functions embed server-side ClientIDs. MySelectedItem holds the encrypted id set by
        ' a row click, and 0 means no row is selected.
        scriptBlock += "function ShowNewForm() {" & _
        "var hiddenField = $get('" & Me.SelectedPortalId.ClientID & "');" & _
        "window.radopen(""AreaEdit.aspx?PORTALID=""+hiddenField.value, ""EditDialog"");" & _
        "}" & vbCrLf
        scriptBlock += "function ShowEditForm(){" & _
            "var hiddenField = $get('" & Me.SelectedPortalId.ClientID & "');" & _
            "if (MySelectedItem!=0){" & _
            "window.radopen(""AreaEdit.aspx?PORTALID=""" & " + hiddenField.value + ""&Id="" + MySelectedItem, ""EditDialog"");}" & _
            "else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf
        ' After confirmation, the delete posts back through the hidden field, and Page_Load routes
        ' that value to DeleteItem.
        scriptBlock += "function CheckDelete(){" & _
            "if (MySelectedItem!=0){" & _
             "if (confirm('" & String.Format(Glossary.GetText("msgsuref"), Glossary.GetText("area").ToLower) & "')){postBackDelete('" & Me.PostBackHidden.ClientID & "')};" & _
            "}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf
        scriptBlock += "function refreshGrid(){postBackHiddenField('" & Me.PostBackHidden.ClientID & "');}"
        Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "PageScripts", scriptBlock, True)
    End Sub

    ''' <summary>
    ''' An id of 0 is ignored. The hidden field is cleared first so the next postback is not read as
    ''' the same delete again.
    ''' </summary>
    Private Sub DeleteItem(ItemId As Integer)
        If ItemId <> 0 Then
            Me.PostBackHidden.Value = ""

            ' verificam daca aceasta arie nu a fost definita ca sistem 
            Dim existingItem As ValueObjects.Area = Management.Area.GetInfo(ItemId)
            ' System areas are refused with the same error alert as a failed delete.
            If existingItem.SystemArea Then
                ' arie de sistem - nu poate fi stearsa
                ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            Else
                If Area.Delete(ItemId) Then
                    ' If the deleted row was the only one on a later page, the grid steps back a
                    ' page. For example, one row on page index 2 leaves index 1 shown.
                    If Me.grdArea.Items.Count = 1 And Me.grdArea.CurrentPageIndex > 0 Then Me.grdArea.CurrentPageIndex -= 1
                    Me.grdArea.DataBind()
                    ' Resetting the selection makes Edit and Delete require a new row click.
                    ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType, "ResetSelection", "MySelectedItem = 0;", True)
                Else
                    ScriptManager.RegisterStartupScript(Me.updateform, Me.updateform.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
                End If

            End If
        End If
    End Sub

    Private Sub grdLocation_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdArea.ItemCreated
        ' DataItem is set only while the grid binds, so the handlers go on rows created during
        ' binding. The id is encrypted with the scheme that Page_Load decrypts.
        If TypeOf (e.Item) Is Telerik.Web.UI.GridDataItem And e.Item.DataItem IsNot Nothing Then
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(e.Item.DataItem.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub
    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid currently has rows.
        If Me.grdArea.Items.Count > 0 Then
            Me.grdArea.MasterTableView.ExportToExcel()
        End If
    End Sub
    Private Sub Page_LoadComplete(sender As Object, e As System.EventArgs) Handles Me.LoadComplete
        ' LoadComplete follows the postback events, so the value reflects any portal chosen in
        ' this request.
        Me.SelectedPortalId.Value = Encryption.EncNumber(Me.portalpicker.CurrentPortal)
    End Sub

    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click

        '(3) rebinding de data pentru grid

        Me.grdArea.CurrentPageIndex = 0
        Me.grdArea.DataBind()

    End Sub

End Class
