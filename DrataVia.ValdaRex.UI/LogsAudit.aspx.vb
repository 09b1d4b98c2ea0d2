' Shows the audit log in a filterable, paged grid with search, refresh, delete and Excel export.
' The first load only localizes the text, lists the categories and registers the client scripts.
' The grid gets its LogAuditODS data source only on a later postback, so no rows are read until
' the user searches or refreshes. The delete link opens LogAuditDelete.aspx in a dialog, and a
' non-blank hidden field on postback rebinds the grid. Export binds a separate print grid to the
' same data source.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Logs
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management


Partial Class LogsAudit
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '[Control Layer] Verifica permissao, on every request: the list is read on postbacks
        Security.User.CheckAdminItemAccess("/WFAdmin/Reports/Logs.aspx")
        If Not IsPostBack Then
            TrataRegionalization()

            InicializaScripts()
        Else
            ' Binding is deferred to the first postback; the check keeps the assignment from
            ' repeating once it is made.
            If grdLog.DataSourceID = "" Then
                grdLog.DataSourceID = "LogAuditODS"
                grdLog.MasterTableView.DataSourceID = "LogAuditODS"
            End If

            ' The refresh link and refreshGrid both call postBackHiddenField with this field's
            ' client ID; a non-blank value here forces a rebind.
            If Not PostBackHidden.Value.Trim = "" Then
                grdLog.DataBind()
            End If
        End If


        '[UI Layer]
        Page.Title = DrataVia.ValdaRex.Management.MngGlossary.GetText("logAudit")
        ' Pressing Enter in the form runs the search.
        Me.Form.DefaultButton = btnbuscar.UniqueID

    End Sub


    Private Sub TrataRegionalization()

        ' Formatting with an empty argument drops the glossary text's placeholder, and Trim
        ' removes the space left behind.
        lnkdelete.Text = String.Format(DrataVia.Globalization.Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = DrataVia.Globalization.Glossary.GetText("refresh").ToLower
        lnkExport.Text = DrataVia.Globalization.Glossary.GetText("export").ToLower

        lblcategory.Text = DrataVia.Globalization.Glossary.GetText("category")

        lbldatefrom.Text = DrataVia.Globalization.Glossary.GetText("from")
        lbldateto.Text = DrataVia.Globalization.Glossary.GetText("msgto")

        btnbuscar.Text = String.Format(DrataVia.Globalization.Glossary.GetText("search"), "").Trim
        grdLog.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdLog.MasterTableView.NoMasterRecordsText = String.Format(DrataVia.Globalization.Glossary.GetText("errnotfoundf"), DrataVia.ValdaRex.Management.MngGlossary.GetText("logmessage").ToLower)

        grdLog.Columns(0).HeaderText = DrataVia.Globalization.Glossary.GetText("category")
        grdLog.Columns(1).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("datetime")
        grdLog.Columns(2).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("message")
        grdLog.Columns(3).HeaderText = DrataVia.Globalization.Glossary.GetText("user")
        ' Only four columns are guaranteed here; the fifth header is set only when the grid has
        ' one.
        If grdLog.Columns.Count > 4 Then
            grdLog.Columns(4).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("useraddress")
        End If

        datefrom.Text = DrataVia.Library.DateTime.ToShortDate(Now)
        dateto.Text = DrataVia.Library.DateTime.ToShortDate(Now)

        ' The print grid is indexed up to column 9, so it must declare at least ten columns.
        printgrid.Columns(0).HeaderText = DrataVia.Globalization.Glossary.GetText("id")
        printgrid.Columns(1).HeaderText = DrataVia.Globalization.Glossary.GetText("category")
        printgrid.Columns(2).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("datetime")
        printgrid.Columns(3).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("message")
        printgrid.Columns(4).HeaderText = DrataVia.Globalization.Glossary.GetText("user")
        printgrid.Columns(5).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("eventcode")
        printgrid.Columns(6).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("eventtype")
        printgrid.Columns(7).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("url")
        printgrid.Columns(8).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("useraddress")
        printgrid.Columns(9).HeaderText = DrataVia.ValdaRex.Management.MngGlossary.GetText("userauthtype")
        MontaCombos()
    End Sub

    Private Sub MontaCombos()

        lstcategory.DataSource = DrataVia.Logs.LogAudit.ListLogCategories("")
        lstcategory.DataBind()
        lstcategory.Items.Insert(0, New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect"), ""))

    End Sub


    Private Sub InicializaScripts()

        ' ShowDeleteForm opens the delete page in the EditDialog window; refreshGrid posts back
        ' through the hidden field, the same path the refresh link takes.
        Dim strScript As String = "function ShowDeleteForm() {" + _
        "window.radopen(""LogAuditDelete.aspx"", ""EditDialog"");}" + vbCrLf + _
        "function refreshGrid(){postBackHiddenField('" + PostBackHidden.ClientID + "');}"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", strScript, True)
        lnkdelete.NavigateUrl = "javascript:ShowDeleteForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + PostBackHidden.ClientID + "');"

    End Sub

    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        printgrid.DataSourceID = "LogAuditODS"
        printgrid.MasterTableView.DataSourceID = "LogAuditODS"
        printgrid.DataBind()
        printgrid.Visible = True

        ' The export runs only when the bind returned rows; with none, the print grid is shown but
        ' nothing is exported.
        If printgrid.Items.Count > 0 Then
            printgrid.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
        ' Returning to the first page keeps a new filter from leaving the grid on a page past the
        ' end of its results.
        grdLog.CurrentPageIndex = 0
        grdLog.DataBind()

    End Sub
End Class
