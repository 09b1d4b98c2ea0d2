' Shows the access log of one chosen user over a date range, as a grid and a chart. On first load
' the page checks a feature license, sets localized captions and wires the refresh link. On every
' postback BindLog reloads the data. BindLog gets rows from AccessLogs.TrackUser and binds the
' grid, then passes a non-empty result to BindChart. BindChart plots the rows through SetupChart
' and AdjustLabels and shows both controls. The grid can also be exported to Excel, and each grid
' row formats its own LASTDATE value.
Imports System.Web.UI

Imports System.Data.SqlClient
Imports DrataVia.Library

Imports DrataVia.ValdaRex.ValueObjects
Imports System.Web.UI.WebControls
Imports SELVILOR.License
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports Telerik.Web.UI

Public Class TrackUser
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Title = String.Format(MngGlossary.GetText("trackitem"), Glossary.GetText("user").ToLower)

        If Not Page.IsPostBack Then
            ' When the feature is not licensed, the browser is redirected to the access-denied
            ' page with the feature id in the query string.
            If Not Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")
            End If

            TrataRegionalization()
            InicializaScripts()
        Else

            ' Every postback rebinds from the current picker and date values, whether it comes
            ' from the search button or the refresh link.
            BindLog()
        End If

        Page.Title = MngGlossary.GetText("trkuser")
        ' Pressing Enter in the form submits through the search button.
        Form.DefaultButton = btnbuscar.UniqueID

    End Sub
    Private Sub BindLog()

        ' When no user is selected (value 0), nothing is bound.
        If userpicker.SelectedValue <> 0 Then

            Dim from As Date
            Dim p_to As Date

            If datefrom.Text = "" Then
                from = New Date(Now.Year, Now.Month, 1) ' first day of the current month
            Else
                from = CDate(datefrom.Text)
            End If

            If dateto.Text = "" Then
                ' Moving to the last instant of the day takes in the whole last day, e.g. the 5th becomes the 5th at 23:59:59.997.
                p_to = New Date(Now.Year, Now.Month, Now.Day).AddDays(1).AddMilliseconds(-3)
            Else
                ' A typed end date gets the same end-of-day shift, so the chosen day is included
                ' in full.
                p_to = CDate(dateto.Text).AddDays(1).AddMilliseconds(-3)
            End If

            ' The returned table must have a LASTDATE column, since the chart labels and the grid
            ' rows read it.
            Dim itemsList = AccessLogs.TrackUser(CInt(userpicker.SelectedValue), from, p_to)
            Me.grdLog.DataSource = itemsList
            Me.grdLog.DataBind()
            If itemsList.Rows.Count > 0 Then
                BindChart(itemsList)
            Else
                Me.chtAccess.Visible = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Both controls are hidden first, so an empty or missing table leaves nothing shown. Passing
    ''' justGrid skips the plot and only rebinds the grid.
    ''' </summary>
    Private Sub BindChart(ByVal itemsList As DataTable, Optional ByVal justGrid As Boolean = False)

        grdLog.Visible = False
        chtAccess.Visible = False

        If itemsList Is Nothing OrElse itemsList.Rows.Count = 0 Then Exit Sub

        If Not justGrid Then

            PlotSingleLine(itemsList)

        End If

        grdLog.DataSource = itemsList
        grdLog.DataBind()

        grdLog.Visible = True
        chtAccess.Visible = True

    End Sub

    Private Sub PlotSingleLine(ByVal itemsList As DataTable)
        SetupChart()
        AdjustLabels(itemsList)

        chtAccess.DataSource = itemsList
        chtAccess.DataBind()
    End Sub

    Private Sub SetupChart()

        ' The title dates come from the pickers, and fall back to the first of the month and
        ' today, the same defaults BindLog uses.
        Dim fromDate As Date = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        If datefrom.SelectedDate.HasValue Then fromDate = datefrom.SelectedDate.Value

        Dim toDate As Date = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        If dateto.SelectedDate.HasValue Then toDate = dateto.SelectedDate.Value

        Me.chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Me.Page.Title, DateTime.ToShortDate(fromDate), DateTime.ToShortDate(toDate))

        chtAccess.PlotArea.YAxis.TitleAppearance.Text = MngGlossary.GetText("hits")

 
    End Sub

    ''' <summary>
    ''' Sorting the default view one way and then the other gives the newest and the oldest
    ''' LASTDATE. Their difference in days sets the x-axis labels. For example, 40 days is over 10,
    ''' so labels turn 45 degrees. It is also over 31: Int(40/31)=1, and the remainder 9 adds one,
    ''' so every 2nd label is shown.
    ''' </summary>
    Private Sub AdjustLabels(ByVal itemsList As DataTable)
        itemsList.DefaultView.Sort = "LASTDATE DESC"
        Dim lastdate = itemsList.DefaultView(0)("LASTDATE")

        itemsList.DefaultView.Sort = "LASTDATE ASC"
        Dim mindate = itemsList.DefaultView(0)("LASTDATE")

        Dim dif = DateDiff(DateInterval.Day, mindate, lastdate)

        Dim thresholdRotation = 10
        Dim thresholdStep = 31

        ' adjusts labels
        If dif > thresholdRotation Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If
        If dif > thresholdStep Then
            Dim step1 As Integer = CInt(Int(dif / thresholdStep))
            If dif Mod thresholdStep > 0 Then step1 += 1
            chtAccess.PlotArea.XAxis.LabelsAppearance.Step = step1
        End If
    End Sub

    Private Sub TrataRegionalization()

        lbluser.Text = Glossary.GetText("user")
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower

        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()

        grdLog.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems")
        grdLog.Columns(0).HeaderText = Glossary.GetText("msgdate")
        grdLog.Columns(1).HeaderText = MngGlossary.GetText("hits")

    End Sub
    Private Sub InicializaScripts()
        ' The refresh link calls the client function postBackHiddenField and passes it the hidden
        ' field's client id.
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"

    End Sub

    Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click

        ' The export runs only when the grid has rows.
        If grdLog.Items.Count > 0 Then
            grdLog.MasterTableView.ExportToExcel()
        End If

    End Sub

    Private Sub grdLog_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdLog.ItemDataBound

        ' Only data rows are formatted, because they are the ones with a data item and an lbldate
        ' label.
        If e.Item.ItemType = GridItemType.Item Or e.Item.ItemType = GridItemType.AlternatingItem Then

            DirectCast(e.Item.FindControl("lbldate"), Label).Text = DateTime.ToShortDate(e.Item.DataItem("LASTDATE"))

        End If

    End Sub
End Class
