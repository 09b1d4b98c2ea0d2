' An admin page that lists log entries in a grid, with type, category and date filters, a refresh
' link, a delete dialog and an Excel export. Access is checked on every request. The first request
' localizes the text, fills the filter lists, sets both dates to today and registers the client
' scripts. Later postbacks point the grid at LogODS if it has no source yet, and rebind it when
' the hidden refresh field carries a value. Search resets the grid to page one, and export binds a
' separate print grid to the same source.
Option Strict On
Option Explicit On

Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.Logs
Imports DrataVia.Globalization

Public Class Logs
    Inherits System.Web.UI.Page

Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
'check permissions, on every request: the list is read on postbacks
Global.DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Reports/Logs.aspx")
' These run only on the first request, because MontaCombos adds list items on every call and would
' duplicate them on postback.
If Not IsPostBack Then
    'Regionalization fix for capable customers ;-)
    TrataRegionalization()
    InicializaScripts()

Else

    'Rebind upon DataSource change
    If grdLog.DataSourceID = "" Then
        grdLog.DataSourceID = "LogODS"
        grdLog.MasterTableView.DataSourceID = "LogODS"
    End If

    ' The refresh script writes to this hidden field, so a non-blank value means the client asked
    ' for fresh rows.
    If PostBackHidden.Value.Trim <> "" Then
             grdLog.DataBind()
        End If

End If

Me.Page.Title = MngGlossary.GetText("errors")
' Pressing Enter in the form triggers the search.
Form.DefaultButton = btnbuscar.UniqueID
End Sub

Private Sub TrataRegionalization()

    'Links
    lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim()
    lnkrefresh.Text = Glossary.GetText("refresh").ToLower()
    lnkExport.Text = Glossary.GetText("export").ToLower()

    'Lblfilters
    lblcategory.Text = Glossary.GetText("category")
    lbldatefrom.Text = Glossary.GetText("from")
    lbldateto.Text = Glossary.GetText("msgto")
    lbltype.Text = MngGlossary.GetText("type")

    'Button
    btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()

    'Grid
    grdLog.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
    grdLog.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundf"), MngGlossary.GetText("logmessage").ToLower())

    'Columns
    grdLog.Columns(0).HeaderText = Glossary.GetText("category")
    grdLog.Columns(1).HeaderText = MngGlossary.GetText("datetime")
    grdLog.Columns(2).HeaderText = MngGlossary.GetText("message")
    grdLog.Columns(3).HeaderText = Glossary.GetText("user")

    'Combos
    datefrom.Text = DrataVia.Library.DateTime.ToShortDate(Now)
    dateto.Text = DrataVia.Library.DateTime.ToShortDate(Now)

    ' Print Grid
    printgrid.Columns(0).HeaderText = Glossary.GetText("id")
    printgrid.Columns(1).HeaderText = Glossary.GetText("category")
    printgrid.Columns(2).HeaderText = MngGlossary.GetText("datetime")
    printgrid.Columns(3).HeaderText = MngGlossary.GetText("message")
    printgrid.Columns(4).HeaderText = Glossary.GetText("user")
    printgrid.Columns(5).HeaderText = MngGlossary.GetText("eventcode")
    printgrid.Columns(6).HeaderText = MngGlossary.GetText("eventtype")
    printgrid.Columns(7).HeaderText = MngGlossary.GetText("url")
    printgrid.Columns(8).HeaderText = MngGlossary.GetText("useraddress")
    printgrid.Columns(9).HeaderText = MngGlossary.GetText("userauthtype")

    MontaCombos()
End Sub

Private Sub MontaCombos()
    ' Values are type codes, not positions. For example, "warning" is added last but carries 2,
    ' and 0 is the select prompt.
    lsttype.Items.Add(New ListItem(Glossary.GetText("msgselect"), CStr(0)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("audit"), CStr(1)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("criticalerr"), CStr(3)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("ncriticalerr"), CStr(4)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("daerror"), CStr(6)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("generror"), CStr(7)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("performance"), CStr(5)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("tracking"), CStr(8)))
    lsttype.Items.Add(New ListItem(MngGlossary.GetText("warning"), CStr(2)))

    lstcategory.DataSource = Log.ListLogCategories("")
    lstcategory.DataBind()
    ' The prompt is inserted at index 0 after binding, so it stays first and carries an empty
    ' value.
    lstcategory.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), ""))
End Sub

Private Sub InicializaScripts()
    'Build Script Block to show Windows
    Dim pagescript As String = "function ShowDeleteForm() {window.radopen(""LogDelete.aspx"", ""EditDialog"");}" & vbCrLf &
    "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
    Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "PageScripts", pagescript, True)

    'Set Link Action
    lnkdelete.NavigateUrl = "javascript:ShowDeleteForm();"
    lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

End Sub

Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
    ' The print grid has extra columns beyond those of the main grid.
    printgrid.DataSourceID = "LogODS"
    printgrid.MasterTableView.DataSourceID = "LogODS"
    printgrid.DataBind()
    printgrid.Visible = True

    ' Export runs only when rows exist.
    If printgrid.Items.Count > 0 Then
        printgrid.MasterTableView.ExportToExcel()
    End If
End Sub

Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
    ' Returning to page 0 keeps a narrower search from leaving the grid past its last page.
    grdLog.CurrentPageIndex = 0
    grdLog.DataBind()
End Sub
End Class
