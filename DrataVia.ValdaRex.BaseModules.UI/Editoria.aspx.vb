' Serves an admin page that lists editoria records in a grid, with add and edit in a popup window
' and delete, refresh and Excel export from links. Client script keeps the encrypted id of the
' last clicked row in MySelectedItem. Delete and refresh post back through PostBackHidden, and
' Page_Load reads its value to choose between deleting and rebinding. On the first request the
' page sets the texts and link targets, and the grid is bound later in Page_LoadComplete.
Imports System.Web.UI

Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.Management
Imports SELVILOR.License
Imports MngGlossary = DrataVia.ValdaRex.BaseModules.Management.MngGlossary

Public Class Editoria
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' An unlicensed feature sends the request to AccessDenied.htm under the configured root
        ' path; Response.Redirect with one argument also ends the response.
        If Not Manager.IsFeatureLicensed("48B88648-9379-4986-BFBC-313AE5334C12") Then
            Response.Redirect(Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Modules/CentralNoticias/Editoria.aspx")
        ' Three cases: the first request sets up the page; a hidden value with the delete prefix
        ' deletes one row; any other postback, such as a refresh or the popup closing, only
        ' rebinds the grid.
        If Not IsPostBack Then
            TrataRegionalization()
            DefinirBotoes()
        ElseIf PostBackHidden.Value.StartsWith("DEL") Then
            ' postBackDelete sends 'DELETE' plus the encrypted id, so removing the prefix leaves
            ' the token that DecNumber turns back into the integer id. Clearing the field stops a
            ' later postback from running the same delete again.
            DeleteItem(Library.Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            PostBackHidden.Value = String.Empty
        Else
            BindList()
        End If
        ' Title and client script are set again on every request, postbacks included, because
        ' registered script blocks are not kept between requests.
        Page.Title = MngGlossary.GetText("editoria")
        InicializaScripts()


    End Sub

    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LoadComplete

        ' On postbacks, Page_Load has already bound the grid or deleted a row, so only the first
        ' request binds here.
        If Not IsPostBack Then BindList()

    End Sub


    Private Sub TrataRegionalization()
        ' Formatting with an empty argument fills any {0} placeholder in the glossary text, and
        ' Trim removes the space left behind; "add {0}" becomes "add".
        lnkadd.Text = String.Format(DrataVia.Globalization.Glossary.GetText("add"), "").Trim
        lnkedit.Text = String.Format(DrataVia.Globalization.Glossary.GetText("edit"), "").Trim
        lnkdelete.Text = String.Format(DrataVia.Globalization.Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = DrataVia.Globalization.Glossary.GetText("refresh").ToLower
        lnkExport.Text = DrataVia.Globalization.Glossary.GetText("export").ToLower

        ' Columns are taken by position, so these headers depend on the column order in the grid
        ' markup.
        gridEditoria.Columns(0).HeaderText = MngGlossary.GetText("id")
        gridEditoria.Columns(1).HeaderText = MngGlossary.GetText("editoria")

        gridEditoria.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        gridEditoria.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")

        gridEditoria.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("nenhumitem")
    End Sub

    Private Sub InicializaScripts()

        Dim myScript = "var MySelectedItem = '';"
        myScript &= vbNewLine & "    function ShowNewForm() {"
        myScript &= vbNewLine & "         var oWindow = window.radopen(""EditoriaEdit.aspx"", ""EditDialog"");"
        myScript &= vbNewLine & "    }"
        myScript &= vbNewLine & "    function ShowEditForm(){"
        myScript &= vbNewLine & "      if (MySelectedItem != ''){"
        myScript &= vbNewLine & "        var oWindow = window.radopen(""EditoriaEdit.aspx?Id="" + MySelectedItem, ""EditDialog"");"
        myScript &= vbNewLine & "    } else { alert('" & MngGlossary.GetText("selectitem") & "') }};"
        myScript &= vbNewLine & "    function postBackDelete(hiddenFieldID) {"
        myScript &= vbNewLine & "        var hiddenField = $get(hiddenFieldID);"
        myScript &= vbNewLine & "        if (hiddenField) {"
        ' The 'DELETE' prefix is what Page_Load checks to tell a delete apart from a refresh.
        myScript &= vbNewLine & "            hiddenField.value = 'DELETE' + MySelectedItem ;"
        myScript &= vbNewLine & "            __doPostBack(hiddenFieldID,'');"
        myScript &= vbNewLine & "            MySelectedItem ='';"
        myScript &= vbNewLine & "        }"
        myScript &= vbNewLine & "    }"
        myScript &= vbNewLine & "    function postBackHiddenField(hiddenFieldID) {"
        myScript &= vbNewLine & "        var hiddenField = $get(hiddenFieldID);"
        myScript &= vbNewLine & "        if (hiddenField) {"
        ' A timestamp gives the field a new value each time and never starts with "DEL", so
        ' Page_Load only rebinds.
        myScript &= vbNewLine & "            hiddenField.value = (new Date()).getTime();"
        myScript &= vbNewLine & "            __doPostBack(hiddenFieldID,'');"
        myScript &= vbNewLine & "        }"
        myScript &= vbNewLine & "    }"
        myScript &= vbNewLine & "    function refreshGrid(){"
        myScript &= vbNewLine & "        postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        ' Registration uses the page type and the "myScripts" key; a second registration with the
        ' same key is ignored.
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "myScripts", myScript, True)
    End Sub

    Private Sub DefinirBotoes()
        Dim myReturn As String = "javascript: valor='';postBackHiddenField('" & PostBackHidden.ClientID & "');"


        ' Deleting needs a selected row and a confirm dialog, whose message is filled with the
        ' lowercased item name.
        Dim myDeleteJS = "javascript: if (MySelectedItem != ''){ if (confirm('" & String.Format(DrataVia.Globalization.Glossary.GetText("msgsuref"), MngGlossary.GetText("editoria").ToLower) & "')){postBackDelete('" & PostBackHidden.ClientID & "')}}else{alert('" & MngGlossary.GetText("selectitem") & "')};"
        lnkdelete.NavigateUrl = myDeleteJS

        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = myReturn

    End Sub

    Private Sub DeleteItem(ItemId As Integer)
        If ItemId = 0 Then Exit Sub
        PostBackHidden.Value = ""
        If DrataVia.ValdaRex.BaseModules.Management.Editoria.Delete(ItemId) Then
            ' Items.Count counts rows on the current page only, so removing the last row of a
            ' later page moves back one page to avoid showing an empty page.
            If gridEditoria.Items.Count = 1 And gridEditoria.CurrentPageIndex > 0 Then gridEditoria.CurrentPageIndex -= 1
            BindList()

            ' Clearing the selection stops the deleted id from being edited or deleted again; in
            ' JavaScript 0 != '' is false, so 0 counts as nothing selected.
            ScriptManager.RegisterStartupScript(Me.pnlContent, Me.pnlContent.GetType(), "ResetSelection", "MySelectedItem = 0;", True)
        Else
            ScriptManager.RegisterStartupScript(Me.pnlContent, Me.pnlContent.GetType(), "ErrorMsg", "alert('" & Globalization.Glossary.GetText("errdelete") & "')", True)
        End If
    End Sub

    Private Sub BindList()

        gridEditoria.DataSource = DrataVia.ValdaRex.BaseModules.Management.Editoria.List()
        gridEditoria.DataBind()

    End Sub
    Private Sub grdEditoria_ItemCreated(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles gridEditoria.ItemCreated
        ' DataItem is set only while data binding, so click handlers are added only to rows built
        ' from data.
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And Not e.Item.DataItem Is Nothing Then
            ' The id is encrypted so the page holds no plain record id; Page_Load turns it back
            ' with DecNumber.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Library.Encryption.EncNumber(e.Item.DataItem.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub
    Private Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click
        ' Export runs only when the current page has at least one row.
        If gridEditoria.Items.Count > 0 Then
            gridEditoria.MasterTableView.ExportToExcel()
        End If
    End Sub
End Class
