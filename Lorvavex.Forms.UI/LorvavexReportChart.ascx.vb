' Renders one report summary as value cards, a table or a Telerik HTML chart inside an enclosing
' LorvavexReport. Assigning ChartConfig, or the first non-postback load, calls LoadChart, which
' runs once per instance and picks the renderer from the uppercased ChartType. Every renderer
' takes its rows from GetChartValues, which aggregates the report's base list with Dynamic LINQ
' into ChartData items, where GroupName "ALL" marks an ungrouped total. Charts are bound to a
' DataTable from GetResultDT, which adds label, tooltip and colour columns. ChartConfig lives in
' ViewState and is read at every step, so it must hold a value whenever LoadChart runs.
Imports System.Linq.Dynamic.Core
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Structs

''' <summary>
''' Works with the child controls rptCards, rptTable, pnlTable, pnlChart and chtReport; each
''' renderer turns only its own repeater or panel visible and leaves the others as they were.
''' </summary>
Public Class LorvavexReportChart
    Inherits System.Web.UI.UserControl

#Region "Private Attributes"

    Private _MyReport As LorvavexReport
    ''' <summary>
    ''' Set on the first LoadChart call, so a config assignment followed by Page_Load in the same
    ''' request renders only once; each new instance starts at False again.
    ''' </summary>
    Private ChartLoaded As Boolean = False
    ''' <summary>
    ''' Palette of 22 colours shared by every instance and only read. GetResultDT cycles through all
    ''' of them, while the line chart picks from the first 20 only.
    ''' </summary>
    Private Shared ChartColors As New List(Of System.Drawing.Color) From {Drawing.Color.Plum, Drawing.Color.Gold, Drawing.Color.Indigo, Drawing.Color.Blue,
                                                                          Drawing.Color.Red, Drawing.Color.Yellow, Drawing.Color.Magenta, Drawing.Color.Cyan,
                                                                          Drawing.Color.Purple, Drawing.Color.Green, Drawing.Color.Violet, Drawing.Color.Pink,
                                                                          Drawing.Color.Lavender, Drawing.Color.Olive, Drawing.Color.Orange, Drawing.Color.OrangeRed,
                                                                          Drawing.Color.RoyalBlue, Drawing.Color.BlueViolet, Drawing.Color.Wheat, Drawing.Color.Salmon,
                                                                          Drawing.Color.SeaGreen, Drawing.Color.DeepSkyBlue}
    ''' <summary>
    ''' Shared across concurrent requests, and System.Random is not thread-safe, so every use below
    ''' is wrapped in SyncLock on this instance.
    ''' </summary>
    Private Shared Randomizer As New Random

#End Region

#Region "Public Class"

    ''' <summary>
    ''' One aggregated result row. GroupName holds the group key, or "ALL" for an ungrouped total.
    ''' Format is a .NET numeric format string that the cards and the table apply to TotalValue, and
    ''' it is Nothing on placeholder rows.
    ''' </summary>
    Public Class ChartData

#Region "Public Attributes"

        Public Property GroupName As String
        Public Property TotalValue As Double
        Public Property Format As String

#End Region

    End Class

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Walks up the control tree to the nearest LorvavexReport and caches it for the life of
    ''' this instance. The control must be placed inside a LorvavexReport.
    ''' </summary>
    Private ReadOnly Property MyReport As LorvavexReport
        Get
            If _MyReport Is Nothing Then
                Dim CTRL = Me.Parent
                ' TypeOf also matches subclasses of LorvavexReport; the walk starts at the parent,
                ' so this control itself is never tested.
                Do Until TypeOf (CTRL) Is LorvavexReport
                    CTRL = CTRL.Parent
                Loop
                If CTRL IsNot Nothing Then
                    _MyReport = CTRL
                End If
            End If
            Return _MyReport
        End Get
    End Property

#End Region

#Region "Public Prperties"

    ''' <summary>
    ''' Stored in ViewState, so the ReportChart value must be serializable. Assigning it renders
    ''' immediately through LoadChart, so the control must already sit under its LorvavexReport
    ''' when the value is set.
    ''' </summary>
    Public Property ChartConfig As Structs.ReportChart
        Get
            Return Me.ViewState("ChartConfig")
        End Get
        Set(value As Structs.ReportChart)
            ' StateBag.Add overwrites an existing entry with the same key, so reassigning replaces
            ' the stored config.
            Me.ViewState.Add("ChartConfig", value)
            ' LoadChart renders at most once per instance, so a second assignment in the same
            ' request stores the new config but keeps the first rendering.
            LoadChart()
        End Set
    End Property

