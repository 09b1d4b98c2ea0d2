' Page showing per-user visit counts and hits for a portal between two dates, with Excel export.
' On the first request it checks a licensed feature and redirects to the access-denied page if the
' check fails. It then localizes the labels and grid headers and wires the refresh link. Every
' postback, whether search, refresh or export, reloads the grid through BindLog before the event
' handlers run. BindLog reads the portal picker and the date boxes, fills in defaults for empty
' dates, and binds the table that AccessLogs.ListUserVisits returns. The ItemDataBound handler
' formats each row's date.
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.Management

Partial Public Class UserVisits
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Title = Management.MngGlossary.GetText("tracking")
        If Not IsPostBack Then
            ' The license check runs only when the page is not a postback.
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                Response.Redirect(Management.Settings.AppSettings.Paths.Root + "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If
            TrataRegionalization()
            InicializaScripts()
        Else
            ' Rebinding here means the export handler works on freshly queried rows.
            BindLog()
        End If
        Page.Title = MngGlossary.GetText("pagevisits")
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub BindLog()
        ' A CurrentPage of 0 leaves the grid unbound, with no query.
        If portalpicker.CurrentPage = 0 Then
            Exit Sub
        End If
        Dim fdtFrom As System.DateTime
        Dim fdtTo As System.DateTime
        If datefrom.Text = "" Then
            ' An empty start date defaults to midnight on the first day of the current month.
            fdtFrom = New System.DateTime(Now.Year, Now.Month, 1)
        Else
            ' CDate parses with the current culture and throws on text it cannot read.
            fdtFrom = CDate(datefrom.Text)
        End If
        If dateto.Text = "" Then
            ' An empty end date defaults to 23:59:59 today, so all of today's visits are included.
            fdtTo = New System.DateTime(Now.Year, Now.Month, Now.Day).AddHours(23).AddMinutes(59).AddSeconds(59)
        Else
            fdtTo = CDate(dateto.Text).AddHours(23).AddMinutes(59).AddSeconds(59)
        End If

        Dim oData As DataTable = AccessLogs.ListUserVisits(portalpicker.CurrentPage, fdtFrom, fdtTo)
        grdLog.DataSource = oData
        grdLog.DataBind()
    End Sub

    Private Sub TrataRegionalization()
        lnkrefresh.Text = Globalization.Glossary.GetText("refresh").ToLower
        lnkExport.Text = Globalization.Glossary.GetText("export").ToLower
        lbldatefrom.Text = Globalization.Glossary.GetText("from")
        lbldateto.Text = Globalization.Glossary.GetText("msgto")
        ' The search text is formatted with an empty argument and trimmed, which removes any
        ' placeholder and the spacing around it.
        btnbuscar.Text = String.Format(Globalization.Glossary.GetText("search"), "").Trim()
        grdLog.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems") '"There is no items to present"
        grdLog.Columns(0).HeaderText = Globalization.Glossary.GetText("msgdate")
        grdLog.Columns(1).HeaderText = Globalization.Glossary.GetText("user")
        grdLog.Columns(2).HeaderText = MngGlossary.GetText("hits")
    End Sub

    Private Sub InicializaScripts()
        ' The refresh link posts back through the hidden field, and that postback triggers BindLog
        ' in Page_Load.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + PostBackHidden.ClientID + "');"
    End Sub

    Protected Sub imgExport_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles lnkExport.Click
        ' Export runs only when the grid has rows.
        If grdLog.Items.Count > 0 Then
            grdLog.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub grdLog_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdLog.ItemDataBound
        ' Header, footer and other non-data rows are skipped.
        If Not (e.Item.ItemType = GridItemType.AlternatingItem Or e.Item.ItemType = GridItemType.Item) Then
            Exit Sub
        End If
        Dim lblname As Label = e.Item.FindControl("lbldate")
        ' The row template must contain a "lbldate" label, and the data must have a LASTDATE
        ' column.
        lblname.Text = DrataVia.Library.DateTime.ToShortDate(e.Item.DataItem("LASTDATE"))
    End Sub

End Class
