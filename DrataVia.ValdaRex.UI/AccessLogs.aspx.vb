' Shows per-area hit counts for a date range as a Telerik grid and chart, after a first-load check
' that a licensed feature is enabled. The first request only localizes labels and wires the
' refresh link. Every postback runs BindData from Page_Load, which reads the two date pickers,
' queries AccessLogs.ListAreas, binds the grid and passes any rows to BindChart. BindChart rebinds
' the grid, titles and binds the chart, and calls AdjustLabels to tilt the axis labels by row
' count.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports System.Data
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.PortalCore.Security
Imports DrataVia.ValdaRex.Management.Settings
Imports DateTime = System.DateTime

Public Class Areas1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Localized report name, set on every load so BindChart can prefix the chart title with it.
    ''' </summary>
    Private chartTitle As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        chartTitle = MngGlossary.GetText("arealogs")
        Title = chartTitle

        ' Load runs before control click handlers, so binding on each postback means the search
        ' button, refresh link and export all work on a freshly bound grid.
        If Not IsPostBack Then
            ' -------------------------------------------------------------------------------
            ' Seguridad: Chequea acceso a funcionalidad
            ' -------------------------------------------------------------------------------
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                ' Redirect ends the response by default, so an unlicensed user never reaches the
                ' localization below.
                Response.Redirect(AppSettings.Paths.Root + "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If

            TrataRegionalization()
            InicializaScripts()
        Else
            BindData()
        End If

        ' Replaces the title assigned above with a different glossary entry, so this is the title
        ' the page shows.
        Page.Title = MngGlossary.GetText("accareas")
        ' Pressing Enter in the form submits the search.
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub BindData()

        Dim dttFrom As DateTime
        Dim dttTo As DateTime

        If datefrom.Text = "" Then
            ' An empty start defaults to the 1st of the current month at midnight, so on the 17th
            ' the range starts on the 1st at 00:00.
            dttFrom = New DateTime(Now.Year, Now.Month, 1)
        Else
            ' CDate parses with the current culture and throws on unparsable text, which nothing
            ' in this method catches.
            dttFrom = CDate(datefrom.Text)
        End If

        ' The end date is pushed to 23:59:59 of that day, so entries from the chosen day are
        ' included.
        If dateto.Text = "" Then
            dttTo = New DateTime(Now.Year, Now.Month, Now.Day)
            dttTo = dttTo.AddHours(23)
            dttTo = dttTo.AddMinutes(59)
            dttTo = dttTo.AddSeconds(59)
        Else
            ' For example, a picked day read as 00:00 becomes that same day at 23:59:59.
            dttTo = CDate(dateto.Text)
            dttTo = dttTo.AddHours(23)
            dttTo = dttTo.AddMinutes(59)
            dttTo = dttTo.AddSeconds(59)
        End If

        Dim dt As DataTable = AccessLogs.ListAreas(dttFrom, dttTo)

        grdAccess.DataSource = dt
        grdAccess.DataBind()

        ' Makes the chart visible only when rows came back; BindChart then rebinds the grid and
        ' sets the final visibility.
        If dt.Rows.Count > 0 Then
            chtAccess.Visible = True
            BindChart(dt)
        Else
            chtAccess.Visible = False
        End If
    End Sub

    Private Sub TrataRegionalization()
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower()
        lnkExport.Text = Glossary.GetText("export").ToLower()
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()
        grdAccess.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems").ToLower()
        grdAccess.Columns(0).HeaderText = Glossary.GetText("area")
        grdAccess.Columns(1).HeaderText = MngGlossary.GetText("hits")
    End Sub

    Private Sub InicializaScripts()
        ' The link posts back through a client function and the hidden field, so a refresh takes
        ' the postback path that calls BindData.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click
        ' Export is skipped when the grid has no rows.
        If grdAccess.Items.Count > 0 Then
            grdAccess.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub BindChart(ByVal itemsList As DataTable, Optional ByVal justGrid As Boolean = False)

        ' Starts in the no-items state and switches to the grid and chart only when rows exist.
        grdAccess.Visible = False
        chtAccess.Visible = False
        lblNoItems.Visible = True

        If Not itemsList Is Nothing AndAlso itemsList.Rows.Count <> 0 Then

            grdAccess.DataSource = itemsList
            grdAccess.DataBind()

            ' When justGrid is true, the chart title and data are not bound, but the chart is
            ' still marked visible below.
            If Not justGrid Then
                ' The title falls back to today at 00:00, unlike the query's 23:59:59 end; only the
                ' short date is shown.
                Dim itemFrom As DateTime = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
                If datefrom.SelectedDate.HasValue Then itemFrom = datefrom.SelectedDate.Value

                Dim itemTo As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                If dateto.SelectedDate.HasValue Then itemTo = dateto.SelectedDate.Value

                chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", chartTitle, Library.DateTime.ToShortDate(itemFrom), Library.DateTime.ToShortDate(itemTo))

                AdjustLabels(itemsList)

                chtAccess.DataSource = itemsList
                chtAccess.DataBind()
            End If

            grdAccess.Visible = True
            chtAccess.Visible = True
            lblNoItems.Visible = False
        End If

    End Sub

    Private Sub AdjustLabels(ByVal itemsList As DataTable)
        ' Thresholds are row counts: over 4 tilts the labels 45 degrees and over 15 turns them to
        ' 90. For example, 20 rows pass both tests and end at 90. At 4 or fewer rows the angle is
        ' left unchanged.
        Dim maxAcceptable = 4, maxRecommended = 15, itemsCount = itemsList.Rows.Count
        If itemsCount > maxAcceptable Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If
        If itemsCount > maxRecommended Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 90
        End If
    End Sub
End Class