#End Region

#Region "Page Events"

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' If the setter already rendered before Load, the ChartLoaded guard makes this call a
        ' no-op; on postbacks this handler renders nothing.
        If Not IsPostBack Then
            LoadChart()
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Sub LoadChart()
        If Not ChartLoaded Then
            ChartLoaded = True
            ' ChartType alone is normalised with ToUpper and Trim, so " bar " becomes "BAR";
            ' ValuesSource and LegendType are compared as stored. Any type other than VALUE or
            ' TABLE goes to ShowChart, which builds series only for BAR, COLUMN, LINE, PIE and
            ' DONUT.
            Select Case ChartConfig.ChartType.ToUpper.Trim
                Case "VALUE"
                    LoadCards()
                Case "TABLE"
                    LoadTable()
                Case Else
                    ShowChart(ChartConfig.ChartType.ToUpper.Trim)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Turns a size setting into a Unit. "50%" becomes 50 percent, while "300px", "300PX" and a
    ''' bare "300" all become 300 pixels. Text that is not a number once the suffix is removed makes
    ''' the conversion throw.
    ''' </summary>
    Private Function GetSize(size As String) As Unit
        If size.EndsWith("%") Then
            Return Unit.Percentage(size.Replace("%", String.Empty))
        Else
            Return Unit.Pixel(CType(size.ToLower.Replace("px", String.Empty), Integer))
        End If
    End Function

#Region "Chart Values"

    ''' <summary>
    ''' Aggregates the report's base list into ChartData rows as ChartConfig directs. Any exception,
    ''' such as a ValuesField or GroupByField that Dynamic LINQ cannot parse, is raised to the
    ''' monitoring events and replaced by one placeholder row named after GroupByField with value 1,
    ''' so the display still shows something.
    ''' </summary>
    Private Function GetChartValues() As IEnumerable(Of ChartData)
        Try

            ' In edit mode no data is queried and the same placeholder row is returned, with
            ' Format left Nothing so the value prints in general format.
            If Settings.Request.IsEditMode Then
                Return New List(Of ChartData) From {
                    New ChartData With {.GroupName = ChartConfig.GroupByField, .TotalValue = 1}
                }
            End If

            Dim Items = MyReport.GetBaseList(True)
            ' Whole numbers are the default. Only the field formats n, c and n4 are taken over,
            ' and any other field format is ignored. The alias match is case-sensitive.
            Dim Format As String = "n0"
            If Not String.IsNullOrWhiteSpace(ChartConfig.ValuesField) Then
                Dim Field = (From f In MyReport.ModuleConfig.Fields
                             Where f.Alias.Equals(ChartConfig.ValuesField)
                             Select f).FirstOrDefault
                If Field IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(Field.Format) Then
                        If Field.Format = "n" OrElse Field.Format = "c" OrElse Field.Format = "n4" Then
                            Format = Field.Format
                        End If
                    End If
                End If
            End If

            ' ValuesSource is matched case-sensitively, and any other value, including empty,
            ' counts records. GroupByField "ALL" means no grouping and yields one item, except
            ' that MAX, MIN and AVG over no records yield no items.
            Select Case ChartConfig.ValuesSource
                Case "MAX"
                    If ChartConfig.GroupByField = "ALL" Then
                        ' Max, Min and Average throw on an empty sequence, so this guard returns
                        ' no rows instead. Sum and Count below need no guard because they give 0
                        ' for no records.
                        If Items.Count = 0 Then Return New List(Of ChartData)
                        ' The string selector projects the ValuesField column by name, and the
                        ' scalar result goes to the Object overload of ToChartData, which labels
                        ' it ALL.
                        Dim Result = Items.Select(ChartConfig.ValuesField).Max
                        Return ToChartData(Result, Format)
                    Else
                        ' Groups by the GroupByField expression and projects Name and Total, the
                        ' two property names that ToChartData reads back by reflection.
                        ' ToDynamicList yields a List(Of Object), so the list overload is chosen.
                        Dim Result = Items.GroupBy(ChartConfig.GroupByField, "it").Select($"new {{it.Key as Name , it.Max({ChartConfig.ValuesField}) as Total}}").ToDynamicList
                        Return ToChartData(Result, Format)
                    End If
                Case "MIN"
                    If ChartConfig.GroupByField = "ALL" Then
                        If Items.Count = 0 Then Return New List(Of ChartData)
                        Dim Result = Items.Select(ChartConfig.ValuesField).Min
                        Return ToChartData(Result, Format)
                    Else
                        Dim Result = Items.GroupBy(ChartConfig.GroupByField, "it").Select($"new {{it.Key as Name , it.Min({ChartConfig.ValuesField}) as Total}}").ToDynamicList
                        Return ToChartData(Result, Format)
                    End If
                Case "AVG"
                    If ChartConfig.GroupByField = "ALL" Then
                        If Items.Count = 0 Then Return New List(Of ChartData)
                        Dim Result = Items.Select(ChartConfig.ValuesField).Average
                        Return ToChartData(Result, Format)
                    Else
                        Dim Result = Items.GroupBy(ChartConfig.GroupByField, "it").Select($"new {{it.Key as Name , it.Average({ChartConfig.ValuesField}) as Total}}").ToDynamicList
                        Return ToChartData(Result, Format)
                    End If
                Case "SUM"
                    If ChartConfig.GroupByField = "ALL" Then
                        Dim Result = Items.Select(ChartConfig.ValuesField).Sum
                        Return ToChartData(Result, Format)
                    Else
                        Dim Result = Items.GroupBy(ChartConfig.GroupByField, "it").Select($"new {{it.Key as Name , it.Sum({ChartConfig.ValuesField}) as Total}}").ToDynamicList
                        Return ToChartData(Result, Format)
                    End If
                Case Else
                    If ChartConfig.GroupByField = "ALL" Then
                        ' When ValuesSource matches none of the cases above, the record count is
                        ' the value; for example, 12 records give one ALL row of 12.
                        Dim Result = Items.Count
                        Return ToChartData(Result, Format)
                    Else
                        Dim Result = Items.GroupBy(ChartConfig.GroupByField, "it").Select($"new {{it.Key as Name , it.Count() as Total}}").ToDynamicList
                        Return ToChartData(Result, Format)
                    End If
            End Select
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "LorvavexReportChart.GetChartValues", ex.ToString, EventCodes.ChartDataError, Nothing)
            Return New List(Of ChartData) From {
                New ChartData With {.GroupName = ChartConfig.GroupByField, .TotalValue = 1}
            }
        End Try
    End Function

    ''' <summary>
    ''' Copies each dynamic group result into ChartData by reading its Name and Total properties
    ''' through reflection, and Total must convert to Double. A null or empty list gives an empty
    ''' result, which shows as no cards, a table with no rows or a chart without series.
    ''' </summary>
    Private Function ToChartData(values As List(Of Object), format As String, Optional addPct As Boolean = False) As IEnumerable(Of ChartData)
        Dim result As New List(Of ChartData)
        If values IsNot Nothing AndAlso values.Any Then
            For Each item In values
                Dim tp = item.GetType
                result.Add(New ChartData With {
                           .GroupName = tp.GetProperty("Name").GetValue(item),
                           .TotalValue = CDbl(tp.GetProperty("Total").GetValue(item)),
                           .Format = format
                           })
            Next
        End If
        Return result
    End Function

    Private Function ToChartData(value As Object, format As String) As IEnumerable(Of ChartData)
        Return New List(Of ChartData) From {
            New ChartData With {
                .GroupName = "ALL",
                .TotalValue = value,
                .Format = format
            }
        }
    End Function

