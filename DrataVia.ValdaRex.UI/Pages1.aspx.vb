' Shows page-access hit counts for a date range as a grid and a chart, behind a feature licence
' check. The first request checks the licence, sets localised texts and wires the refresh link.
' Only postbacks run BindLog, which builds the range from the date boxes, reads rows from
' AccessLogs.ListPages and passes a non-empty result to BindChart. BindChart rebinds the grid,
' titles the chart and lets AdjustLabels tilt the axis labels to fit the row count.
Imports System.Web
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.Globalization
Imports Telerik.Web.UI
Imports System.Drawing
Imports DrataVia.ValdaRex.Controls

Partial Public Class Pages1
    Inherits System.Web.UI.Page

    Private Class PageData

        Public Property PageName As String
        Public Property PagePath As String
        Public Property PageHits As Int32

    End Class

    Private m_Rnd As New Random()

    ''' <summary>
    ''' Random.Next excludes its upper bound, so each channel falls in 0 to 254.
    ''' </summary>
    Private Function RandomRGBColor() As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(m_Rnd.Next(0, 255), m_Rnd.Next(0, 255), m_Rnd.Next(0, 255))
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Title = MngGlossary.GetText("pagelogs")
        If Not IsPostBack Then
            If Not SELVILOR.License.Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then
                Dim redirectUrl = AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=" & "9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0"
                ' Response.Redirect ends the response by default, so an unlicensed request does
                ' not go on to the setup steps.
                Response.Redirect(redirectUrl)
            End If
            Me.TrataRegionalization()
            Me.InicializaScripts()
        Else
            Me.BindLog()
        End If
        Me.Page.Title = MngGlossary.GetText("accpages")
        Me.Form.DefaultButton = btnbuscar.UniqueID
    End Sub

    Private Sub BindLog()

        ' With no start date the range begins at midnight on the first of the current month; text
        ' that CDate cannot parse raises an InvalidCastException.
        Dim FromDate As DateTime
        If datefrom.Text = "" Then
            FromDate = New Date(Now.Year, Now.Month, 1)
        Else
            FromDate = CDate(datefrom.Text)
        End If


        Dim ToDate As DateTime
        If dateto.Text = "" Then
            ' Tomorrow at 00:00:00.000 minus 3 ms is 23:59:59.997 today, the same end-of-day
            ' arithmetic the else branch applies to a chosen day.
            ToDate = New Date(Now.Year, Now.Month, Now.Day).AddDays(1).AddMilliseconds(-3)
        Else
            ' The end is moved to the end of the day so the last chosen day is included; with no
            ' date the range ends at the end of today.
            ToDate = CDate(dateto.Text).Date.AddDays(1).AddMilliseconds(-3)
        End If


        Dim access As DataTable = AccessLogs.ListPages(FromDate, ToDate)
        grdAccess.DataSource = access
        grdAccess.DataBind()

        If access.Rows.Count > 0 Then
            BindChart(access)
        Else
            chtAccess.Visible = False
        End If


    End Sub


    Private Sub TrataRegionalization()
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower()
        lnkExport.Text = Glossary.GetText("export").ToLower()
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        ' Formatting with an empty argument removes any {0} placeholder in the glossary text, and
        ' Trim drops the space left behind.
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()

        'Datagrid
        grdAccess.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems")
        grdAccess.Columns(0).HeaderText = Glossary.GetText("page")
        grdAccess.Columns(1).HeaderText = MngGlossary.GetText("hits")

    End Sub

    Private Sub InicializaScripts()
        Me.lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + Me.PostBackHidden.ClientID + "');"
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkExport.Click
        If grdAccess.Items.Count > 0 Then
            Me.grdAccess.MasterTableView.ExportToExcel()
        End If

    End Sub


    Private Sub BindChart(itemsList As DataTable, Optional justGrid As Boolean = False)
        ' Both controls start hidden, so a null or empty table leaves neither shown; they become
        ' visible only after binding.
        grdAccess.Visible = False
        chtAccess.Visible = False
        If itemsList Is Nothing Then Return
        If itemsList.Rows.Count = 0 Then Return

        Me.grdAccess.DataSource = itemsList
        Me.grdAccess.DataBind()

        ' justGrid skips the chart title and binding, yet the chart is still made visible at the
        ' end.
        If Not justGrid Then
            Dim datefrom As DateTime = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
            If Me.datefrom.SelectedDate IsNot Nothing Then
                datefrom = Me.datefrom.SelectedDate.Value
            End If

            Dim dateto As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            If Me.dateto.SelectedDate IsNot Nothing Then
                dateto = Me.dateto.SelectedDate.Value
            End If
            ' Page.Title still holds the pagelogs text here, because the accpages title is set
            ' only after BindLog returns.
            Me.chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Me.Page.Title, Global.DrataVia.Library.DateTime.ToShortDate(datefrom), Global.DrataVia.Library.DateTime.ToShortDate(dateto))

            AdjustLabels(itemsList)

            Me.chtAccess.DataSource = itemsList
            Me.chtAccess.DataBind()
        End If
        grdAccess.Visible = True
        chtAccess.Visible = True

    End Sub

    Private Sub AdjustLabels(itemsList As DataTable)
        Dim MinElements As Integer = 4
        Dim MaxElements As Integer = 15
        Dim elementsCount = itemsList.Rows.Count
        ' More than 4 rows tilt labels to 45 degrees and more than 15 to 90. For example, 10 rows
        ' give 45, 20 rows pass both tests and end at 90, and 4 or fewer leave the chart's own
        ' angle.
        If elementsCount > MinElements Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If

        If elementsCount > MaxElements Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 90
        End If
    End Sub

End Class
