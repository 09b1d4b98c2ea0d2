' Shows how many hits a page picked in portalpicker received over a date range, as a grid and a
' chart. The first request checks a feature licence, localises the labels and wires the refresh
' link; data is loaded only on postbacks. BindLog reads the range and queries
' AccessLogs.TrackPage. It binds the grid, then BindChart plots through PlotSingleLine, which
' calls SetupChart for the title and AdjustLabels for the axis labels.
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management
Imports Telerik.Web.UI
Imports SELVILOR.License

Partial Public Class TrackPage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Title = String.Format(MngGlossary.GetText("trackitem"), Glossary.GetText("page").ToLower)

        If Not Me.IsPostBack Then
            ' When the feature is not licensed, the user is sent to the access-denied page with
            ' the same feature identifier in the query string; Response.Redirect ends the
            ' response, so the steps below do not run.
            If Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") = False Then
                Response.Redirect(ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If
            TrataRegionalization()
            InicializaScripts()
        Else
            ' Postbacks come from the search button, which is the form's default button, or from
            ' the refresh link.
            BindLog()
        End If
        Me.Page.Title = MngGlossary.GetText("trkpage")


        Me.Form.DefaultButton = Me.btnbuscar.UniqueID
    End Sub

    Private Sub BindLog()

        ' A CurrentPage of 0 means no page is picked, so the grid and chart are left untouched.
        If portalpicker.CurrentPage = 0 Then Exit Sub

        Dim _from As DateTime
        If Me.datefrom.Text = "" Then
            ' An empty start defaults to midnight on the first day of the current month.
            _from = New DateTime(Now.Year, Now.Month, 1)
        Else
            ' CDate parses the text with the current culture and throws if it is not a date.
            _from = CDate(Me.datefrom.Text)
        End If

        Dim _to As DateTime
        If Me.dateto.Text = "" Then
            ' An empty end defaults to today at 23:59:59; on the 15th the range is the 1st at
            ' 00:00 to the 15th at 23:59:59.
            _to = New DateTime(Now.Year, Now.Month, Now.Day)
            _to = _to.AddHours(23)
            _to = _to.AddMinutes(59)
            _to = _to.AddSeconds(59)
        Else
            _to = CDate(Me.dateto.Text)
            ' A chosen end day D becomes D 23:59:59, so hits from that day are included.
            _to = _to.AddHours(23)
            _to = _to.AddMinutes(59)
            _to = _to.AddSeconds(59)
        End If
        Dim itemsList = ValdaRex.Management.AccessLogs.TrackPage(portalpicker.CurrentPage, _from, _to)
        Me.grdLog.DataSource = itemsList
        Me.grdLog.DataBind()

        ' With no rows the chart is hidden and the grid shows its no-records text.
        If itemsList.Rows.Count > 0 Then
            BindChart(itemsList)
        Else
            Me.chtAccess.Visible = False
        End If

    End Sub

    Private Sub TrataRegionalization()
        Me.lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        Me.lnkExport.Text = Glossary.GetText("export").ToLower
        Me.lbldatefrom.Text = Glossary.GetText("from")
        Me.lbldateto.Text = Glossary.GetText("msgto")

        ' Formatting with an empty argument fills the placeholder, and Trim removes the spaces
        ' left around it.
        Me.btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()

        Me.grdLog.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems")
        Me.grdLog.Columns(0).HeaderText = Glossary.GetText("msgdate")
        Me.grdLog.Columns(1).HeaderText = MngGlossary.GetText("hits")
    End Sub
    Private Sub InicializaScripts()

        ' The client function posts back using the hidden field's client id, and that postback
        ' reruns BindLog.
        Me.lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + PostBackHidden.ClientID + "');"
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click

        ' Export runs only when the grid has rows.
        If Me.grdLog.Items.Count > 0 Then
            Me.grdLog.MasterTableView.ExportToExcel()
        End If

    End Sub

    ''' <summary>
    ''' Both controls are hidden first, so null or empty input leaves them hidden; justGrid skips
    ''' plotting.
    ''' </summary>
    Private Sub BindChart(ByVal itemsList As DataTable, Optional ByVal justGrid As Boolean = False)
        Me.grdLog.Visible = False
        Me.chtAccess.Visible = False

        If itemsList Is Nothing OrElse itemsList.Rows.Count = 0 Then
            Exit Sub
        End If

        If Not justGrid Then
            PlotSingleLine(itemsList)
        End If

        Me.grdLog.DataSource = itemsList
        Me.grdLog.DataBind()

        Me.grdLog.Visible = True
        Me.chtAccess.Visible = True

    End Sub

    Private Sub PlotSingleLine(ByVal itemsList As DataTable)
        SetupChart()
        AdjustLabels(itemsList)

        Me.chtAccess.DataSource = itemsList
        Me.chtAccess.DataBind()

    End Sub
    Private Sub SetupChart()

        ' These defaults use midnight of the first day of the month and of today, so the title
        ' shows the same days as BindLog's default range.
        Dim datefromvalue As DateTime = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
        Dim datetovalue As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)


        If Me.datefrom.SelectedDate IsNot Nothing Then
            datefromvalue = Me.datefrom.SelectedDate.Value
        End If
        If Me.dateto.SelectedDate IsNot Nothing Then
            datetovalue = Me.dateto.SelectedDate.Value
        End If


        Me.chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Me.Page.Title, Library.DateTime.ToShortDate(datefromvalue), Library.DateTime.ToShortDate(datetovalue))
        Me.chtAccess.PlotArea.YAxis.TitleAppearance.Text = MngGlossary.GetText("hits")


    End Sub
    Private Sub AdjustLabels(ByVal itemsList As DataTable)
        'Ordenamos de Mayor a Menor para quedarnos con el más grande
        itemsList.DefaultView.Sort = "LASTDATE DESC"
        ' DateFrom holds the latest date and DateTo the earliest, so DaysDiff below is never
        ' negative.
        Dim DateFrom As Object = itemsList.DefaultView(0)("LASTDATE")

        'Ordenamos de Menor a Mayor para quedarnos con el más Chico
        itemsList.DefaultView.Sort = "LASTDATE ASC"

        ' The view stays sorted ascending, and data binding to the table goes through this view.
        Dim DateTo As Object = itemsList.DefaultView(0)("LASTDATE")

        Dim DaysDiff As Long = DateDiff(DateInterval.Day, CDate(DateTo), CDate(DateFrom))
        Dim MaxLabelsToBeShown As Integer = 10
        Dim MaxMarksToBeShown As Integer = 31


        ' Spans longer than 10 days tilt the labels 45 degrees.
        If DaysDiff > MaxLabelsToBeShown Then
            Me.chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If


        If DaysDiff > MaxMarksToBeShown Then
            ' Ceiling division keeps the label count at or below 31: 70 days gives 2 with
            ' remainder 8, so step 3; 62 days gives step 2.
            Dim stepval As Integer = CInt(Int(DaysDiff / MaxMarksToBeShown))
            If (DaysDiff Mod MaxMarksToBeShown) > 0 Then
                stepval += 1
            End If
            Me.chtAccess.PlotArea.XAxis.LabelsAppearance.Step = stepval
        End If

    End Sub

    Private Sub grdLog_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdLog.ItemDataBound
        ' Only data rows carry a date; header and footer items are skipped.
        If e.Item.ItemType = Telerik.Web.UI.GridItemType.Item Or e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem Then
            Dim lbldate As Label = CType(e.Item.FindControl("lbldate"), Label)
            Dim LastAccessdate As DateTime = e.Item.DataItem("LASTDATE")
            lbldate.Text = Library.DateTime.ToShortDate(LastAccessdate)
        End If
    End Sub

End Class