#End Region

#Region "Values as cards"

    ''' <summary>
    ''' Each ChartData row becomes one repeater item, and the styling is done per item in
    ''' rptCards_ItemDataBound.
    ''' </summary>
    Private Sub LoadCards()
        rptCards.Visible = True
        rptCards.DataSource = GetChartValues()
        rptCards.DataBind()
    End Sub

    ''' <summary>
    ''' Header and footer items are skipped. Every card repeats the configured title, CSS class and
    ''' size, so a grouped result shows several identically sized cards that differ only in group
    ''' name and value.
    ''' </summary>
    Private Sub rptCards_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptCards.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim CardData As ChartData = e.Item.DataItem
            Dim CardCtrl As Panel = e.Item.FindControl("pnlCard")
            If Not String.IsNullOrWhiteSpace(ChartConfig.CSSClass) Then
                CardCtrl.CssClass = $"{CardCtrl.CssClass} {ChartConfig.CSSClass}"
            End If
            If Not String.IsNullOrWhiteSpace(ChartConfig.Width) Then
                CardCtrl.Width = GetSize(ChartConfig.Width)
            End If
            If Not String.IsNullOrWhiteSpace(ChartConfig.Height) Then
                CardCtrl.Height = GetSize(ChartConfig.Height)
            End If
            Dim TitleCtrl As Label = e.Item.FindControl("lblTitle")
            TitleCtrl.Text = ChartConfig.Title
            Dim LblGroupName As Label = e.Item.FindControl("lblGroupName")
            If CardData.GroupName = "ALL" Then
                LblGroupName.Visible = False
            Else
                LblGroupName.Visible = True
                LblGroupName.Text = CardData.GroupName
            End If
            Dim LblValue As Label = e.Item.FindControl("lblValue")
            ' Uses the row's own Format; for example, 1234.5 with n0 gives 1,235 under an en-US
            ' culture.
            LblValue.Text = CardData.TotalValue.ToString(CardData.Format)
        End If
    End Sub

#End Region

#Region "Values as Table"

    ''' <summary>
    ''' Unlike the cards, the size and CSS class go on the single wrapping panel, and the repeater
    ''' then renders one row per ChartData.
    ''' </summary>
    Private Sub LoadTable()
        pnlTable.Visible = True
        If Not String.IsNullOrWhiteSpace(ChartConfig.CSSClass) Then
            pnlTable.CssClass = $"{pnlTable.CssClass} {ChartConfig.CSSClass}"
        End If
        If Not String.IsNullOrWhiteSpace(ChartConfig.Width) Then
            pnlTable.Width = GetSize(ChartConfig.Width)
        End If
        If Not String.IsNullOrWhiteSpace(ChartConfig.Height) Then
            pnlTable.Height = GetSize(ChartConfig.Height)
        End If
        rptTable.DataSource = GetChartValues()
        rptTable.DataBind()
    End Sub

    Private Sub rptTable_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptTable.ItemDataBound
        ' The header labels depend only on the config, not on the data, so they appear even when
        ' no rows follow.
        If e.Item.ItemType = ListItemType.Header Then
            Dim TitleCtrl As Label = e.Item.FindControl("lblTitle")
            TitleCtrl.Text = ChartConfig.Title
            Dim LblName As Label = e.Item.FindControl("lblName")
            If ChartConfig.GroupByField = "ALL" Then
                LblName.Text = "Todos"
            Else
                ' Uses the field's Title as the column heading when the module config has a field
                ' with that exact alias, and otherwise falls back to the raw GroupByField text.
                Dim Field = (From f In MyReport.ModuleConfig.Fields
                             Where f.Alias.Equals(ChartConfig.GroupByField)
                             Select f).FirstOrDefault
                If Field IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Field.Title) Then
                    LblName.Text = Field.Title
                Else
                    LblName.Text = ChartConfig.GroupByField
                End If
            End If
            Dim LblValue As Label = e.Item.FindControl("lblValue")
            ' ValuesSource is matched case-sensitively, just as in GetChartValues, so the heading
            ' names the aggregate that produced the values.
            Select Case ChartConfig.ValuesSource
                Case "MAX"
                    LblValue.Text = "Máximo"
                Case "MIN"
                    LblValue.Text = "Mínimo"
                Case "AVG"
                    LblValue.Text = "Média"
                Case "SUM"
                    LblValue.Text = "Total"
                Case Else
                    LblValue.Text = "Itens"
            End Select
        ElseIf e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim ChartEntry As ChartData = e.Item.DataItem
            Dim LblName As Label = e.Item.FindControl("lblGroupName")
            If ChartEntry.GroupName = "ALL" Then
                LblName.Text = "Todos"
            Else
                LblName.Text = ChartEntry.GroupName
            End If
            Dim LblValue As Label = e.Item.FindControl("lblValue")
            LblValue.Text = ChartEntry.TotalValue.ToString(ChartEntry.Format)
        End If
    End Sub

#End Region

#Region "Values as Charts"

    ''' <summary>
    ''' Sizes the panel, copies that size onto the chart and builds series for the given uppercased
    ''' type. When GetChartValues returns no rows, no series is added and the legend settings are
    ''' left as they were.
    ''' </summary>
    Private Sub ShowChart(chartType As String)
        pnlChart.Visible = True
        If Not String.IsNullOrWhiteSpace(ChartConfig.CSSClass) Then
            pnlChart.CssClass = $"{pnlChart.CssClass} {ChartConfig.CSSClass}"
        End If
        If Not String.IsNullOrWhiteSpace(ChartConfig.Width) Then
            pnlChart.Width = GetSize(ChartConfig.Width)
        End If
        If Not String.IsNullOrWhiteSpace(ChartConfig.Height) Then
            pnlChart.Height = GetSize(ChartConfig.Height)
        End If
        ' The chart takes the panel's size after the config has been applied, so an unset Width or
        ' Height leaves the chart at the panel's own value.
        chtReport.Width = pnlChart.Width
        chtReport.Height = pnlChart.Height
        chtReport.ChartTitle.Text = ChartConfig.Title
        ' Clearing first means only the series built below are shown.
        chtReport.PlotArea.Series.Clear()
        Dim Items = GetChartValues()
        If Items IsNot Nothing AndAlso Items.Any Then

            Select Case chartType
                ' With LegendType exactly "NONE", all groups share one data-bound series coloured
                ' per bar through ITEMCOLOR. Otherwise each group becomes its own named series
                ' holding a single point, so a legend can list the groups, and those series get no
                ' ITEMCOLOR or templates.
                Case "BAR"
                    'Bar Chart
                    If ChartConfig.LegendType = "NONE" Then
                        Dim Bar As New BarSeries With {
                            .DataFieldY = "RESULTADO",
                            .ColorField = "ITEMCOLOR"
                        }
                        ' Labels stay hidden, so the LBLVALUE template matters only if Visible is
                        ' switched on; the tooltips use TTPVALUE from GetResultDT.
                        Bar.LabelsAppearance.Visible = False
                        Bar.LabelsAppearance.ClientTemplate = "#=dataItem.LBLVALUE#"
                        Bar.TooltipsAppearance.ClientTemplate = "#=dataItem.TTPVALUE#"
                        Bar.Gap = 0.5
                        Bar.Spacing = 0.2
                        chtReport.PlotArea.Series.Add(Bar)
                        chtReport.DataSource = GetResultDT(Items)
                        chtReport.DataBind()
                    Else
                        For Each item In Items
                            Dim BarSeries As New BarSeries With {
                                .Name = item.GroupName
                            }
                            BarSeries.LabelsAppearance.Visible = False
                            ' The Decimal is built from the Double total. Items in this branch are
                            ' added straight to the series, so no DataSource or DataBind is
                            ' needed.
                            BarSeries.Items.Add(New SeriesItem With {
                                .YValue = New Decimal(item.TotalValue)
                            })
                            chtReport.PlotArea.Series.Add(BarSeries)
                        Next
                    End If
                Case "COLUMN"
                    ' Follows the same two modes as BAR, with vertical columns instead of
                    ' horizontal bars.
                    If ChartConfig.LegendType = "NONE" Then
                        Dim Bar As New ColumnSeries With {
                            .DataFieldY = "RESULTADO",
                            .ColorField = "ITEMCOLOR"
                        }
                        Bar.LabelsAppearance.Visible = False
                        Bar.LabelsAppearance.ClientTemplate = "#=dataItem.LBLVALUE#"
                        Bar.TooltipsAppearance.ClientTemplate = "#=dataItem.TTPVALUE#"
                        Bar.Gap = 0.5
                        Bar.Spacing = 0.2
                        chtReport.PlotArea.Series.Add(Bar)
                        chtReport.DataSource = GetResultDT(Items)
                        chtReport.DataBind()
                    Else
                        For Each item In Items
                            Dim BarSeries As New ColumnSeries With {
                                .Name = item.GroupName
                            }
                            BarSeries.LabelsAppearance.Visible = False
                            BarSeries.Items.Add(New SeriesItem With {
                                .YValue = New Decimal(item.TotalValue)
                            })
                            chtReport.PlotArea.Series.Add(BarSeries)
                        Next
                    End If
                Case "LINE"
                    ' One line runs across all groups in row order. Unlike PIE and DONUT, no X
                    ' axis label field is set here, and only a tooltip template is attached.
                    Dim Lines As New LineSeries With {
                        .DataFieldY = "RESULTADO"
                    }
                    Lines.LabelsAppearance.Visible = False
                    Lines.TooltipsAppearance.ClientTemplate = "#=dataItem.TTPVALUE#"
                    Dim ColorIndex As Integer
                    SyncLock Randomizer
                        ' Index 0 to 19 picks the line colour, so the last two palette colours are
                        ' never used here, and the colour can change with each rendering.
                        ColorIndex = Randomizer.Next(0, 20)
                    End SyncLock
                    Lines.Appearance.FillStyle.BackgroundColor = ChartColors(ColorIndex)
                    chtReport.PlotArea.Series.Add(Lines)
                    chtReport.DataSource = GetResultDT(Items)
                    chtReport.DataBind()
                Case "PIE"
                    ' NameField gives each slice its group name, and ColorField gives it the
                    ' palette colour assigned in GetResultDT.
                    Dim Pie As New PieSeries With {
                        .NameField = "NOME",
                        .DataFieldY = "RESULTADO",
                        .ColorField = "ITEMCOLOR"
                    }
                    Pie.LabelsAppearance.ClientTemplate = "#=dataItem.LBLVALUE#"
                    Pie.TooltipsAppearance.ClientTemplate = "#=dataItem.TTPVALUE#"
                    chtReport.PlotArea.XAxis.DataLabelsField = "NOME"
                    chtReport.PlotArea.Series.Add(Pie)
                    chtReport.DataSource = GetResultDT(Items)
                    chtReport.DataBind()
                Case "DONUT"
                    Dim Pie As New DonutSeries With {
                        .NameField = "NOME",
                        .DataFieldY = "RESULTADO",
                        .ColorField = "ITEMCOLOR"
                    }
                    Pie.HoleSize = 40
                    Pie.LabelsAppearance.ClientTemplate = "#=dataItem.LBLVALUE#"
                    Pie.TooltipsAppearance.ClientTemplate = "#=dataItem.TTPVALUE#"
                    chtReport.PlotArea.XAxis.DataLabelsField = "NOME"
                    chtReport.PlotArea.Series.Add(Pie)
                    chtReport.DataSource = GetResultDT(Items)
                    chtReport.DataBind()
            End Select

            ' LegendType is compared case-sensitively. Only BOTTOM and RIGHT show the legend, so
            ' any other value, including one that made BAR or COLUMN build a series per group,
            ' hides it.
            Select Case ChartConfig.LegendType
                Case "BOTTOM"
                    chtReport.Legend.Appearance.Visible = True
                    chtReport.Legend.Appearance.Position = HtmlChart.ChartLegendPosition.Bottom
                Case "RIGHT"
                    chtReport.Legend.Appearance.Visible = True
                    chtReport.Legend.Appearance.Position = HtmlChart.ChartLegendPosition.Right
                Case Else
                    chtReport.Legend.Appearance.Visible = False
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Builds the table that the data-bound series read: NOME and RESULTADO carry group and value,
    ''' LBLVALUE and TTPVALUE feed the client templates, and ITEMCOLOR holds an HTML colour string.
    ''' ChartData.Format is not applied, so values print with default Double formatting.
    ''' </summary>
    Private Function GetResultDT(chartItems As IEnumerable(Of ChartData)) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("NOME", GetType(String))
        dt.Columns.Add("RESULTADO", GetType(Double))
        dt.Columns.Add("LBLVALUE", GetType(String))
        dt.Columns.Add("TTPVALUE", GetType(String))
        dt.Columns.Add("ITEMCOLOR", GetType(String))

        Dim values As New Dictionary(Of String, Object)

        Dim ColorIndex As Integer
        ' The start index is random between 0 and 19. The increment before each use means the
        ' first row takes index 1 to 20; for example, a start of 19 gives rows the indexes 20, 21,
        ' 0 and 1.
        SyncLock Randomizer
            ColorIndex = Randomizer.Next(0, 20)
        End SyncLock

        Dim Total As Double = 0
        If ChartConfig.AddPct Then
            ' The percentage base is the sum of all totals; a zero sum is replaced by 1 so the
            ' division below never divides by zero.
            Total = chartItems.Select(Function(a) a.TotalValue).Sum
            If Total = 0 Then Total = 1
        End If

        For Each item In chartItems
            Dim irow As DataRow = dt.NewRow
            irow("NOME") = item.GroupName
            irow("RESULTADO") = item.TotalValue

            If ChartConfig.AddPct Then
                ' For example, totals of 30 and 10 give a Total of 40, so the rows show 75% and
                ' 25%, with tooltips such as "A [30 (75%)]".
                Dim Percent = item.TotalValue / Total * 100
                irow("LBLVALUE") = $"{Percent.ToString("n0")}%"
                irow("TTPVALUE") = $"{item.GroupName} [{item.TotalValue} ({Percent.ToString("n0")}%)]"
            Else
                ' The Double is stored in a String column, so the DataTable converts it to its
                ' default text form.
                irow("LBLVALUE") = item.TotalValue
                irow("TTPVALUE") = $"{item.GroupName} [{item.TotalValue}]"
            End If

            ColorIndex += 1
            ' Wraps after the last of the 22 palette colours, so more than 22 groups reuse
            ' colours.
            If ColorIndex >= ChartColors.Count Then
                ColorIndex = 0
            End If

            irow("ITEMCOLOR") = Drawing.ColorTranslator.ToHtml(ChartColors(ColorIndex))

            dt.Rows.Add(irow)
        Next

        Return dt
    End Function

#End Region

#End Region

End Class
