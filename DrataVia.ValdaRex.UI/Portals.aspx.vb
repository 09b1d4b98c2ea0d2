' Shows access hits per subportal for a date range, as a grid and a chart. A first load checks a
' feature license, sets localized texts, registers the client scripts and binds the data; every
' postback only rebinds from the current date fields. BindLog turns the two date boxes into a
' query range for AccessLogs.ListPortals. It hands a non-empty result to BindChart, which titles
' and fills the chart and uses AdjustLabels to tilt the axis labels by row count.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports Telerik.Web.UI

Imports SELVILOR.License
Imports DateTime = System.DateTime

Public Class Portals
    Inherits System.Web.UI.Page

#Region " Page_Load "  
    
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Title = MngGlossary.GetText("splogs")
        If Not IsPostBack Then

            ' Without the feature license the request is sent to the access-denied page, with the
            ' feature id in its query string, before any data is read.
            If Not Manager.IsFeatureLicensed("9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0") Then Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm?FEATURENOTALLOWED=9C8908EF-1EA9-4ec4-B1F0-D2E86694E0D0")

            TrataRegionalization()
            InicializaScripts()
            BindLog()
        Else
            ' Postbacks from the search button or the hidden refresh field land here, so the grid
            ' always reflects the date boxes as they are now.
            BindLog()
        End If
        Page.Title = MngGlossary.GetText("accportal")

        Form.DefaultButton = btnbuscar.UniqueID

    End Sub

    Private Sub BindLog()

        Dim pDateFrom, pDateTo As DateTime

        ' An empty "from" box starts the range at the first day of the current month.
        If datefrom.Text = "" Then
            pDateFrom = New DateTime(Now.Year, Now.Month, 1)
        Else
            ' CDate parses the text with the current culture and throws on text it cannot read.
            pDateFrom = CDate(datefrom.Text)
        End If

        If dateto.Text = "" Then
            ' Midnight plus 23 hours, 59 minutes and 59 seconds stretches the end date over its whole day, so
            ' a "to" of the 10th becomes the 10th at 23:59:59.
            pDateTo = New DateTime(Now.Year, Now.Month, Now.Day)
            pDateTo = pDateTo.AddHours(23)
            pDateTo = pDateTo.AddMinutes(59)
            pDateTo = pDateTo.AddSeconds(59)
        Else
            pDateTo = CDate(dateto.Text)
            pDateTo = pDateTo.AddHours(23)
            pDateTo = pDateTo.AddMinutes(59)
            pDateTo = pDateTo.AddSeconds(59)

        End If

        Dim dtaccesslog As DataTable = AccessLogs.ListPortals(pDateFrom, pDateTo)
        grdLog.DataSource = dtaccesslog
        grdLog.DataBind()
        ' An empty result hides the chart, while the grid still shows the no-items text.
        If dtaccesslog.Rows.Count > 0 Then
            BindChart(dtaccesslog)
        Else
            chtAccess.Visible = False
        End If
    End Sub

    Private Sub TrataRegionalization()
        ' Formatting with an empty argument fills the text's placeholder with nothing, and Trim
        ' drops the space left behind.
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "").Trim
        lnkrefresh.Text = Glossary.GetText("refresh").ToLower
        lnkExport.Text = Glossary.GetText("export").ToLower
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim

        grdLog.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("errnoitems")
        ' Columns are addressed by position, so reordering the grid's columns would move these
        ' headers.
        grdLog.Columns(0).HeaderText = Glossary.GetText("subportal")
        grdLog.Columns(1).HeaderText = MngGlossary.GetText("hits")
    End Sub

    Private Sub InicializaScripts()
        ' ShowDeleteForm opens the delete page in the dialog window; refreshGrid posts back
        ' through the hidden field, which makes Page_Load rebind.
        Dim pageScript As String = "function ShowDeleteForm() {window.radopen(""LogsDelete.aspx"", ""EditDialog"");}" & vbCrLf & _
                                    "function refreshGrid(){postBackHiddenField('" & PostBackHidden.ClientID & "');}"
        Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "PageScripts", pageScript, True)
        lnkdelete.NavigateUrl = "javascript:ShowDeleteForm();"
        lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" & PostBackHidden.ClientID & "');"
    End Sub

    Protected Sub imgExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        ' With no rows there is nothing to export, so the click does nothing.
        If grdLog.Items.Count > 0 Then
            grdLog.MasterTableView.ExportToExcel()
        End If
    End Sub

    Private Sub BindChart(ByVal itemsList As DataTable, Optional ByVal justGrid As Boolean = False)
        ' Both controls are hidden first, so a Nothing or empty table leaves them hidden.
        grdLog.Visible = False
        chtAccess.Visible = False
        If Not (itemsList Is Nothing) Then
            If itemsList.Rows.Count = 0 Then Exit Sub
            grdLog.DataSource = itemsList
            grdLog.DataBind()

            ' With justGrid set, only the grid is bound and the chart stays hidden.
            If Not justGrid Then
                Dim dtFrom As DateTime = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
                ' The chart title reads SelectedDate, not Text, so it shows the chosen days
                ' without the 23:59:59 added for the query.
                If datefrom.SelectedDate.HasValue Then dtFrom = datefrom.SelectedDate.Value
                Dim dtTo As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                If dateto.SelectedDate.HasValue Then dtTo = dateto.SelectedDate.Value

                chtAccess.ChartTitle.Text = String.Format("{0} [{1} - {2}]", Page.Title, DrataVia.Library.DateTime.ToShortDate(dtFrom), DrataVia.Library.DateTime.ToShortDate(dtTo))

                AdjustLabels(itemsList)

                chtAccess.DataSource = itemsList
                chtAccess.DataBind()
                chtAccess.Visible = True
            End If

            grdLog.Visible = True
        End If
    End Sub

    Private Sub AdjustLabels(ByVal itemsList As DataTable)
        Dim labelSize As Integer = 6
        Dim labelSize2 As Integer = 15
        Dim totalItems As Integer = itemsList.Rows.Count
        ' The second check overrides the first, so 10 rows give 45 degrees and 20 rows give 90.
        If totalItems > labelSize Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 45
        End If
        If totalItems > labelSize2 Then
            chtAccess.PlotArea.XAxis.LabelsAppearance.RotationAngle = 90
        End If
    End Sub
#End Region
   
End Class
