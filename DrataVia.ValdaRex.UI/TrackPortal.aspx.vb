' Shows how many hits a chosen portal received per date, as a grid and a date-axis line chart,
' over a date range that defaults to the current month up to today. The first request checks a
' feature license (redirecting to the access-denied page if it fails), localizes the labels and
' wires the refresh link. Data is bound only on postbacks: BindLog works out the range, queries
' AccessLogs.TrackPortal, binds the grid, and then passes the table to BindChart, which formats
' and binds the chart and rebinds the grid.
Imports Telerik.Web.UI
Imports Telerik.Web.UI.HtmlChart
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ServerControls
Imports DrataVia.WebControls
Public Class TrackPortal
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Title = String.Format(MngGlossary.GetText("trackitem"), Glossary.GetText("portal").ToLower)
        If Not IsPostBack Then
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                Response.Redirect(Management.Settings.AppSettings.Paths.Root + "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If
            TrataRegionalization()
            InicializaScripts()
        Else
            ' Data is loaded only on postback, so the first view stays empty until the user
            ' searches or refreshes.
            BindLog()
        End If
        ' This title replaces the one set at the top of the method, and SetupChart copies it into
        ' the chart title.
        Me.Page.Title = MngGlossary.GetText("trkportal")
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub
    Private Sub BindLog()
        ' With a CurrentPortal of 0, nothing is queried and nothing is bound.
        If Not portalpicker.CurrentPortal = 0 Then
            Dim datef, dateT As Date
            Dim data As DataTable
            ' An empty start field means the first day of the current month at midnight; for
            ' example, on 17 March it becomes 1 March 00:00.
            If datefrom.Text = "" Then datef = New Date(Now.Year, Now.Month, 1) Else datef = CDate(datefrom.Text)
            If dateto.Text = "" Then
                ' Adding 23 h 59 min 59 s to midnight makes the range end at 23:59:59 of that day, so
                ' the last day is included.
                dateT = New Date(Now.Year, Now.Month, Now.Day).AddHours(23).AddMinutes(59).AddSeconds(59)
            Else
                dateT = CDate(dateto.Text).AddHours(23).AddMinutes(59).AddSeconds(59)
            End If
            data = AccessLogs.TrackPortal(portalpicker.CurrentPortal, datef, dateT)

            grdLog.DataSource = data
            grdLog.DataBind()
            ' BindChart hides the grid and the chart before showing them again, so with no rows
            ' the chart stays hidden and the grid shows NoMasterRecordsText.
            If data.Rows.Count > 0 Then
                BindChart(data)
            Else
                chtAccess.Visible = False
            End If
        End If
    End Sub
    Private Sub TrataRegionalization()
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        ' The search text is formatted with an empty argument and then trimmed, so "Search {0}"
        ' becomes "Search".
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim
        grdLog.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems")
        grdLog.Columns(0).HeaderText = Glossary.GetText("msgdate")
        grdLog.Columns(1).HeaderText = MngGlossary.GetText("hits")
    End Sub
    Private Sub InicializaScripts()
        ' The refresh link posts back through the hidden field, and that postback runs BindLog.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
    End Sub
    ' Herramientas de actualización
    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid has rows.
        If grdLog.Items.Count > 0 Then
            grdLog.MasterTableView.ExportToExcel()
        End If
    End Sub
    ''' <summary>
    ''' justGrid skips plotting, but a non-empty table still makes the chart visible.
    ''' </summary>
    Private Sub BindChart(ByVal itemsList As DataTable, Optional ByVal justGrid As Boolean = False)
        grdLog.Visible = False
        chtAccess.Visible = False

        If Not itemsList Is Nothing AndAlso itemsList.Rows.Count <> 0 Then
            If Not justGrid Then PlotSingleLine(itemsList)

            grdLog.DataSource = itemsList
            grdLog.DataBind()
            grdLog.Visible = True
            chtAccess.Visible = True
        End If
    End Sub
    ' Inicializamos el chart en base al grid
    Private Sub PlotSingleLine(ByVal itemsList As DataTable)
        ' Chart con formato
        SetupChart()

        chtAccess.DataSource = itemsList

        ' Indicamos la correspondencia entre los items y los datos
        chtAccess.DataBind()
    End Sub
    Private Sub SetupChart()
        ' Configuramos el gráfico
        Dim fromDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        ' The title range comes from SelectedDate; unselected dates fall back to the first of the
        ' month and today.
        If datefrom.SelectedDate.HasValue Then fromDate = datefrom.SelectedDate.Value
        Dim toDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        If dateto.SelectedDate.HasValue Then toDate = dateto.SelectedDate.Value
        chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Page.Title, DateTime.ToShortDate(fromDate), DateTime.ToShortDate(toDate))
        ' 1) Vertical
        chtAccess.PlotArea.YAxis.TitleAppearance.Text = MngGlossary.GetText("hits")
        ' 2) Horizontal
        chtAccess.PlotArea.XAxis.Type = AxisType.Date
        ' The year part is removed from the date format so the axis labels are shorter; for
        ' example, "dd/MM/yyyy" becomes "dd/MM".
        chtAccess.PlotArea.XAxis.LabelsAppearance.DataFormatString = Glossary.GetText("dateformat").Replace("/yyyy", String.Empty).Replace("yyyy/", String.Empty)
    End Sub
    Private Sub grdLog_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdLog.ItemDataBound
        ' Only data rows are handled, so header and footer rows are skipped; LASTDATE is shown as
        ' a short date in the lbldate label.
        If e.Item.ItemType = GridItemType.Item Or e.Item.ItemType = GridItemType.AlternatingItem Then
            CType(e.Item.FindControl("lbldate"), System.Web.UI.WebControls.Label).Text = DateTime.ToShortDate(CDate(e.Item.DataItem("LASTDATE")))
        End If
    End Sub
End Class
