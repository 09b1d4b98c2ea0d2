Imports DrataVia.Globalization
Imports DrataVia.Library.Encryption
Imports DrataVia.WFWorkflow.Services
Imports Telerik.Web.UI

''' <summary>
''' The priorities: listed by value, added and edited in PrioridadeEdit.aspx (whose CloseAndRebind calls refreshGrid),
''' deleted here.
''' </summary>
Partial Public Class Prioridades
    Inherits System.Web.UI.Page

    Private Sub TrataRegionalization()
        lnkadd.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim
        lnkedit.Text = String.Format(Glossary.GetText("edit", Nothing), "").Trim
        lnkdelete.Text = String.Format(Glossary.GetText("delete", Nothing), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh", Nothing).ToLower()

        ' Indexes follow the column order of the grid's markup.
        grdPrioridade.Columns(0).HeaderText = Glossary.GetText("id", Nothing)
        grdPrioridade.Columns(1).HeaderText = Glossary.GetText("name", Nothing)
        grdPrioridade.Columns(2).HeaderText = MngGlossary.GetText("wfvalue")
        grdPrioridade.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf", Nothing), MngGlossary.GetText("priority").ToLower())
    End Sub

    Private Sub InicializaScripts()
        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm('PrioridadeEdit.aspx');"
        lnkedit.NavigateUrl = "javascript:ShowEditForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

        ' MySelectedItem holds the encoded id of the row clicked, 0 when none is.
        Dim ScriptStr As String = "function ShowEditForm(){if (MySelectedItem!=0){window.radopen(""PrioridadeEdit.aspx?id="" + MySelectedItem, ""EditDialog"");}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf &
                   "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" & String.Format(Glossary.GetText("msgsuref", Nothing), MngGlossary.GetText("priority").ToLower()) & "')){postBackDelete('" & PostBackHidden.ClientID & "')};}else{alert('" & MngGlossary.GetText("selectitem") & "');}}" & vbCrLf &
                   "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", ScriptStr, True)
    End Sub

    Private Sub BindList()
        grdPrioridade.DataSource = Configuration.Prioridade.List()
        grdPrioridade.DataBind()
    End Sub

    Private Sub DeleteItem(ItemId As Integer)
        ' An id of 0 means no row was selected.
        If ItemId = 0 Then Exit Sub
        Try
            Configuration.Prioridade.Delete(ItemId)
            ' Clear the client selection so edit and delete cannot target the removed id.
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Selection", "MySelectedItem=0;", True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType, "ErrorMsg", "alert('" & Glossary.GetText("errdelete", Nothing) & "');", True)
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Prioridades.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
            BindList()
        End If
        InicializaScripts()
        ' A value starting with DEL is a delete request (DELETE and the encoded id); any other non-blank value is a
        ' refresh.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
            BindList()
        ElseIf PostBackHidden.Value.Trim <> "" Then
            BindList()
        End If
        PostBackHidden.Value = String.Empty

        Page.Title = MngGlossary.GetText("priority")
    End Sub

    Private Sub grdPrioridade_ItemDataBound(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles grdPrioridade.ItemDataBound
        If TypeOf e.Item Is GridDataItem AndAlso e.Item.DataItem IsNot Nothing Then
            Dim item As Objects.Prioridade = CType(e.Item.DataItem, Objects.Prioridade)
            ' The row keeps the encoded id, which the edit page and the delete decode.
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & EncNumber(item.Id) & "';")
            e.Item.Attributes.Add("onDblClick", "return ShowEditForm();")
        End If
    End Sub

End Class
