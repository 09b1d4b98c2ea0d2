' Shows how often the area chosen in the portal picker was accessed over a date range, as a grid
' of dates and hit counts with a chart drawn from the same rows. The first request checks the
' feature license and redirects to the access-denied page when it is missing, then fills localized
' labels and wires the refresh link. Later postbacks rebuild the data through BindLog, which hands
' non-empty results to BindChart and so to PlotSingleLine and SetupChart. The date pickers feed
' both the query range and the chart title.
Imports System.Web.UI.WebControls
Imports DrataVia.Library.DateTime
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.Globalization

Public Class TrackArea
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Me.Title = String.Format(Management.MngGlossary.GetText("trackitem"), Glossary.GetText("area").ToLower)
        If Not IsPostBack Then

            ' The license check runs only on the first, non-postback request.
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                Response.Redirect(AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If
            TrataRegionalization()

            InicializaScripts()
        Else
            ' Every postback, such as the refresh link or the search button, reloads the log, so
            ' the first request shows no data.
            BindLog()
        End If
        ' Set on every request after the formatted title above, so this is the title the page
        ' keeps and the one SetupChart puts into the chart title.
        Page.Title = DrataVia.ValdaRex.Management.MngGlossary.GetText("trkarea")
        Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub BindLog()
        ' Nothing is bound while no area is selected.
        If (portalpicker.CurrentArea <> Nothing) Then

            Dim datefrom, dateto As Date
            ' An empty start date means the first day of the current month, e.g. any day in March
            ' starts the range on March 1 at midnight.
            If (Me.datefrom.Text = "") Then
                datefrom = New Date(Now.Year, Now.Month, 1)
            Else
                ' CType parses the picker text with the current culture, and text that is not a
                ' date throws here.
                datefrom = CType(Me.datefrom.Text, Date)
            End If


            If (Me.dateto.Text = "") Then
                ' The end date is moved to 23:59:59 so visits made during that day fall inside the
                ' range.
                dateto = New Date(Now.Year, Now.Month, Now.Day).AddHours(23).AddMinutes(59).AddSeconds(59)
            Else
                dateto = CType(Me.dateto.Text, Date).AddHours(23).AddMinutes(59).AddSeconds(59)
            End If

            Dim itemsList As DataTable = DrataVia.ValdaRex.Management.AccessLogs.TrackArea(portalpicker.CurrentArea, datefrom, dateto)

            grdLog.DataSource = itemsList
            grdLog.DataBind()

            ' An empty result hides only the chart, so the bound grid still shows its no-items
            ' text.
            If itemsList.Rows.Count > 0 Then
                BindChart(itemsList)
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
        ' Formatting with an empty argument and trimming drops the placeholder from the glossary
        ' text.
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()

        grdLog.MasterTableView.NoMasterRecordsText = Management.MngGlossary.GetText("errnoitems")
        grdLog.Columns(0).HeaderText = Glossary.GetText("msgdate")
        grdLog.Columns(1).HeaderText = Management.MngGlossary.GetText("hits")
    End Sub

    Private Sub InicializaScripts()
        ' The link posts back from the client through postBackHiddenField with the hidden field's
        ' client ID, which reaches BindLog in Page_Load.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
    End Sub
    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
        ' Export runs only when the grid holds rows.
        If grdLog.Items.Count > 0 Then
            grdLog.MasterTableView.ExportToExcel()
        End If
    End Sub


    ''' <summary>
    ''' Both controls are hidden first, so a missing or empty table leaves neither visible. With
    ''' justGrid, plotting is skipped but the chart is still made visible at the end.
    ''' </summary>
    Private Sub BindChart(itemsList As DataTable, Optional ByVal justGrid As Boolean = False)
        grdLog.Visible = False
        chtAccess.Visible = False
        If itemsList Is Nothing OrElse itemsList.Rows.Count = 0 Then
            Exit Sub
        End If
        If Not justGrid Then
            PlotSingleLine(itemsList)
        End If
        grdLog.DataSource = itemsList
        grdLog.DataBind()

        grdLog.Visible = True
        chtAccess.Visible = True
    End Sub
    Private Sub PlotSingleLine(itemsList As DataTable)

        SetupChart()
        chtAccess.DataSource = itemsList
        chtAccess.DataBind()

    End Sub

    Private Sub SetupChart()
        Dim datefrom, dateto As Date

        ' These defaults match BindLog's range, at midnight because the title shows only the date.
        datefrom = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        If Me.datefrom.SelectedDate.HasValue Then
            datefrom = Me.datefrom.SelectedDate.Value
        End If

        dateto = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        If Me.dateto.SelectedDate.HasValue Then
            dateto = Me.dateto.SelectedDate.Value
        End If

        chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Me.Page.Title, ToShortDate(datefrom), ToShortDate(dateto))
        chtAccess.PlotArea.YAxis.TitleAppearance.Text = Management.MngGlossary.GetText("hits")
    End Sub

    Private Sub AdjustLabels(itemsList As DataTable)

        itemsList.DefaultView.Sort = "LASTDATE DESC"
        Dim lastItem As Object = itemsList.Rows(0).Item("LASTDATE")

        itemsList.DefaultView.Sort = "LASTDATE ASC"
        Dim firstItem As Object = itemsList.Rows(0).Item("LASTDATE")

        ' The number of days between the earliest and latest LASTDATE values.
        Dim daysinterval As Long = DateDiff(DateInterval.Day, CType(firstItem, Date), CType(lastItem, Date))
        Dim maxinterval As Integer
        maxinterval = 10

        Dim maxTickcount As Integer = 31

        ' Ranges longer than 10 days rotate the axis labels by 45 degrees.
        If daysinterval > maxinterval Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If

        ' Past 31 days, the label step is the ceiling of days / 31, e.g. 70 days gives Int(70/31)
        ' = 2, and the remainder of 8 adds one, so every 3rd label shows.
        If daysinterval > maxTickcount Then
            Dim divstep As Integer = CInt(Int(daysinterval / maxTickcount))
            If (daysinterval Mod maxTickcount) > 0 Then
                divstep += 1
            End If
            chtAccess.PlotArea.XAxis.LabelsAppearance.Step = divstep
        End If


    End Sub

    Private Sub grdLog_ItemDataBound(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdLog.ItemDataBound

        ' Only data rows carry a DataItem, and header and footer items are skipped.
        If e.Item.ItemType = Telerik.Web.UI.GridItemType.Item OrElse e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem Then
            CType(e.Item.FindControl("lbldate"), Label).Text = ToShortDate(e.Item.DataItem("LASTDATE"))
        End If

    End Sub
    Private Sub PlotMultipleLines(itemsList As DataTable)


    End Sub
    Private Function GetChartSeries(itemsList As DataTable) As DataTable

        Return Nothing


    End Function

End Class
