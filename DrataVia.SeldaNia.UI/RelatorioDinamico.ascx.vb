' Renders a configurable report inside a portal module, either as a SELECT over a form's table
' (type "F") or as a stored-procedure call (type "P"), with a search box, an optional chart, row
' actions and export buttons. Page_Load reads the report configuration and builds the search
' controls and the base query held in strFiltro and strFiltroSemAlias. Busca or
' BuscaRelatorioProcedure then runs the query, binds dtgRelatorio, writes the title and result set
' into Session, and fills Dados for the chart. The query strings are fields that are extended step
' by step, so the builders must run in order: BuscaRelatorio creates the base, FiltroSelect
' appends user filters, and Busca adds ORDER BY and paging. Export re-runs the query and sets
' _Args, which Page_PreRender pushes to IExport controls before the response continues to the
' download page.
Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports MngGlossary = DrataVia.SeldaNia.Management.MngGlossary
Imports confCampos = DrataVia.SeldaNia.Structs.confCampos


''' <summary>
''' Registered with the portal through ModulesFactory and gated by ILicensedModule; each request
''' gets a new instance, so the string fields below start over at "SELECT " every time.
''' </summary>
Public Class RelatorioDinamico
    Inherits ModulesFactory
    Implements ILicensedModule

    ''' <summary>
    ''' Its value "true" makes BuscaRelatorio run Busca even when search controls exist and
    ''' listonload is off.
    ''' </summary>
    Protected WithEvents hidBusca As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblFormID As System.Web.UI.WebControls.Label
    Protected WithEvents lblNomeForm As System.Web.UI.WebControls.Label
    Protected WithEvents lblNomeTabela As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Semicolon-separated names of procedure result columns that BuscaProcedure removes before
    ''' binding; BuscaRelatorioProcedure strips one trailing semicolon first.
    ''' </summary>
    Protected WithEvents lblInvisiveis As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the report type read from the configuration; the code branches on "P" (procedure) and
    ''' "F" (form), and because a label keeps its text across postbacks, PreRender and the event
    ''' handlers can still branch on it.
    ''' </summary>
    Protected WithEvents lblTipoRelatorio As System.Web.UI.WebControls.Label

    Protected WithEvents pnlSearchBox As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Receives the generated search controls; FiltroSelect, FiltroSelectProcedure and
    ''' MakeFilterSession walk its Controls in insertion order, so the order in which labels, text
    ''' boxes and lists are added is significant.
    ''' </summary>
    Protected WithEvents phRelatorioDinamico As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnBusca As System.Web.UI.WebControls.Button
    Protected WithEvents pnlAddNew As System.Web.UI.WebControls.Panel
    Protected WithEvents btnAddNew As System.Web.UI.WebControls.Button
    Protected WithEvents pnlErro As System.Web.UI.WebControls.Panel
    Protected WithEvents lblErro As System.Web.UI.WebControls.Label
    Protected WithEvents pnlErrosDetalhes As System.Web.UI.WebControls.Panel
    Protected WithEvents lblErrorDetalhes As System.Web.UI.WebControls.Label
    Protected WithEvents pnlReport As System.Web.UI.WebControls.Panel
    Protected WithEvents chtRelatorio As Telerik.Web.UI.RadHtmlChart
    ''' <summary>
    ''' The grid's first three columns are fixed action columns (column 0 follows delete rights,
    ''' column 1 edit rights, and cell 2 the disablepreview setting), so every data cell is
    ''' addressed with an offset of 3.
    ''' </summary>
    Protected WithEvents dtgRelatorio As System.Web.UI.WebControls.DataGrid
    Protected WithEvents EditWindow As ServerControls.WindowManager
    Protected WithEvents EditDialog As Telerik.Web.UI.RadWindow

    Protected WithEvents hidField As System.Web.UI.WebControls.HiddenField
    Protected WithEvents btnGerartxt As System.Web.UI.WebControls.Button
    Protected WithEvents btnGerarcsv As System.Web.UI.WebControls.Button
    Protected WithEvents btnGerarexcel As System.Web.UI.WebControls.Button

    Public Const ModuleId As String = "6D680019-DBDE-44c3-8807-F908F8929FD2"

    ''' <summary>
    ''' Unpaged query result used only for the chart; it is persisted through MyPageState so
    ''' PreRender can redraw the chart on postbacks that run no query.
    ''' </summary>
    Private _Dados As DataTable
    Private _ChartEnabled As Boolean

    ''' <summary>
    ''' Name of the key column passed to DelRegistroForm; Page_Load falls back to "CodigoAutomatico"
    ''' when the setting is absent.
    ''' </summary>
    Private CampoChave As String = System.Configuration.ConfigurationSettings.AppSettings("CampoChave")
    ''' <summary>
    ''' Set only by Export during a button click; a non-Nothing value tells Page_PreRender to notify
    ''' IExport controls and re-run the query.
    ''' </summary>
    Private _Args As DrataVia.SeldaNia.Management.ExportArgs
    Private _DSResult As DataSet 'Guarda o DataSet na Codeout para adição como hidden para exportação direta
    ''' <summary>
    ''' SELECT text whose columns carry quoted aliases, so the grid shows friendly headers; later
    ''' steps append WHERE, ORDER BY and paging to it.
    ''' </summary>
    Dim strFiltro As String = "SELECT "
    ''' <summary>
    ''' Same clauses as strFiltro but without aliases on plain fields, so the chart data (Dados)
    ''' keeps the raw field names the chart settings refer to.
    ''' </summary>
    Dim strFiltroSemAlias As String = "SELECT "
    ''' <summary>
    ''' True when the CodigoAutomatico field is visible and accessible; ItemDataBound and Busca use
    ''' it to decide whether the key column counts as shown.
    ''' </summary>
    Private bolMostraCodigo As Boolean
    ''' <summary>
    ''' Loaded in Page_Load only when the content id is positive; Page_PreRender passes it to
    ''' BindChart.
    ''' </summary>
    Dim confReports As confReports

#Region " ModulesFactory Members "
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return ModuleId
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "seldania"
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As String
        Get
            Return "SeldaNia"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleOwner() As String
        Get
            Return "F45E434C-7D25-4b32-99FC-78B03B05D8CF"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "GeraRelatorio.aspx?CFGWIDTH=800&CFGHEIGHT=600"
        End Get
    End Property

    ''' <summary>
    ''' Declares the settings an editor can set for this module; the values come back through
    ''' GetMetaValue: pagepreview is the preview page for row links, disablepreview hides cell 2,
    ''' listonload runs the query on first display, allowadd and addtext drive the add button, and
    ''' sumtype picks column or row totals.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As List(Of Metadata)
        Get
            Dim collection As New List(Of Metadata)

            AddMetaData(collection, Metadata.InputTypes.TextBox, "pagepreview", "pagepreview", "formsedit.aspx")
            AddMetaData(collection, Metadata.InputTypes.CheckBox, "disablepreview", "disablepreview", False)
            AddMetaData(collection, Metadata.InputTypes.CheckBox, "listonload", "listonload", True)
            AddMetaData(collection, Metadata.InputTypes.CheckBox, "allowadd", "allowadd", False)
            AddMetaData(collection, Metadata.InputTypes.TextBox, "addtext", "addtext", String.Empty)

            ' The sumtype list offers three options; SomaLinhas reads SumRow to add a TOTAL
            ' column, and the footer branch of ItemDataBound reads SumColumn.
            Dim m As New Metadata
            m.DefaultValue = SumType.sumnone
            m.InputType = Metadata.InputTypes.ListBox
            m.PropertyName = "sumtype"
            m.PropertyTitle = "sumtype"
            m.Validation = ""
            m.ListItems = New List(Of ListItem)
            m.ListItems.Add(New ListItem("sumnone", SumType.sumnone))
            m.ListItems.Add(New ListItem("sumcolumn", SumType.SumColumn))
            m.ListItems.Add(New ListItem("sumrow", SumType.SumRow))
            collection.Add(m)

            Return collection
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the key itself when the glossary returns Nothing or an empty string, so a
    ''' missing translation shows the raw key instead of a blank.
    ''' </summary>
    Public Overrides Function GetText(NameKey As String) As String
        Return IIf(Not String.IsNullOrEmpty(MngGlossary.GetText(NameKey)),
                   MngGlossary.GetText(NameKey),
                   NameKey)
    End Function

    ''' <summary>
    ''' The report rows are deleted first, and because AndAlso short-circuits, the base content is
    ''' deleted only when that succeeds.
    ''' </summary>
    Public Overrides Function DeleteContent(ContentId As Integer) As Boolean
        Dim bolResult As Boolean = DLReports.DeleteReport(ContentId)
        Return bolResult AndAlso MyBase.DeleteContent(ContentId)
    End Function

#End Region


#Region " Ilicensed Members "
    ''' <summary>
    ''' Returns False whenever the Lorvavex forms setting is on, whatever the license; otherwise it
    ''' defers to the license manager for the given feature id.
    ''' </summary>
    Public Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False) Then
            Return False
        End If
        Return SELVILOR.License.Manager.IsFeatureLicensed("9427CAD2-4F01-4723-8662-0A5ADF8EDBAA")
    End Function
#End Region


#Region "State class for Viewstate"
    ''' <summary>
    ''' Marked Serializable because an instance of it is what SaveViewState returns; it wraps the
    ''' base view state together with the chart flag and the chart data.
    ''' </summary>
    <Serializable()> _
    Public Class MyPageState

        Public Property BaseState() As Object
        Public Property ChartEnabled() As Boolean
        ''' <summary>
        ''' The whole chart table travels in view state, so its size adds directly to every page
        ''' round trip.
        ''' </summary>
        Public Property Dados() As DataTable

    End Class

#End Region

#Region "Properties"

    Private Property Dados() As DataTable
        Get
            Return _Dados
        End Get
        Set(ByVal value As DataTable)
            _Dados = value
        End Set
    End Property

    Private Property ChartEnabled() As Boolean
        Get
            Return _ChartEnabled
        End Get
        Set(ByVal value As Boolean)
            _ChartEnabled = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "ViewState overriding"
    ''' <summary>
    ''' Accepts either a MyPageState or a plain base state, so a view state saved before this
    ''' wrapper existed, or by the base class alone, still loads; the custom fields are restored
    ''' before the base state.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If Not savedState Is Nothing AndAlso TypeOf savedState Is MyPageState Then
            Dim S = CType(savedState, MyPageState)
            Me.ChartEnabled = S.ChartEnabled
            Me.Dados = S.Dados

            MyBase.LoadViewState(S.BaseState)
        Else
            MyBase.LoadViewState(savedState)
        End If
    End Sub

    ''' <summary>
    ''' Always wraps the base state, so LoadViewState on the next postback receives a MyPageState.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim BaseState As Object = MyBase.SaveViewState()
        Dim myState = New MyPageState() With {.BaseState = BaseState, .ChartEnabled = Me.ChartEnabled, .Dados = Me.Dados}
        Return myState
    End Function
#End Region

    ''' <summary>
    ''' Runs on every request, including postbacks, because the dynamic search controls and the
    ''' query text must be rebuilt each time before event handlers read them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' RegionalSettings
        TrataRegionalization()
        ' A new DateTimeFormatInfo starts with invariant patterns; only the separator and short
        ' date pattern are replaced, so CDate, IsDate and date-to-string conversions later on read
        ' and write day first, matching SQL Server style 103 in the generated SQL.
        Dim BrazilianCultureInfo As New CultureInfo("pt-BR")
        Dim DateTimeInfo As New DateTimeFormatInfo()
        DateTimeInfo.DateSeparator = "/"
        DateTimeInfo.ShortDatePattern = "dd/MM/yyyy"
        BrazilianCultureInfo.DateTimeFormat = DateTimeInfo
        Thread.CurrentThread.CurrentCulture = BrazilianCultureInfo

        ' Error details stay hidden unless a catch block in this request shows them again.
        pnlErrosDetalhes.Visible = False

        'Atenção: O pacote de relatorios, possui tags de verificação de exportadores para Planilhas Excel e arquivos txt
        VerificaExportadores()

        If CampoChave Is Nothing Then
            CampoChave = "CodigoAutomatico"
        End If


        lblErro.ForeColor = System.Drawing.Color.Red
        pnlErro.Visible = False


        ' The control's ID holds the numeric content id; CInt throws if it is not numeric, and for
        ' zero or less nothing is configured or queried.
        Dim objReports As New DLReports
        If CInt(Me.ID) > 0 Then
            'Buscando Informações do Relatorio
            confReports = objReports.GetInfo(Me.ID)

            ChartEnabled = confReports.ExibeGrafico

            ' A positive page count turns on paging, which Busca then implements as custom paging
            ' with ROW_NUMBER; zero or DBNull shows all rows.
            If (Not IsDBNull(confReports.Pagecount) AndAlso confReports.Pagecount > 0) Then
                dtgRelatorio.AllowPaging = True
                dtgRelatorio.PageSize = confReports.Pagecount
                dtgRelatorio.PagerStyle.Mode = PagerMode.NumericPages
            Else
                dtgRelatorio.AllowPaging = False
            End If

            lblTipoRelatorio.Text = confReports.Tipo
            lblNomeForm.Text = confReports.Titulo

            ' Procedure reports build parameter boxes and never show the add button; form reports
            ' load the form's configuration and build the SELECT.
            If lblTipoRelatorio.Text = "P" Then
                pnlAddNew.Visible = False
                MontaFiltrosProcedure()
            Else
                ' Portal, area and form ids go into view state because BuscaRelatorio,
                ' LoadDataSourceXml and AddCustonCssClassOnHeaderGrid read them later in this
                ' request to locate the form's XML files.
                Dim objConfForm As confFormulario = New DLFormulario().GetInfo_FormID(confReports.ForNCodigo, 0)
                Me.ViewState.Add("intFormID", confReports.ForNCodigo)
                Me.ViewState.Add("intPortalID", objConfForm.PortalID)
                Me.ViewState.Add("intAreaID", objConfForm.AreaID)

                lblNomeTabela.Text = objConfForm.Apelido

                'Avisando o usuário que esta tabela não existe no banco.
                If objConfForm.Titulo <> Nothing Then
                    lblFormID.Text = objConfForm.Id
                Else
                    lblErro.Text = MngGlossary.GetText("T34")
                    pnlErro.Visible = True
                    Exit Sub
                End If

                ' Builds the search controls and the base query, and may run Busca;
                ' IncludeAddButton only needs the form data loaded above.
                BuscaRelatorio()
                IncludeAddButton(confReports, objConfForm)
            End If

            'Atribuindo visibilidade ao gráfico (Através de metadado)
            pnlReport.Visible = confReports.ExibeGrafico
        End If
    End Sub

    ''' <summary>
    ''' Runs after click handlers, so a procedure report with listonload re-runs its procedure here
    ''' to repopulate the grid that a postback would otherwise leave empty.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' O dataGrid estava sendo zerado por causa de um Postback
        If lblTipoRelatorio.Text = "P" AndAlso GetMetaValue("listonload") = True Then
            BuscaRelatorioProcedure()
        End If

        ' On postbacks where no query ran, the chart is redrawn from the Dados restored out of
        ' view state.
        If pnlReport.Visible AndAlso Not Dados Is Nothing Then
            Me.BindChart(confReports, Dados)
        End If

        ' Export leaves the response running (Redirect with False), so this block still executes:
        ' export controls receive the result set, and the query is re-run so the grid renders.
        If Not _Args Is Nothing Then
            _Args.DSResult = _DSResult
            NotifyChildren(Page.Controls, _Args)

            If lblTipoRelatorio.Text = "F" Then
                Busca()
            Else
                BuscaRelatorioProcedure()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the add button only when allowadd is set and the report's edit-role list is empty or
    ''' includes the user; the client call passes encrypted portal, form and area ids plus an
    ''' encrypted 0 as the record id, opening formsedit.aspx for a new record.
    ''' </summary>
    Private Sub IncludeAddButton(confReports As confReports, ByVal objConfForm As confFormulario)
        pnlAddNew.Visible = False
        If GetMetaValue("allowadd") Then
            If String.IsNullOrWhiteSpace(confReports.Listaedicao) OrElse AccessManagement.Security.IsInRoles(confReports.Listaedicao) Then
                If String.IsNullOrWhiteSpace(GetMetaValue("addtext")) Then
                    btnAddNew.Text = MngGlossary.GetText("addnew")
                Else
                    btnAddNew.Text = GetMetaValue("addtext")
                End If
                pnlAddNew.Visible = True
                btnAddNew.Visible = True
                btnAddNew.Attributes.Add("onclick", "return OpenEditor" & Me.ClientID & "('" & _
                        Library.Encryption.EncNumber(objConfForm.PortalID) & "', '" _
                        & Library.Encryption.EncNumber(objConfForm.Id) & "', '" _
                        & Library.Encryption.EncNumber(objConfForm.AreaID) & "', '" & Library.Encryption.EncNumber(0) & "','" _
                        & "formsedit.aspx', 'True');")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Trata a regionalização de informações do módulo.
    ''' </summary>
    Private Sub TrataRegionalization()
        btnGerarcsv.Text = MngGlossary.GetText("exportcsv")
        btnGerarexcel.Text = MngGlossary.GetText("exportexcel")
        btnGerartxt.Text = MngGlossary.GetText("exporttxt")
        btnBusca.Text = MngGlossary.GetText("search")
    End Sub

    ''' <summary>
    ''' Reloads the report configuration, turns the parameter template and the user's boxes into an
    ''' argument list, runs the procedure, hands a view of the result to BuscaProcedure for column
    ''' renaming and binding, then draws or hides the chart; any exception goes to the error panel.
    ''' </summary>
    Private Sub BuscaRelatorioProcedure()
        Dim dtResposta As New DataTable
        Dim objDVProcedure As DataView

        Try
            Dim objReports As New DLReports
            Dim confReports As New confReports
            confReports = objReports.GetInfo(Me.ID)

            Dim strParametro = ""

            ' Parametros is a comma-separated template of name=value entries that
            ' FiltroSelectProcedure fills from the matching text boxes.
            If Not IsDBNull(confReports.Parametros) Then
                If Not confReports.Parametros.Trim = "" Then
                    strParametro = confReports.Parametros
                End If
            End If

            Dim strConnection As String = ""
            ' An empty string is passed when the report has no own connection configured.
            If Not IsDBNull(confReports.Connection) AndAlso confReports.Connection.Trim <> "" Then
                strConnection = confReports.Connection
            End If

            ' FiltroSelectProcedure returns the sentinel "ERRODATA" after alerting the user about
            ' an invalid date; in that case no procedure runs and dtResposta stays empty.
            strParametro = FiltroSelectProcedure(strParametro)

            If Not strParametro = "ERRODATA" Then
                Dim dsTemp = DLReports.ExecutaProcedure(confReports.Procedure, strParametro, strConnection)

                'Faz uma cópia da estrutura do DataTable
                dtResposta = dsTemp.Tables(0).Clone

                'Carrega a tabela com os dados
                For Each drow As DataRow In dsTemp.Tables(0).Rows
                    dtResposta.ImportRow(drow)
                Next

                ' Removing the trailing semicolon keeps Split in BuscaProcedure from yielding an
                ' empty name, for example "A;B;" becomes "A;B".
                If lblInvisiveis.Text.EndsWith(";") Then
                    lblInvisiveis.Text = Left(lblInvisiveis.Text, (lblInvisiveis.Text.Length - 1))
                End If

                ' The view wraps the procedure's own table, so the column changes BuscaProcedure
                ' makes apply to that table and to the DataSet it stores in Session.
                objDVProcedure = New DataView(dsTemp.Tables(0))
                BuscaProcedure(objDVProcedure)

            End If
            ' BindChart itself hides the panel again when the grid ended up without rows.
            If confReports.ExibeGrafico Then
                pnlReport.Visible = True
                BindChart(confReports, dtResposta)
            Else
                pnlReport.Visible = False
            End If
        Catch ex As Exception
            pnlErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E8")
            lblErrorDetalhes.Text = ex.ToString
            pnlErrosDetalhes.Visible = True
        End Try

        ' Assigned after the Try, so Dados is replaced even on failure, with an empty table if the
        ' error came before the rows were copied.
        Dados = dtResposta
    End Sub

    ''' <summary>
    ''' Needs a bound grid with rows; it maps the aggregation code to a function, falls back to
    ''' counting for non-numeric value columns, groups rows by label and group field, and turns each
    ''' group into one chart point; bar and column charts get one series per group label, while pie,
    ''' donut and line charts put every point into a single series.
    ''' </summary>
    Private Sub BindChart(ByVal confReports As confReports, ByVal table As DataTable)
        Try
            If dtgRelatorio.Items.Count > 0 Then
                Dim atribFuncao As String = String.Empty

                ' Codes 0 to 4 map to Sum, Max, Min, Avg and Count; any other code leaves the name
                ' empty, which Calc handles in its Case Else by counting rows.
                Select Case confReports.FuncaoAgrupamentoGrafico
                    Case 0  'soma
                        atribFuncao = "Sum"
                    Case 1   'máx
                        atribFuncao = "Max"
                    Case 2   'min
                        atribFuncao = "Min"
                    Case 3   'média
                        atribFuncao = "Avg"
                    Case 4   'quantidade
                        atribFuncao = "Count"
                End Select

                ' "Count()" names no real column, so the type check is skipped for it; If(...,
                ' String.Empty) keeps a Nothing field name from throwing on Equals.
                If Not (If(confReports.CampoValorGrafico, String.Empty).Equals("Count()")) Then
                    Dim tcValor = Type.GetTypeCode(table.Columns(confReports.CampoValorGrafico).DataType)

                    ' Any non-numeric column, such as text or a date, is aggregated by Count, so
                    ' Calc never has to convert those values to Double.
                    If tcValor <> TypeCode.Decimal AndAlso tcValor <> TypeCode.Double AndAlso
                        tcValor <> TypeCode.Int16 AndAlso tcValor <> TypeCode.Int32 AndAlso tcValor <> TypeCode.Int64 AndAlso
                        tcValor <> TypeCode.Single AndAlso tcValor <> TypeCode.UInt16 AndAlso
                        tcValor <> TypeCode.UInt32 AndAlso tcValor <> TypeCode.UInt64 Then

                        atribFuncao = "Count"
                    End If

                End If
                ' With no grouping field the label field is used again, so each label forms its
                ' own group; for example label "North" with an empty grouping field gives the key
                ' "[North][North]" and a series named North with one point.
                Dim atribAgrupamento As String = IIf(String.IsNullOrWhiteSpace(confReports.CampoAgrupamento), confReports.CampoNomeGrafico, confReports.CampoAgrupamento)


                ' The brackets keep different pairs from colliding: label "ab" with group "c"
                ' gives "[ab][c]", while "a" with "bc" gives "[a][bc]".
                Dim ds = From d In table
                         Group By Key = "[" + GetString(d, confReports.CampoNomeGrafico) + "][" + GetString(d, atribAgrupamento) + "]"
                         Into Group

                ' Every row in a group shares both labels, so the first row supplies them and Calc
                ' reduces the whole group to one value.
                Dim rows = (From d In ds
                            Select New With {
                                .Label = GetString(d.Group(0), confReports.CampoNomeGrafico),
                                .GroupLabel = GetString(d.Group(0), atribAgrupamento),
                                .Value = Calc(d.Group, confReports.CampoValorGrafico, atribFuncao)
                                }).ToArray

                chtRelatorio.Width = confReports.LarguraGrafico
                chtRelatorio.Height = confReports.AlturaGrafico
                chtRelatorio.ChartTitle.Text = confReports.TituloGrafico

                ' Clearing first matters because BindChart can run twice in one request (from
                ' Busca and again from Page_PreRender); without it the series would be duplicated.
                chtRelatorio.PlotArea.Series.Clear()
                ' One pass per distinct group label, in order of first appearance.
                For Each t In rows.Select(Function(s) s.GroupLabel).Distinct

                    ' Style codes: 0 bar, 1 column, 2 donut, 3 line, 4 pie; any other code adds no
                    ' series.
                    Select Case confReports.VisualizacaoGrafico
                        Case 0

                            Dim sb As New Telerik.Web.UI.BarSeries
                            sb.LabelsAppearance.Visible = confReports.MostraValoresGrafico
                            sb.Name = t

                            For Each r In rows.Where(Function(s) s.GroupLabel = t).Select(Function(s) s)
                                Dim item As New Telerik.Web.UI.SeriesItem
                                item.Name = r.Label
                                item.YValue = r.Value
                                sb.Items.Add(item)
                            Next

                            Me.chtRelatorio.PlotArea.Series.Add(sb)

                        Case 1
                            Dim cs As New Telerik.Web.UI.ColumnSeries
                            cs.LabelsAppearance.Visible = confReports.MostraValoresGrafico
                            cs.Name = t

                            For Each r In rows.Where(Function(s) s.GroupLabel = t).Select(Function(s) s)
                                Dim item As New Telerik.Web.UI.SeriesItem
                                item.Name = r.Label
                                item.YValue = r.Value
                                cs.Items.Add(item)
                            Next

                            Me.chtRelatorio.PlotArea.Series.Add(cs)
                        ' Pie, donut and line reuse the first series after the first pass, so
                        ' points from every group label go into the same series and it is added to
                        ' the plot area only once.
                        Case 4
                            Dim cps As Telerik.Web.UI.PieSeries
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                cps = New Telerik.Web.UI.PieSeries
                            Else
                                cps = Me.chtRelatorio.PlotArea.Series(0)
                            End If
                            cps.LabelsAppearance.Visible = confReports.MostraValoresGrafico

                            For Each r In rows.Where(Function(s) s.GroupLabel = t).Select(Function(s) s)
                                Dim item As New Telerik.Web.UI.SeriesItem
                                item.Name = r.Label
                                item.YValue = r.Value
                                cps.Items.Add(item)
                            Next
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                Me.chtRelatorio.PlotArea.Series.Add(cps)
                            End If
                        Case 2
                            Dim cds As Telerik.Web.UI.DonutSeries
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                cds = New Telerik.Web.UI.DonutSeries
                            Else
                                cds = Me.chtRelatorio.PlotArea.Series(0)
                            End If
                            cds.LabelsAppearance.Visible = confReports.MostraValoresGrafico

                            For Each r In rows.Where(Function(s) s.GroupLabel = t).Select(Function(s) s)
                                Dim item As New Telerik.Web.UI.SeriesItem
                                item.Name = r.Label
                                item.YValue = r.Value
                                cds.Items.Add(item)
                            Next
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                Me.chtRelatorio.PlotArea.Series.Add(cds)
                            End If
                        Case 3
                            Dim mkls As Telerik.Web.UI.LineSeries
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                mkls = New Telerik.Web.UI.LineSeries
                            Else
                                mkls = Me.chtRelatorio.PlotArea.Series(0)
                            End If

                            mkls.LabelsAppearance.Visible = confReports.MostraValoresGrafico
                            For Each r In rows.Where(Function(s) s.GroupLabel = t).Select(Function(s) s)
                                Dim item As New Telerik.Web.UI.SeriesItem
                                item.Name = r.Label
                                item.YValue = r.Value
                                mkls.Items.Add(item)
                            Next
                            If (Me.chtRelatorio.PlotArea.Series.Count = 0) Then
                                Me.chtRelatorio.PlotArea.Series.Add(mkls)
                            End If
                    End Select
                Next

                ' Code 0 places the legend at the bottom and 1 on the right; other values keep the
                ' chart's default position.
                Select Case confReports.PosicaoLegendaGrafico
                    Case 0
                        Me.chtRelatorio.Legend.Appearance.Position = Telerik.Web.UI.HtmlChart.ChartLegendPosition.Bottom
                    Case 1
                        Me.chtRelatorio.Legend.Appearance.Position = Telerik.Web.UI.HtmlChart.ChartLegendPosition.Right
                End Select

                pnlReport.Visible = True

            Else
                pnlReport.Visible = False
            End If

        Catch ex As Exception
            pnlErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E8")
            lblErrorDetalhes.Text = ex.ToString
            pnlErrosDetalhes.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns the group's aggregate as a Double, or 0 when anything throws; the error is logged
    ''' rather than raised, so one bad value zeroes that point instead of failing the chart.
    ''' </summary>
    Private Function Calc(g As IEnumerable(Of DataRow), fieldName As String, functionName As String) As Double
        Dim result As Double = 0
        Dim getFieldValue = Function(r As DataRow) Convert.ToDouble(r(fieldName))
        Try

            ' Count() counts every row in the group, including rows whose value is null.
            If fieldName.Equals("Count()", StringComparison.OrdinalIgnoreCase) Then
                result = g.Count
            Else
                ' Sum, Max, Min and Avg ignore null and DBNull values; for example 2, DBNull and 4
                ' give Avg 3, while the Case Else count still gives 3 because it counts the
                ' unfiltered group.
                Dim grupo = (From item In g
                             Where item(fieldName) IsNot Nothing AndAlso Not IsDBNull(item(fieldName))
                             Select item).ToArray
                Select Case functionName
                    Case "Sum"
                        result = grupo.Sum(getFieldValue)
                    Case "Max"
                        ' Max, Min and Average throw on an empty sequence, so a group whose values
                        ' are all null ends up as 0 through the Catch; Sum of an empty sequence is
                        ' already 0.
                        result = grupo.Max(getFieldValue)
                    Case "Min"
                        result = grupo.Min(getFieldValue)
                    Case "Avg"
                        result = grupo.Average(getFieldValue)
                    Case Else
                        result = g.Count
                End Select
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorException, "SeldaNia.UI.RelatorioDinamico.Calc", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns an empty string for null or DBNull values so grouping keys and labels are never
    ''' Nothing; IsNull throws when the column does not exist, which BindChart's Catch reports.
    ''' </summary>
    Private Function GetString(r As DataRow, name As String) As String
        Dim rresult As String = String.Empty
        If Not r.IsNull(name) AndAlso Not IsDBNull(r(name)) Then
            rresult = r(name).ToString
        End If
        Return rresult
    End Function

    ''' <summary>
    ''' Removes the configured invisible columns, checks that the remaining columns match the
    ''' configured fields one to one, renames visible columns to their aliases and drops the hidden
    ''' ones, rebuilds the bound columns after the three fixed ones, binds, and then applies
    ''' configured widths.
    ''' </summary>
    Private Sub BuscaProcedure(ByVal objDVProcedure As DataView)
        Try
            If Not IsNothing(objDVProcedure) Then

                'Exclui do DataView as colunas invisiveis trazidas pelo lblInvisiveis
                If lblInvisiveis.Text <> "" Then
                    Dim strInvisiveis = Split(lblInvisiveis.Text, ";")
                    For idx As Integer = 0 To strInvisiveis.Length - 1
                        ' Columns.Remove throws when a listed name is not in the result, and the
                        ' Catch below turns that into the E8 error panel.
                        objDVProcedure.Table.Columns.Remove(strInvisiveis(idx))
                    Next idx
                End If

                Dim objCampos As New DLCampos

                Dim dtCampos As DataTable = objCampos.List(Me.ID)

                Dim drrCampos As DataRow
                Dim strColName As String
                Dim I As Integer = 0

                'Verifica se todas as colunas que estão sendo passadas na View estão cadastradas no banco
                If objDVProcedure.Table.Columns.Count <> dtCampos.Rows.Count Then
                    dtgRelatorio.Visible = False
                    pnlErro.Visible = True
                    lblErro.Text = MngGlossary.GetText("E13")
                Else
                    'Ajustando o Caption das Colunas
                    For Each drrCampos In dtCampos.Rows

                        'Montando o nome da coluna
                        If Not IsDBNull(drrCampos("CAM_C_APELIDO")) AndAlso drrCampos("CAM_C_APELIDO").ToString.Trim <> "" Then
                            strColName = drrCampos("CAM_C_APELIDO")
                        Else
                            strColName = drrCampos("Name")
                        End If

                        'Verificando se o Campo está visível, e renomenado as colunas do DataTable
                        If drrCampos("CAM_N_VISIBLE") Then
                            objDVProcedure.Table.Columns(I).ColumnName = strColName
                            I = I + 1
                        Else
                            objDVProcedure.Table.Columns.Remove(drrCampos("Name"))
                        End If
                    Next

                    ' The grid starts hidden with message E9; both are reversed further down only
                    ' when binding produced rows.
                    dtgRelatorio.Visible = False

                    pnlErro.Visible = True
                    lblErro.Text = MngGlossary.GetText("E9")

                    Dim confReports = New confReports

                    Dim objReports As New DLReports
                    confReports = objReports.GetInfo(Me.ID)
                    ' Title and result set are stored under the same session keys that Busca uses,
                    ' so whatever reads them does not depend on the report type.
                    Session.Add("Title", confReports.Titulo)
                    Session.Add("DTResult", objDVProcedure.Table.DataSet)
                    Me._DSResult = objDVProcedure.Table.DataSet

                    dtgRelatorio.AutoGenerateColumns = False

                    ' Bound columns added on an earlier request are kept by the grid across
                    ' postbacks, so everything after the first three is removed before re-adding;
                    ' with 7 columns the loop removes indexes 6, 5, 4 and 3.
                    If (dtgRelatorio.Columns.Count > 3) Then
                        For colIndex As Integer = dtgRelatorio.Columns.Count To 4 Step -1
                            dtgRelatorio.Columns.RemoveAt(colIndex - 1)
                        Next
                    End If

                    'Adicionando as colunas ao Datagrid
                    For Each col As DataColumn In objDVProcedure.Table.Columns
                        Dim bCol As New BoundColumn()
                        bCol.HeaderText = col.ColumnName
                        bCol.DataField = col.ColumnName
                        ' DateTimeOffset values get format "g", short date plus short time under
                        ' the thread culture set in Page_Load.
                        If col.DataType Is GetType(DateTimeOffset) Then
                            bCol.DataFormatString = "{0:g}"
                        End If
                        dtgRelatorio.Columns.Add(bCol)
                    Next

                    'efetivando os dados no datagrid
                    If objDVProcedure.Table.Columns.Count > 0 Then
                        dtgRelatorio.DataSource = objDVProcedure
                        dtgRelatorio.DataBind()
                    Else
                        lblErro.Text = MngGlossary.GetText("A3")
                    End If

                    'escondendo as colunas na grid.
                    dtgRelatorio.Columns(0).Visible = False
                    dtgRelatorio.Columns(1).Visible = False
                    dtgRelatorio.Columns(2).Visible = False
                    ' tem resultados, então está ok..
                    If Not IsNothing(dtgRelatorio) Then
                        If (dtgRelatorio.Items.Count > 0) Then
                            dtgRelatorio.Visible = True
                            pnlErro.Visible = False
                            Dim objConfCampos As New confCampos
                            For I = 0 To dtgRelatorio.Items(0).Cells.Count - 4
                                ' A renamed DataColumn without an explicit caption reports its
                                ' ColumnName as Caption, so the lookup uses the alias; only the
                                ' first row's cells receive the width.
                                objConfCampos = objCampos.GetInfo(Me.ID, -1, objDVProcedure.Table.Columns(I).Caption)
                                If Not objConfCampos Is Nothing Then
                                    If Not IsDBNull(objConfCampos.Width) Then
                                        dtgRelatorio.Items(0).Cells(I + 3).Width = Unit.Percentage(objConfCampos.Width)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            pnlErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E8")
            lblErrorDetalhes.Text = ex.ToString
            pnlErrosDetalhes.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads the form's report XML, records its sensitive fields, builds the SELECT list from
    ''' visible fields the user may access (with date formatting per field type), creates the range,
    ''' list and text search controls, appends the report's fixed filters as a WHERE clause, and
    ''' finally runs Busca when nothing has to be searched first.
    ''' </summary>
    Private Sub BuscaRelatorio()
        phRelatorioDinamico.Controls.Clear()

        Dim objDtFiltros As DataTable
        Dim objDrFiltros As DataRow

        Dim objDLFiltros As New DLFiltros
        Dim bolHabilitaBusca As Boolean = False
        Dim strConfXML As String
        strConfXML = Ferramentas.Diretorios.GetPathName(Me.ViewState("intPortalID"), Me.ViewState("intAreaID"), Me.ViewState("intFormID"), GetUserId, Ferramentas.Diretorios.TipoArquivo.WFReport)
        Dim xmlConfig As XmlDocument = New XmlDocument()
        ' A missing or unreadable file leaves xmlConfig as Nothing, which means no sensitive
        ' fields and no CNPJ masking below.
        Try
            xmlConfig.Load(strConfXML)
        Catch xe As Exception
            xmlConfig = Nothing
        End Try
        Me.LoadSensibleFields(xmlConfig)

        objDtFiltros = objDLFiltros.ListFiltro(Me.ID)
        Dim dtCampos As DataTable = New DLCampos().List(Me.ID)
        ' OleDb and Oracle providers quote the aliases with double quotes; every other provider
        ' uses single quotes.
        Dim strConnAlias As String = Constantes.GetConnectionAlias
        Dim conn As ConnectionString.Connection = New ConnectionString.Connection(strConnAlias)

        Dim strPrefixo As String

        If conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OleDb Or _
            conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OracleNative Then
            strPrefixo = """"
        Else
            strPrefixo = "'"
        End If

        phRelatorioDinamico.Controls.Add(New LiteralControl("<label>"))
        ' The key is always selected first as codAutSys; ItemDataBound reads that alias for the
        ' delete, edit and preview links, and Busca maps it back to CodigoAutomatico for width
        ' lookups.
        strFiltro &= " CodigoAutomatico As codAutSys,"
        strFiltroSemAlias &= " CodigoAutomatico As codAutSys,"
        bolMostraCodigo = False

        Dim dictMapping As New Dictionary(Of String, String)

        For Each objDrFiltros In dtCampos.Rows
            ' Invisible fields are skipped entirely: they are not selected, not searchable and not
            ' in the alias map.
            If Not IsDBNull(objDrFiltros("CAM_N_VISIBLE")) AndAlso CType(objDrFiltros("CAM_N_VISIBLE"), Boolean) Then
                Dim strAlias As String
                If Not IsDBNull(objDrFiltros("CAM_C_APELIDO")) AndAlso objDrFiltros("CAM_C_APELIDO").ToString.Trim <> "" Then
                    strAlias = objDrFiltros("CAM_C_APELIDO")
                Else
                    strAlias = objDrFiltros("Name")
                End If

                ' Maps raw field names to their displayed aliases for DecryptFields;
                ' Dictionary.Add throws if the same name appears twice.
                dictMapping.Add(objDrFiltros("Name"), strAlias)

                ' A field is included when its access list is empty, the user is in one of its
                ' roles, or the list equals -2; fields failing the check are neither selected nor
                ' searchable.
                If (IsDBNull(objDrFiltros("CAM_C_ACESSO")) OrElse objDrFiltros("CAM_C_ACESSO").ToString.Trim = "" OrElse
                    ValdaRex.PortalCore.Security.User.IsInRoles(CStr(objDrFiltros("CAM_C_ACESSO")), True, False) OrElse objDrFiltros("CAM_C_ACESSO") = -2) Then
                    If objDrFiltros("Name").ToString.ToUpper = "CODIGOAUTOMATICO" Then
                        bolMostraCodigo = True
                    End If

                    ' TipoCampo returns an empty type for sensitive fields, so they are selected
                    ' raw without CONVERT, leaving their stored text intact for DecryptFields.
                    Dim strTipoCampo As String = TipoCampo(objDrFiltros("Name"))

                    If Not String.IsNullOrWhiteSpace(strTipoCampo) Then
                        If strTipoCampo.Equals("Date", StringComparison.OrdinalIgnoreCase) OrElse
                            strTipoCampo.Equals("DateTime", StringComparison.OrdinalIgnoreCase) Then

                            If strTipoCampo.Equals("Date", StringComparison.OrdinalIgnoreCase) Then

                                ' Style 103 renders dd/mm/yyyy; DateTime fields add style 108
                                ' (hh:mi:ss) after a space, giving text like "dd/mm/yyyy
                                ' hh:mi:ss".
                                strFiltro &= "  CONVERT(varchar, " & objDrFiltros("Name") _
                                    & ", 103) AS " & strPrefixo & strAlias & strPrefixo & ","

                                strFiltroSemAlias &= "  CONVERT(varchar, " & objDrFiltros("Name") & ", 103) ,"

                            ElseIf strTipoCampo.Equals("DateTime", StringComparison.OrdinalIgnoreCase) Then

                                strFiltro &= "  " & _
                                    "CONVERT(varchar, " & objDrFiltros("Name") & ", 103) + ' ' + " & _
                                    "CONVERT(varchar, " & objDrFiltros("Name") & ", 108) AS " & strPrefixo & strAlias & strPrefixo & ","
                                strFiltroSemAlias &= "  " & _
                                    "CONVERT(varchar, " & objDrFiltros("Name") & ", 103) + ' ' + " & _
                                    "CONVERT(varchar, " & objDrFiltros("Name") & ", 108),"

                            End If
                        Else
                            strFiltro &= " " & objDrFiltros("Name") & " AS " & strPrefixo & strAlias & strPrefixo & ","

                            strFiltroSemAlias &= " " & objDrFiltros("Name") & " ,"
                        End If
                    Else

                        strFiltro &= " " & objDrFiltros("Name") & " AS " & strPrefixo & strAlias & strPrefixo & ","

                        strFiltroSemAlias &= " " & objDrFiltros("Name") & " ,"

                    End If

                    ' Range search creates two boxes with IDs Name@@1 and Name@@2; FiltroSelect
                    ' turns them into >= and <= conditions by that suffix.
                    If CType(objDrFiltros("CAM_N_SEARCH_RANGE"), Boolean) Then
                        phRelatorioDinamico.Controls.Add(New LiteralControl("<div>"))

                        bolHabilitaBusca = True

                        Dim txtLabel As New Label
                        txtLabel.EnableViewState = False
                        txtLabel.Text = strAlias
                        txtLabel.CssClass = "labelItem"
                        phRelatorioDinamico.Controls.Add(txtLabel)
                        phRelatorioDinamico.Controls.Add(New LiteralControl("<div class='datefield-container'>"))

                        Dim txtControl As New TextBox
                        txtControl.ID = objDrFiltros("Name").ToString & "@@1"
                        txtControl.CssClass = "reports-input"
                        txtControl.EnableViewState = True
                        phRelatorioDinamico.Controls.Add(txtControl)

                        Dim txtLabel2 As New Label
                        txtLabel2.EnableViewState = False
                        txtLabel2.Text = "   Até  "
                        phRelatorioDinamico.Controls.Add(txtLabel2)

                        Dim txtControl2 As New TextBox
                        txtControl2.ID = objDrFiltros("Name").ToString & "@@2"
                        ' Only the lower-bound box is refilled here from the value FiltroSelect
                        ' saved in view state.
                        If Not Me.ViewState(txtControl.ID) Is Nothing Then
                            txtControl.Text = Me.ViewState(txtControl.ID)
                        End If
                        txtControl2.CssClass = "reports-input"
                        txtControl2.EnableViewState = True
                        phRelatorioDinamico.Controls.Add(txtControl2)
                        phRelatorioDinamico.Controls.Add(New LiteralControl("</div></div>"))
                    End If
                    ' Fixed-value search builds a list whose ID is the raw field name;
                    ' FiltroSelect compares the selected value with that field using equality.
                    If CType(objDrFiltros("CAM_N_SEARCH_FILTRO"), Boolean) Then
                        phRelatorioDinamico.Controls.Add(New LiteralControl("<label>"))
                        bolHabilitaBusca = True

                        Dim cboControl As New DropDownList
                        Dim txtLabel As New Label
                        txtLabel.EnableViewState = False
                        txtLabel.Text = strAlias
                        txtLabel.CssClass = "labelItem"
                        phRelatorioDinamico.Controls.Add(txtLabel)
                        cboControl.ID = objDrFiltros("Name").ToString

                        'Carrega as configurações da Tabela
                        Dim objReports As New DLReports
                        Dim confReports As New confReports

                        'Carrega as informações do campo, para buscar o Alias da Tabela Original
                        Dim objCampos As New DLCampos
                        Dim confCampo As New confCampos
                        ' The field's configuration supplies cAlias, the name under which the
                        ' control is defined in the form's XML, where its item sources are listed.
                        confCampo = objCampos.GetInfo(Me.ID, Me.ViewState("intFormID"), objDrFiltros("Name"))

                        Dim objConfigStrPath As String = Ferramentas.Diretorios.GetPathName(Me.ViewState("intPortalID"), Me.ViewState("intAreaID"), Me.ViewState("intFormID"), GetUserId, Ferramentas.Diretorios.TipoArquivo.Config)
                        LoadDataSources(strConfXML, objConfigStrPath, confCampo.cAlias, cboControl)

                        'Ordenando a DropDown com o texto da mesma
                        Dim objArChar(cboControl.Items.Count - 1) As String

                        For idx As Integer = 0 To objArChar.Length - 1

                            ' Text and value are joined with "þ" so that sorting the joined
                            ' strings, which begin with the text, carries each value along with
                            ' its text; the loop below splits them back.
                            objArChar(idx) = cboControl.Items(idx).Text & "þ" & cboControl.Items(idx).Value
                        Next

                        Dim COrdena As New OrdenaDropDownList
                        Array.Sort(objArChar, COrdena)

                        cboControl.Items.Clear()
                        For idx As Integer = 0 To objArChar.Length - 1

                            cboControl.Items.Insert(idx, objArChar(idx).Split("þ")(0))
                            cboControl.Items(idx).Value = objArChar(idx).Split("þ")(1)

                        Next

                        Dim liTodos As New ListItem
                        liTodos.Text = "Todos"
                        liTodos.Value = 0

                        cboControl.Items.Insert(0, liTodos)
                        confCampo = Nothing
                        ' Restores the choice FiltroSelect saved in view state under the list's
                        ' ID.
                        If Not Me.ViewState(cboControl.ID) Is Nothing Then
                            If Me.ViewState(cboControl.ID) <> "" Then
                                cboControl.SelectedValue = Me.ViewState(cboControl.ID)
                            End If
                        End If
                        cboControl.CssClass = "reports-select"
                        cboControl.EnableViewState = True
                        phRelatorioDinamico.Controls.Add(cboControl)
                        phRelatorioDinamico.Controls.Add(New LiteralControl("</label>"))
                    End If
                    ' Free-text search: FiltroSelect turns a non-empty box into a case-insensitive
                    ' LIKE with wildcards on both sides.
                    If CType(objDrFiltros("CAM_N_SEARCH_BUSCA"), Boolean) Then
                        phRelatorioDinamico.Controls.Add(New LiteralControl("<label>"))
                        bolHabilitaBusca = True

                        Dim txtLabel As New Label
                        txtLabel.EnableViewState = False
                        txtLabel.Text = strAlias
                        txtLabel.CssClass = "labelItem"
                        phRelatorioDinamico.Controls.Add(txtLabel)
                        Dim txtControl As New TextBox
                        txtControl.ID = objDrFiltros("Name").ToString

                        'verificar se o campo e sensivel
                        If xmlConfig IsNot Nothing AndAlso xmlConfig.SelectSingleNode("*/Objetos") IsNot Nothing Then
                            For Each campoConfig As XmlNode In xmlConfig.SelectSingleNode("*/Objetos").ChildNodes
                                If (campoConfig.Name.Contains("TextBox") AndAlso campoConfig.SelectSingleNode("Apelido").InnerText = txtControl.ID) Then
                                    If Not (campoConfig.SelectSingleNode("ValidacaoCustomizada") Is Nothing) Then
                                        If (campoConfig.SelectSingleNode("ValidacaoCustomizada").InnerText.Equals("CNPJ", StringComparison.InvariantCultureIgnoreCase)) Then
                                            txtControl.Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                                            txtControl.Attributes.Add("onblur", "this.value = this.value.toUpperCase();")
                                            txtControl.MaxLength = 18
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If Not Me.ViewState(txtControl.ID) Is Nothing Then
                            txtControl.Text = Me.ViewState(txtControl.ID)
                        End If
                        txtControl.CssClass = "reports-Input"
                        txtControl.EnableViewState = True
                        phRelatorioDinamico.Controls.Add(txtControl)
                        phRelatorioDinamico.Controls.Add(New LiteralControl("</label>"))
                    End If

                End If
            End If

        Next

        ' Stored in view state so DecryptFields can still translate raw names to aliases on later
        ' requests.
        Me.FieldAlias = dictMapping

        ' The column loop ends every appended item with a comma, so the last one is removed here
        ' before FROM is added.
        If strFiltro.EndsWith(",") Then
            strFiltro = Left(strFiltro, strFiltro.Length - 1)
            strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 1)
        Else
            pnlErro.Visible = True
            lblErro.Text = MngGlossary.GetText("E10")
            Exit Sub
        End If
        ' WHERE is always appended; if no fixed filter follows, it is cut off again after the
        ' loop.
        strFiltro &= " FROM " & lblNomeTabela.Text & " WHERE "
        strFiltroSemAlias &= " FROM " & lblNomeTabela.Text & " WHERE "

        Dim I As Integer = 0
        Dim strNomeCompara As String = ""
        ' Fixed filters come in two kinds: a "%%gruposacesso%%" value becomes an IN list of the
        ' user's roles, chained with OR; any other value becomes UPPER(field) op UPPER(value),
        ' chained with AND.
        For Each drwFiltros As DataRow In objDtFiltros.Rows
            Dim strNomeCampo, strComparacao As String
            strNomeCampo = drwFiltros("FIL_C_CAM_C_ALIAS")
            strComparacao = drwFiltros("FIL_C_VALOR_COMPARACAO")


            ' Other %% placeholders are expanded by the context, design, environment and
            ' context-value replacers in that order.
            If strComparacao.Trim.ToLower <> "%%gruposacesso%%" AndAlso strComparacao.IndexOf("%%") <> -1 Then
                strComparacao = Library.Context.ReplaceContextStrs(strComparacao.Trim)
                strComparacao = ValdaRex.PortalCore.Render.ReplaceDesign(strComparacao)
                strComparacao = ValdaRex.PortalCore.Render.ReplaceEnvironment(strComparacao)
                strComparacao = Library.ContextManagement.ContextManager.ReplaceContextValues(strComparacao)
            End If

            If strComparacao.Trim.ToLower = "%%gruposacesso%%" Then

                ' The user's roles are joined with commas and inserted unquoted; a user with no
                ' roles gets "NULL", and IN (NULL) matches no row in SQL.
                Dim rolesEnumerator As IEnumerator = System.Web.Security.Roles.GetRolesForUser(CStr(GetUserId())).GetEnumerator()
                strComparacao = ""
                While rolesEnumerator.MoveNext() AndAlso rolesEnumerator.Current IsNot Nothing
                    strComparacao &= rolesEnumerator.Current & ","
                End While
                If strComparacao = String.Empty Then
                    strComparacao = "NULL,"
                End If

                If I = 0 Then
                    strComparacao = Left(strComparacao, strComparacao.Length - 1)

                    strFiltro = strFiltro & " (" & strNomeCampo & " IN (" & strComparacao & ")  OR "
                    strFiltroSemAlias = strFiltroSemAlias & " (" & strNomeCampo & " IN (" & strComparacao & ")  OR "
                Else
                    strComparacao = Left(strComparacao, strComparacao.Length - 1)

                    strFiltro = strFiltro & " " & strNomeCampo & " IN (" & strComparacao & ")  OR "
                    strFiltroSemAlias = strFiltroSemAlias & " " & strNomeCampo & " IN (" & strComparacao & ")  OR "

                End If
                I = I + 1

            Else
                ' A normal filter resets the role counter, so a later role filter opens a new
                ' group.
                If I > 0 Then
                    I = 0
                End If

                ' N inserts the value as is, D compares as dates, and T quotes the value with any
                ' single quotes doubled.
                Select Case drwFiltros("FIL_C_TIPO_COMPARACAO").ToString.Trim
                    Case "N"
                        strNomeCompara = " " & strComparacao

                    Case "D"
                        If conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OleDb Or _
                            conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OracleNative Then
                            If LCase(strComparacao) = "hoje" Then
                                strNomeCompara = " SYSDATE"
                            Else
                                ' CDate reads the value day first, and "MMM" uses the invariant
                                ' month abbreviations of the DateTimeFormatInfo installed in
                                ' Page_Load.
                                strNomeCompara = " TO_DATE('" & CDate(strComparacao).ToString("dd-MMM-yy") & "')"
                            End If
                            strNomeCampo = drwFiltros("FIL_C_CAM_C_ALIAS")
                        Else
                            If LCase(strComparacao) = "hoje" Then
                                strNomeCompara = " GETDATE()"
                            Else
                                strNomeCompara = " CONVERT(DATETIME, '" & strComparacao & "', 103)"
                            End If

                            ' On SQL Server both the column and the literal are converted with
                            ' style 103, so they are compared as dates rather than as text.
                            strNomeCampo = "CONVERT(DATETIME, " & drwFiltros("FIL_C_CAM_C_ALIAS") & ", 103)"
                        End If

                    Case "T"
                        strNomeCompara = " '" & strComparacao.Replace("'", "''") & "'"
                End Select
                strFiltro = strFiltro & "UPPER(" & strNomeCampo & ") " & drwFiltros("FIL_C_OPERACAO") & " UPPER(" & strNomeCompara & ") AND "
                strFiltroSemAlias = strFiltroSemAlias & "UPPER(" & strNomeCampo & ") " & drwFiltros("FIL_C_OPERACAO") & " UPPER(" & strNomeCompara & ") AND "

            End If
        Next
        ' If no filter was added the text ends in "WHERE " and those 6 characters are cut;
        ' otherwise the last 4 are cut, removing either "AND " or " OR ".
        If Right(strFiltro, 6) <> "WHERE " Then
            strFiltro = Left(strFiltro, strFiltro.Length - 4)
            strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 4)
        Else
            strFiltro = Left(strFiltro, strFiltro.Length - 6)
            strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 6)
        End If
        ' When the last filter was a role filter, its open group is closed; otherwise "AND ("
        ' sequences are collapsed to "AND ".
        If I > 0 Then
            strFiltro &= ") "
            strFiltroSemAlias &= ") "
        Else
            strFiltro = strFiltro.Replace("AND (", "AND ")
            strFiltroSemAlias = strFiltroSemAlias.Replace("AND (", "AND ")
        End If


        ' Visibility is set only on the first load; a control's Visible flag is kept in view
        ' state, so postbacks retain it.
        If Not Page.IsPostBack Then
            pnlSearchBox.Visible = bolHabilitaBusca
            phRelatorioDinamico.Visible = bolHabilitaBusca
            btnBusca.Visible = bolHabilitaBusca
        End If

        'Atenção: se haverá pesquisa ou não, então se existem filtros ou não, ou bem se foi solicitada via botão. Se não há pesquisa ou não foi solicitada, buscamos normal...
        If (Not bolHabilitaBusca) OrElse (hidBusca.Value = "true") OrElse GetMetaValue("listonload") Then
            Busca()
        End If

    End Sub

    ''' <summary>
    ''' Stored in view state; the getter returns a new empty list when nothing was saved, so callers
    ''' never get Nothing.
    ''' </summary>
    Public Property SensibleFields As IEnumerable(Of String)
        Get
            If Me.ViewState("SensibleFields") Is Nothing Then
                Return New List(Of String)
            Else
                Return Me.ViewState("SensibleFields")
            End If
        End Get
        Set(value As IEnumerable(Of String))
            Me.ViewState.Add("SensibleFields", value)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns a new empty dictionary when nothing was saved, and changes made to that
    ''' instance are not persisted; only the setter writes view state.
    ''' </summary>
    Public Property FieldAlias As Dictionary(Of String, String)
        Get
            If Me.ViewState("FieldAlias") Is Nothing Then
                Return New Dictionary(Of String, String)
            Else
                Return Me.ViewState("FieldAlias")
            End If
        End Get
        Set(value As Dictionary(Of String, String))
            Me.ViewState.Add("FieldAlias", value)
        End Set
    End Property

    ''' <summary>
    ''' Collects the Apelido of every configured object whose Sensivel element converts to True;
    ''' CBool throws on text that is not a boolean, and a Nothing document yields an empty list.
    ''' </summary>
    Public Sub LoadSensibleFields(xmlConfig As XmlDocument)
        Dim objConfig As XmlDocument = xmlConfig

        Dim strFields As New List(Of String)

        'Cycle thru objects
        If objConfig IsNot Nothing AndAlso objConfig.SelectSingleNode("*/Objetos") IsNot Nothing Then
            For Each controlConfig As XmlNode In objConfig.SelectSingleNode("*/Objetos").ChildNodes
                Dim objAlias As XmlNode = controlConfig.SelectSingleNode("Apelido")
                Dim objItemSensivel As XmlNode = controlConfig.SelectSingleNode("Sensivel")
                If objAlias IsNot Nothing AndAlso objItemSensivel IsNot Nothing AndAlso CBool(objItemSensivel.InnerText) Then
                    strFields.Add(objAlias.InnerText)
                End If
            Next
        End If

        ' Assigned on every load, so view state always reflects the configuration file as read in
        ' this request.
        Me.SensibleFields = strFields

    End Sub

    ''' <summary>
    ''' Method for popoulation a control (DropDownlist,RadioList,etc) items
    ''' </summary>
    ''' <param name="strXmlConfig">XML form configuration file path</param>
    ''' <param name="strXmlProc">xml procedure data sources path</param>
    ''' <param name="strControl">control name</param>
    ''' <param name="objControl">control Object</param>
    Public Sub LoadDataSources(ByVal strXmlConfig As String, _
                                ByVal strXmlProc As String, _
                                ByVal strControl As String, _
                                ByRef objControl As DropDownList)
        ' Finds the configured object whose Apelido matches strControl, fills the list from each
        ' referenced data source (a procedure or an XML file) defined in strXmlProc, then appends
        ' the object's static Items.
        Dim objXmlProc As New XmlDocument
        Dim objXmlConfig As New XmlDocument
        objXmlConfig.Load(strXmlConfig)

        Dim nodeField As XmlNode
        Dim nodeProcDataSource As XmlNode

        Dim listControl As XmlNodeList = objXmlConfig.SelectNodes("*/Objetos/*[Apelido='" & strControl & "']")

        If listControl.Count > 0 Then
            ' The first match's element name becomes the path, so Procedure nodes under every
            ' sibling object with that same element name are processed.
            For Each nodeField In objXmlConfig.SelectNodes("*/Objetos/" & listControl.Item(0).Name & "/Procedure")
                If Not objControl Is Nothing AndAlso
                    Not objControl.GetType.GetProperty("DataSource") Is Nothing Then
                    If Not nodeField("NomeProcedure") Is Nothing AndAlso nodeField("NomeProcedure").InnerText <> "" Then
                        ' The data-source file is reloaded for each Procedure node, and only
                        ' sources whose TYPE is PROCEDURE or XML are handled.
                        objXmlProc.Load(strXmlProc)
                        nodeProcDataSource = objXmlProc.SelectSingleNode("*/DATASOURCE[@NAME='" & nodeField("NomeProcedure").InnerText & "']")
                        If Not nodeProcDataSource Is Nothing Then
                            If nodeProcDataSource.Attributes("TYPE").Value = "PROCEDURE" Then
                                LoadDataSourceProc(objControl, nodeField, nodeProcDataSource)
                            ElseIf nodeProcDataSource.Attributes("TYPE").Value = "XML" Then
                                LoadDataSourceXml(objControl, nodeField, nodeProcDataSource, objXmlProc)
                            End If
                        End If
                    End If
                End If
            Next nodeField

            ' Static items are appended after the data-source items; LoadDataSourceProc clears the
            ' list first, so these always end up last.
            For Each nodeItem As XmlNode In objXmlConfig.SelectNodes("*/Objetos/" & listControl.Item(0).Name & "/Items")
                For I As Integer = 0 To nodeItem.ChildNodes.Count - 1
                    Dim objNewItem As New ListItem
                    objNewItem.Text = nodeItem.ChildNodes(I).InnerText
                    objNewItem.Value = nodeItem.ChildNodes(I).Attributes("Value").Value
                    'add text item
                    objControl.Items.Add(objNewItem)
                Next

            Next

        End If
    End Sub

    ''' <summary>
    ''' Adds an item through reflection only when the control has an Items property of type
    ''' ListItemCollection; any other control is left unchanged without error.
    ''' </summary>
    Private Sub ControlAddItem(ByVal Control As Object, ByVal Value As String, ByVal Text As String)
        If Not Control Is Nothing AndAlso Not Control.GetType.GetProperty("Items") Is Nothing Then
            If Control.GetType.GetProperty("Items").PropertyType Is GetType(ListItemCollection) Then
                Dim items As ListItemCollection = CType(Control.GetType.GetProperty("Items").GetValue(Control, Nothing), ListItemCollection)
                Dim objNewItem As New ListItem
                objNewItem.Text = Text
                objNewItem.Value = Value
                items.Add(objNewItem)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Populate control from procedure
    ''' </summary>
    ''' <param name="Control"></param>
    ''' <param name="XmlNodeConfig"></param>
    ''' <param name="XmlNodeProc"></param>
    Private Sub LoadDataSourceProc(ByVal Control As DropDownList, ByVal XmlNodeConfig As XmlNode, ByVal XmlNodeProc As XmlNode)
        ' Items are cleared even when the procedure returns Nothing or no rows, so a failed source
        ' leaves the list empty.
        Dim dt As DataTable = GetXmlProc(XmlNodeProc)
        Control.Items.Clear()
        'configdropdown and bind
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            If Not XmlNodeConfig("ParametroSaidaValue") Is Nothing AndAlso XmlNodeConfig("ParametroSaidaValue").InnerText.Trim <> "" Then
                ' The value and text field names come from the configuration node; a missing or
                ' blank entry leaves the list's current setting in place.
                Control.GetType.GetProperty("DataValueField").SetValue(Control, XmlNodeConfig("ParametroSaidaValue").InnerText, Nothing)
            End If
            If Not XmlNodeConfig("ParametroSaidaText") Is Nothing AndAlso XmlNodeConfig("ParametroSaidaText").InnerText.Trim <> "" Then
                Control.GetType.GetProperty("DataTextField").SetValue(Control, XmlNodeConfig("ParametroSaidaText").InnerText, Nothing)
            End If
            Control.GetType.GetProperty("DataSource").SetValue(Control, dt, Nothing)
            Control.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Runs the procedure named in the NAME attribute, keeping only the text before " (", so "List
    ''' (a, b)" runs "List"; PARAMETERS is split on semicolons, and Nothing is returned when
    ''' execution fails.
    ''' </summary>
    Private Function GetXmlProc(ByVal XmlNodeProc As XmlNode) As DataTable
        Dim dt As DataTable = Nothing
        Dim parameters As New ArrayList
        If Not XmlNodeProc Is Nothing Then
            Dim conn As String = XmlNodeProc.Attributes("CONNECTION").Value
            Dim procedureName As String = Split(XmlNodeProc.Attributes("NAME").Value, " (")(0)
            If Not XmlNodeProc.Attributes("PARAMETERS") Is Nothing AndAlso XmlNodeProc.Attributes("PARAMETERS").InnerText.Trim <> "" Then
                parameters.AddRange(XmlNodeProc.Attributes("PARAMETERS").Value.Split(";"))
            End If
            Try
                dt = DataTools.Execute(conn, procedureName, parameters)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorException, "SeldaNia.UI.RelatorioDinamico.GetXmlProc", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Method for populate controls from xml (no _dss file)
    ''' </summary>
    ''' <param name="Control"></param>
    ''' <param name="XmlNodeConfig"></param>
    ''' <param name="XmlNodeProc"></param>
    ''' <param name="XmlDataSources"></param>
    Private Sub LoadDataSourceXml(ByRef Control As Object, _
                                    ByVal XmlNodeConfig As XmlNode, _
                                    ByVal XmlNodeProc As XmlNode, _
                                    ByVal XmlDataSources As XmlDocument)
        ' Loads the XML file named by the data source from the form's directory, evaluates one
        ' XPath for values and one for texts, and pairs the results by position.
        Dim objXmlProc As New XmlDocument

        objXmlProc.Load(Ferramentas.Diretorios.GetPathName(Me.ViewState("intPortalID"), Me.ViewState("intAreaID"), Me.ViewState("intFormID"), GetUserId, True) & XmlNodeProc.Attributes("NAME").Value)

        If Not objXmlProc Is Nothing Then
            Dim DataValueField = objXmlProc.CreateNavigator.Select(XmlNodeConfig("ParametroSaidaValue").InnerText)
            Dim DataTextField = objXmlProc.CreateNavigator.Select(XmlNodeConfig("ParametroSaidaText").InnerText)
            Dim strDataTextField As String

            While DataValueField.MoveNext()
                strDataTextField = "(null)"
                ' If the text results run out before the values, the remaining items get "(null)"
                ' as text; 3 values with 2 texts give "(null)" for the third.
                If DataTextField.CurrentPosition < DataTextField.Count AndAlso DataTextField.MoveNext Then
                    strDataTextField = DataTextField.Current.Value
                End If
                ControlAddItem(Control, DataValueField.Current.Value, strDataTextField)
            End While
        End If

    End Sub

    ''' <summary>
    ''' Returns the display type of a form field as configured in the form's XML, preferring
    ''' TipoCampoDescr over TipoCampo; the result is empty for sensitive fields, unknown fields or
    ''' any error, and each call reloads the report, the form and the XML file.
    ''' </summary>
    Private Function TipoCampo(ByVal strCampo As String) As String
        Dim result As String = ""

        'Retorna o Tipo de campo
        Try
            Dim objReports As New DLReports
            Dim confReports As New confReports
            confReports = objReports.GetInfo(Me.ID)

            Dim objDLFormulario As New DLFormulario
            Dim objConfFormulario As New confFormulario
            objConfFormulario = objDLFormulario.GetInfo_FormID(confReports.ForNCodigo, GetUserId)
            Dim strXmlCfg As String = Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, confReports.ForNCodigo, GetUserId, Ferramentas.Diretorios.TipoArquivo.WFReport)
            Dim xmlConfig As New XmlDocument
            xmlConfig.Load(strXmlCfg)

            Dim listControl As XmlNodeList = xmlConfig.SelectNodes("*/Objetos/*[Apelido='" & strCampo & "']")
            If listControl.Count > 0 Then
                If (Not listControl.Item(0)("TipoCampoDescr") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(listControl.Item(0)("TipoCampoDescr").InnerText)) Then
                    result = listControl.Item(0)("TipoCampoDescr").InnerText
                Else
                    ' A field without a TipoCampo element throws here, and the Catch turns that
                    ' into an empty type.
                    result = listControl.Item(0)("TipoCampo").InnerText
                End If

                If Not listControl.Item(0)("Sensivel") Is Nothing AndAlso CBool(listControl.Item(0)("Sensivel").InnerText) Then
                    result = ""
                End If
            Else
                result = ""
            End If
            objConfFormulario = Nothing
            listControl = Nothing
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorException, "SeldaNia.UI.RelatorioDinamico.TipoCampo", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
            result = ""
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Prepares the table to bind: SumColumn only turns on the grid footer (ItemDataBound computes
    ''' it), while SumRow adds a TOTAL column holding each row's sum of the columns after the first.
    ''' </summary>
    Private Function SomaLinhas(ByVal dtResposta As DataTable) As DataTable
        'Esse método procura apenas valores numéricos no resultado do procedimento e soma as linhas...
        Dim BaseTable As DataTable
        ' Busca reads the result's DataSet for Session, so a loose table is wrapped in a new
        ' DataSet (the same table object, which therefore gains TOTAL itself); a table already in
        ' a DataSet is worked on as a copy.
        If dtResposta.DataSet Is Nothing Then
            Dim DataSetResp = New DataSet()
            DataSetResp.Tables.Add(dtResposta)
            BaseTable = DataSetResp.Tables(0)
        Else
            BaseTable = dtResposta.DataSet.Copy.Tables(0)
        End If

        Dim somaValor As Decimal = 0
        Dim jaTotal As Boolean = False
        Dim sumTypeValue = GetMetaValue("sumtype")
        If sumTypeValue = SumType.SumColumn Then
            Me.dtgRelatorio.ShowFooter = True
        ElseIf sumTypeValue = SumType.SumRow Then
            For i As Integer = 0 To dtResposta.Rows.Count - 1
                ' Starting at 1 skips the first column, the codAutSys key for form reports.
                For j As Integer = 1 To dtResposta.Columns.Count - 1
                    ' Numbers, DBNull, blanks and "&nbsp;" take part in the sum; any other text
                    ' resets it and stops the row, so [key, 2, "", 3] gets TOTAL 5 while [key, 2,
                    ' "abc", 3] gets none.
                    If IsDBNull(dtResposta.Rows(i)(j)) OrElse IsNumeric(dtResposta.Rows(i)(j)) _
                    OrElse dtResposta.Rows(i)(j).Trim = "" OrElse dtResposta.Rows(i)(j).Trim = "&nbsp;" Then
                        Dim numberToAdd As Decimal = 0
                        If Not IsDBNull(dtResposta.Rows(i)(j)) AndAlso
                           dtResposta.Rows(i)(j).ToString.Trim <> "" AndAlso
                           dtResposta.Rows(i)(j).ToString.Trim <> "&nbsp;" Then
                            numberToAdd = CDec(dtResposta.Rows(i)(j))
                        End If
                        somaValor += numberToAdd
                    Else
                        somaValor = 0
                        Exit For
                    End If
                Next
                ' The TOTAL column is created on the first row with a non-zero sum; rows before it
                ' and rows summing to zero keep an empty cell.
                If somaValor <> 0 Then
                    If Not jaTotal Then
                        BaseTable.Columns.Add(New DataColumn("TOTAL"))
                        jaTotal = True
                    End If
                    BaseTable.Rows(i)(BaseTable.Columns.Count - 1) = somaValor
                    somaValor = 0
                End If
            Next
        End If
        Return BaseTable
    End Function

    ''' <summary>
    ''' Appends the search-box filters, adds ORDER BY from field positions, fetches one page through
    ''' ROW_NUMBER when paging is on, loads unpaged chart data, stores results in Session, binds the
    ''' grid, then applies row permissions, column widths and the chart; isExporting also fetches an
    ''' unpaged, decrypted copy for Session.
    ''' </summary>
    Public Sub Busca(Optional ByVal isExporting As Boolean = False)
        ' FiltroSelect first strips any earlier ORDER BY, so running Busca again in the same
        ' request does not stack ORDER BY clauses.
        FiltroSelect()

        Dim dtResult As New DataTable
        Dim objConfCampos As New DLCampos
        Dim objConfReports As New DLReports

        'Inclusão de Order By campos sort <> 0
        If InStr(strFiltro, "ORDER BY") <= 0 Then
            Dim dt As DataTable = objConfCampos.List(Me.ID)
            dt.DefaultView.Sort = "CAM_N_POSICAO"
            dt.DefaultView.RowFilter = "CAM_N_POSICAO > 0"

            If dt.DefaultView.Count > 0 Then
                strFiltro &= " ORDER BY "
                strFiltroSemAlias &= " ORDER BY "

                For i As Integer = 0 To dt.DefaultView.Count - 1
                    strFiltro &= dt.DefaultView(i)("Name") & ", "
                    strFiltroSemAlias &= dt.DefaultView(i)("Name") & ", "
                Next
                strFiltro = Left(strFiltro, strFiltro.Length - 2)
                strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 2)
            End If
        End If

        ' Custom paging: the count comes from a separate COUNT query, and only the requested page
        ' is selected through a CTE numbered with ROW_NUMBER.
        If dtgRelatorio.PageSize > 0 AndAlso dtgRelatorio.AllowPaging Then
            ' The select list is everything before the first " FROM "; FROM, WHERE and ORDER BY
            ' are taken separately so they can be placed inside the CTE.
            Dim selectSQL As String = strFiltro.Substring(0, strFiltro.IndexOf(" FROM "))
            Dim fromSQL As String = String.Format(" FROM {0}", lblNomeTabela.Text)
            Dim whereSQL As String = String.Empty

            If InStr(strFiltro, " WHERE ") > 0 Then
                If InStr(strFiltro, "ORDER BY") > 0 Then
                    whereSQL = " WHERE" & Library.Text.GetEnclosedContent(strFiltro, " WHERE", " ORDER BY", 0, False)
                Else
                    whereSQL = strFiltro.Substring(strFiltro.IndexOf(" WHERE"))
                End If

            End If

            Dim orderbySQL As String
            If InStr(strFiltro, "ORDER BY") > 0 Then
                orderbySQL = strFiltro.Substring(strFiltro.IndexOf("ORDER BY"))
            Else
                ' ROW_NUMBER needs an ORDER BY in its OVER clause, so the key column is used when
                ' no field has a position.
                orderbySQL = "ORDER BY CodigoAutomatico"
            End If

            Dim dtPages As DataTable = objConfReports.ListRespostaRelatorio(String.Format("SELECT COUNT (*) {0} {1}", fromSQL, whereSQL))
            dtgRelatorio.AllowCustomPaging = True
            ' VirtualItemCount lets the grid draw a pager for all rows while it holds only the
            ' current page.
            dtgRelatorio.VirtualItemCount = CType(dtPages(0)(0), Integer)

            Dim sbQuery As New System.Text.StringBuilder
            Dim requestedPage As Integer = dtgRelatorio.CurrentPageIndex + 1

            sbQuery.AppendLine("Declare @Start INT")
            sbQuery.AppendLine("Declare @End INT")
            ' PageSize 10 with CurrentPageIndex 2 gives requestedPage 3, @Start 20 and @End 30,
            ' selecting rows 21 to 30.
            sbQuery.AppendFormat("SELECT @Start = {0},@End = {1};", dtgRelatorio.PageSize * (requestedPage - 1), dtgRelatorio.PageSize * requestedPage)
            sbQuery.AppendLine("")
            sbQuery.AppendLine(";WITH PagedContent AS")
            sbQuery.AppendFormat("( {0}", selectSQL)
            sbQuery.AppendLine("")
            sbQuery.AppendFormat(",ROW_NUMBER() OVER ({0}) AS RowNumber", orderbySQL)
            sbQuery.AppendLine("")
            sbQuery.AppendLine(fromSQL)
            sbQuery.AppendLine(whereSQL)
            sbQuery.AppendLine(")")
            ' SELECT * also returns RowNumber as the last column; ItemDataBound hides that last
            ' cell for paged form reports.
            sbQuery.AppendLine("SELECT * FROM PagedContent")
            sbQuery.AppendLine("WHERE RowNumber > @Start AND RowNumber <= @End")

            dtResult = objConfReports.ListRespostaRelatorio(sbQuery.ToString)
        Else
            dtResult = objConfReports.ListRespostaRelatorio(strFiltro)
        End If

        ' The chart always gets the full, unpaged result, without aliases.
        If ChartEnabled Then
            Dados = objConfReports.ListRespostaRelatorio(strFiltroSemAlias)
        End If


        ' The grid starts hidden with message E11; both are reversed below only when rows came
        ' back.
        dtgRelatorio.Visible = False
        pnlErro.Visible = True
        lblErro.Text = MngGlossary.GetText("E11")

        'Tem Resultado
        'Como a exportação agora ocorre após o bind no DadaGrid, precisaremos buscar sem o ajuste para "&nbps;" exceto quando exportar...
        Dim dtResultSomado, dtResultSomadoParaExportar As New DataTable
        ' Export re-runs the unpaged query so the exported data holds every row, not only the page
        ' on screen.
        If isExporting Then
            dtResultSomadoParaExportar = objConfReports.ListRespostaRelatorio(strFiltro)
        End If
        If Not dtResult.Rows.Count = 0 Then
            dtResultSomado = SomaLinhas(dtResult)
            Dim confReports = New confReports

            Dim objReports As New DLReports
            confReports = objReports.GetInfo(Me.ID)
            Session.Add("Title", confReports.Titulo)

            If isExporting Then
                ' For export the copy is decrypted before the row totals are added, and that
                ' result replaces what Session would otherwise hold.
                DecryptFields(dtResultSomadoParaExportar)
                Session.Add("DTResult", SomaLinhas(dtResultSomadoParaExportar).DataSet)
            Else
                Session.Add("DTResult", dtResultSomado.DataSet)
            End If

            ' Page_PreRender hands this DataSet to the export controls when an export is in
            ' progress.
            Me._DSResult = dtResultSomado.DataSet

            MakeFilterSession()

            ' Session holds the same DataSet object, so this decryption is also visible through
            ' the session entry.
            DecryptFields(dtResultSomado)

            dtgRelatorio.DataSource = dtResultSomado
            dtgRelatorio.DataBind()

            dtgRelatorio.Visible = True
            pnlErro.Visible = False

            Dim objConfCampos2 As New DLCampos
            Dim objConfReports2 As New DLReports
            Dim objConfCampo As New confCampos

            Dim confReports2 = New confReports
            confReports2 = objConfReports2.GetInfo(Me.ID)
            ' se o usuário fizer parte do grupo de acesso da aba lista de edição
            Dim bolIsInRoleEdit As Boolean = False
            ' se o usuário fizer parte do grupo de acesso da aba exclusão
            Dim bolIsInRoleDel As Boolean = False

            ' Column 0 (delete) and column 1 (edit) are shown only to members of the report's
            ' exclusion and edit role lists.
            bolIsInRoleEdit = ValdaRex.PortalCore.Security.User.IsInRoles(confReports2.Listaedicao, True, False)
            bolIsInRoleDel = ValdaRex.PortalCore.Security.User.IsInRoles(confReports2.ListaExclusao, True, False)

            dtgRelatorio.Columns(0).Visible = bolIsInRoleDel
            dtgRelatorio.Columns(1).Visible = bolIsInRoleEdit
            Dim intFixedColumns As Integer = 5
            If Not bolMostraCodigo Then
                intFixedColumns = intFixedColumns - 1
            End If

            Dim bolHasColumn As Boolean = False
            For I As Integer = 0 To dtgRelatorio.Items(0).Cells.Count - intFixedColumns
                'checking at least one column is visible to the user
                If (bolMostraCodigo AndAlso dtResultSomado.Columns(I).Caption = "codigoAutomatico") OrElse _
                    dtResultSomado.Columns(I).Caption <> "codigoAutomatico" Then
                    bolHasColumn = True
                End If

                Dim columnCaption As String = dtResultSomado.Columns(I).Caption
                'When showed with sort, a view of SearchFilters view is displayed. This view has "Codaut" as codautSys instead of CodigoAutomatico, so it fails
                'to find width information
                If columnCaption = "codAutSys" Then
                    columnCaption = "CodigoAutomatico"
                End If
                objConfCampo = objConfCampos2.GetInfo_Apelido(Me.ID, confReports2.ForNCodigo, columnCaption)
                If objConfCampo.Width > 0 Then
                    dtgRelatorio.Items(0).Cells(I + 3).Width = Unit.Percentage(objConfCampo.Width)
                End If
            Next

            If Not bolHasColumn Then
                dtgRelatorio.Visible = False
                pnlErro.Visible = True
                lblErro.Text = MngGlossary.GetText("E12")
            End If


            'Atribuindo visibilidade ao gráfico (Através de metadado)
            If confReports2.ExibeGrafico Then
                pnlReport.Visible = True
                BindChart(confReports2, Dados)
            Else
                pnlReport.Visible = False
            End If

        Else
            ' dtResultSomado is still the fresh empty table in this branch, so the empty result is
            ' always bound and the grid shows no rows.
            If (dtResultSomado.Rows.Count = 0) Then
                pnlReport.Visible = False
                DecryptFields(dtResult)
                dtgRelatorio.DataSource = dtResult
                dtgRelatorio.DataBind()
            End If
        End If
    End Sub

    Private Sub DecryptFields(ByRef baseTable As DataTable)
        If Not (SensibleFields Is Nothing) AndAlso SensibleFields.Any Then
            For Each row As DataRow In baseTable.Rows
                For Each fieldName As String In SensibleFields
                    If FieldAlias.ContainsKey(fieldName) Then
                        fieldName = FieldAlias(fieldName)
                    End If
                    If baseTable.Columns.Contains(fieldName) AndAlso row(fieldName).ToString.StartsWith("!@9!") Then
                        Dim DecryptedValue As String = Library.Encryption.Decrypt(row(fieldName))
                        ' Numeric text is kept as text even when IsDate would accept it, so
                        ' decrypted numbers are not turned into dates.
                        If IsDate(DecryptedValue) AndAlso Not IsNumeric(DecryptedValue) Then
                            row(fieldName) = CDate(DecryptedValue)
                        Else
                            row(fieldName) = DecryptedValue
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Numeric text is inserted as it is; anything else is quoted with single quotes doubled, so
    ''' "it's" becomes 'it''s'.
    ''' </summary>
    Private Function SqlValue(ByVal value As String) As String
        If IsNumeric(value) Then
            Return value
        End If
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    Private Sub FiltroSelect()
        ' Antes de executar o filtro, tiramos o ORDER BY que estava ja inserido anteriormente.
        Dim intSubstring As Integer = strFiltro.IndexOf("ORDER BY")

        ' The test is > 0 because IndexOf returns -1 when ORDER BY is absent, and the query never
        ' starts with it.
        If intSubstring > 0 Then
            strFiltro = Left(strFiltro, intSubstring)
        End If

        intSubstring = strFiltroSemAlias.IndexOf("ORDER BY")

        If intSubstring > 0 Then
            strFiltroSemAlias = Left(strFiltroSemAlias, intSubstring)
        End If

        Dim I As Integer = 0
        Dim strConnAlias As String = Constantes.GetConnectionAlias
        Dim conn As ConnectionString.Connection = New ConnectionString.Connection(strConnAlias)

        For I = 0 To phRelatorioDinamico.Controls.Count - 1
            If phRelatorioDinamico.Controls(I).GetType.Name = "TextBox" Then
                If Not CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text = "" Then

                    ' The first condition opens WHERE and later ones use AND; the search is
                    ' case-insensitive and looks anywhere in the text, so the WHERE left by the
                    ' fixed filters counts.
                    If InStr(1, strFiltro, "WHERE", CompareMethod.Text) > 0 Then
                        strFiltro &= " AND "
                        strFiltroSemAlias &= " AND "
                    Else
                        strFiltro &= " WHERE "
                        strFiltroSemAlias &= " WHERE "
                    End If

                    If CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID.EndsWith("@@1") Then
                        ' The field name is everything before the first "@", so "Valor@@1" gives
                        ' "Valor".
                        Dim intPosition As Integer = InStr(1, CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID, "@")
                        Dim strNomeCampo As String = Mid(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID, 1, intPosition - 1)

                        'Se for data filtra mais (para não interferir com os outros filtros)
                        'verifica o tipo de provider
                        If IsDate(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) Then
                            Dim strDate As Date = CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text
                            If strDate <= Date.MinValue Then
                                strDate = Date.MinValue
                            End If
                            If strDate >= Date.MaxValue Then
                                strDate = Date.MaxValue
                            End If
                            If conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OleDb Or _
                            conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OracleNative Then
                                strFiltro &= " TO_DATE(" & strNomeCampo & ", 'DD-mm-YY') >= TO_DATE('" & strDate.ToString("dd-MM-yy") & "', 'DD-mm-YY') "
                                strFiltroSemAlias &= " TO_DATE(" & strNomeCampo & ", 'DD-mm-YY') >= TO_DATE('" & strDate.ToString("dd-MM-yy") & "', 'DD-mm-YY') "

                            Else
                                ' Concatenating the Date uses the thread culture's general format,
                                ' dd/MM/yyyy followed by the time, which CONVERT style 103 reads
                                ' back.
                                strFiltro &= " CONVERT(datetime, " & strNomeCampo & ", 103) >= CONVERT(datetime,  '" & strDate & "', 103) "
                                strFiltroSemAlias &= " CONVERT(datetime, " & strNomeCampo & ", 103) >= CONVERT(datetime,  '" & strDate & "', 103) "

                            End If

                        Else
                            strFiltro &= " " & strNomeCampo & " "
                            strFiltro &= " >= " & SqlValue(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) & " "
                            strFiltroSemAlias &= " " & strNomeCampo & " "
                            strFiltroSemAlias &= " >= " & SqlValue(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) & " "

                        End If
                    ElseIf CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID.EndsWith("@@2") Then
                        Dim intPosition As Integer = InStr(1, CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID, "@")
                        Dim strNomeCampo As String = Mid(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID, 1, intPosition - 1)

                        'Se for data filtra mais (para não interferir com os outros filtros)
                        'verifica o tipo de provider
                        If IsDate(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) Then
                            Dim strDate As Date = CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text
                            If strDate <= Date.MinValue Then
                                strDate = Date.MinValue
                            End If
                            If strDate >= Date.MaxValue Then
                                strDate = Date.MaxValue
                            End If

                            If conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OleDb Or _
                            conn.ProviderType = Providers.ConnectionStringProvider.ProviderTypes.OracleNative Then
                                strFiltro &= " TO_DATE(" & strNomeCampo & ", 'DD-mm-YY') <= TO_DATE('" & strDate.ToString("dd-MM-yy") & "', 'DD-mm-YY') "
                                strFiltroSemAlias &= " TO_DATE(" & strNomeCampo & ", 'DD-mm-YY') <= TO_DATE('" & strDate.ToString("dd-MM-yy") & "', 'DD-mm-YY') "
                            Else
                                strFiltro &= " CONVERT(datetime, " & strNomeCampo & ", 103) <= CONVERT(datetime,  '" & strDate & "', 103)"
                                strFiltroSemAlias &= " CONVERT(datetime, " & strNomeCampo & ", 103) <= CONVERT(datetime,  '" & strDate & "', 103)"
                            End If
                        Else
                            strFiltro &= " " & strNomeCampo & " "
                            strFiltro &= " <= " & SqlValue(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) & " "
                            strFiltroSemAlias &= " " & strNomeCampo & " "
                            strFiltroSemAlias &= " <= " & SqlValue(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text) & " "
                        End If
                    Else
                        ' The text is wrapped in % on both sides and compared under UPPER, so the
                        ' match is case-insensitive and any % or _ typed by the user also acts as
                        ' a wildcard.
                        strFiltro &= "UPPER(" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID & ") LIKE UPPER('%" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text.Replace("'", "''") & "%')"
                        strFiltroSemAlias &= "UPPER(" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID & ") LIKE UPPER('%" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text.Replace("'", "''") & "%')"

                    End If

                End If
                ' Salvando na ViewState
                Me.ViewState(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID) =
                    CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text

            ElseIf phRelatorioDinamico.Controls(I).GetType.Name = "DropDownList" Then

                If CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).SelectedIndex > 0 Then
                    If InStr(1, strFiltro, "WHERE", CompareMethod.Text) > 0 Then
                        strFiltro &= " AND "
                        strFiltroSemAlias &= " AND "
                    Else
                        strFiltro &= " WHERE "
                        strFiltroSemAlias &= " WHERE "
                    End If

                    strFiltro &= "UPPER(" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).ID & ") = UPPER('" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).SelectedValue.Replace("'", "''") & "')"
                    strFiltroSemAlias &= "UPPER(" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).ID & ") = UPPER('" & CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).SelectedValue.Replace("'", "''") & "')"
                End If

                ' Salvando na ViewState
                Me.ViewState(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).ID) = _
                    CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.DropDownList).SelectedValue
            End If
        Next

    End Sub

    Public Function ExecutaProcedure(ByVal pstrNome As String, ByVal pstrParametros As String) As DataSet
        Try
            Dim strConnAlias As String = Constantes.GetConnectionAlias
            Dim conn As ConnectionString.Connection = New ConnectionString.Connection(strConnAlias)
            If conn.ProviderType <> Providers.ConnectionStringProvider.ProviderTypes.MssqlNative _
                And conn.ProviderType <> Providers.ConnectionStringProvider.ProviderTypes.Mssql Then
                Throw New Exception("Procedures are only implemented for SQLServer databases")
            End If

            ' The connection is not opened explicitly; SqlDataAdapter.Fill opens a closed
            ' connection and closes it again.
            Dim objSqlConn As New System.Data.SqlClient.SqlConnection(conn.ConnectionString)
            Dim strQuery As String = "EXECUTE " & pstrNome
            'Verifica se existe parametros.
            If pstrParametros <> "" Then
                pstrParametros = Replace(LCase(pstrParametros), "usuario", GetUserId)       'Parametro USUARIO
                pstrParametros = Replace(LCase(pstrParametros), "data", Date.Now.ToShortDateString)       'Parametro DATA
                strQuery = strQuery & " " & pstrParametros
            End If
            Dim objSqlCmd As New System.Data.SqlClient.SqlCommand(strQuery, objSqlConn)
            objSqlCmd.CommandType = CommandType.Text
            Dim objSqlDapt As New System.Data.SqlClient.SqlDataAdapter(objSqlCmd)

            Dim objDts As New DataSet

            objSqlDapt.Fill(objDts)
            Return objDts

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ErrorException, "SeldaNia.UI.RelatorioDinamico.ExecutaProcedure", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
            Return Nothing
        End Try
    End Function

#End Region

#Region " DLC Grid Buscar "

    ''' <summary>
    ''' The new page index must be set before re-querying, because Busca computes the page window
    ''' from CurrentPageIndex.
    ''' </summary>
    Private Sub dtgRelatorio_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dtgRelatorio.PageIndexChanged
        dtgRelatorio.CurrentPageIndex = e.NewPageIndex

        If lblTipoRelatorio.Text = "P" Then
            BuscaRelatorioProcedure()
        Else
            FiltroSelect()
            Busca()
        End If
    End Sub

    ''' <summary>
    ''' The command argument is the codAutSys value set in ItemDataBound; the row is deleted by
    ''' CampoChave and the grid re-queried.
    ''' </summary>
    Private Sub dtgRelatorio_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dtgRelatorio.ItemCommand
        If e.CommandName = "Excluir" Then
            Dim objReports As New DLReports
            objReports.DelRegistroForm(lblNomeTabela.Text, CampoChave, e.CommandArgument, GetUserId)
            Busca()
        End If
    End Sub

    ''' <summary>
    ''' Adjusts each grid row: header CSS classes, image cells, action links, column totals in the
    ''' footer, and hiding of the preview and key cells.
    ''' </summary>
    Private Sub dtgRelatorio_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dtgRelatorio.ItemDataBound
        If lblTipoRelatorio.Text.Equals("F") Then
            ' In paged form reports the last cell holds RowNumber from the paging query, so it is
            ' hidden.
            If dtgRelatorio.PageSize > 0 AndAlso dtgRelatorio.AllowPaging Then
                If e.Item.Cells IsNot Nothing AndAlso e.Item.Cells.Count > 4 Then
                    e.Item.Cells(e.Item.Cells.Count - 1).Visible = False
                End If
            End If
        End If

        If e.Item.ItemType = ListItemType.Header Then
            AddCustonCssClassOnHeaderGrid(e)
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'imagem na grid
            If Library.Settings.GetSetting(Of Integer)("SeldaNia.HabilitaImagem", 0) = 1 Then
                Dim strTagImg As String = ""
                If IsNumeric(Library.Settings.GetSetting(Of Integer)("SeldaNia.AlturaImagem", 0)) Then
                    If Library.Settings.GetSetting(Of Integer)("SeldaNia.AlturaImagem", 0) > 0 Then
                        strTagImg = "Height='" & Library.Settings.GetSetting(Of Integer)("SeldaNia.AlturaImagem", 0) & "'"
                    End If
                End If
                If IsNumeric(Library.Settings.GetSetting(Of Integer)("SeldaNia.LarguraImagem", 0)) Then
                    If Library.Settings.GetSetting(Of Integer)("SeldaNia.LarguraImagem", 0) > 0 Then
                        strTagImg &= " Width='" & Library.Settings.GetSetting(Of Integer)("SeldaNia.LarguraImagem", 0) & "'"
                    End If
                End If

                Dim strColName As String
                Try
                    Dim i As Integer
                    For i = 0 To DirectCast(e.Item.DataItem, System.Data.DataRowView).DataView.Table.Columns.Count - 1
                        strColName = DirectCast(e.Item.DataItem, System.Data.DataRowView).DataView.Table.Columns(i).Caption
                        If Not IsDBNull(e.Item.DataItem) Then
                            If e.Item.DataItem(strColName).ToString.ToLower.IndexOf(".gif") > 0 OrElse
                                e.Item.DataItem(strColName).ToString.ToLower.IndexOf(".jpg") > 0 OrElse
                                e.Item.DataItem(strColName).ToString.ToLower.IndexOf(".jpeg") > 0 Then
                                ' The value is attribute-encoded before going into src; i + 3
                                ' skips the fixed action cells.
                                e.Item.Cells(i + 3).Text = "<img src='" & HttpUtility.HtmlAttributeEncode(e.Item.DataItem(strColName).ToString) & "' " & strTagImg & ">"
                            End If
                        End If
                    Next i
                Catch ex As Exception
                    Monitoring.Events.Raise(Monitoring.EventTypes.DebugInfo, "SeldaNia.UI.RelatorioDinamico.DataBind", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
                End Try
            End If
            'settiando as imagens dos botões
            Dim ibtnExcluir As LinkButton = e.Item.FindControl("ibtnExcluir")
            If Not IsNothing(ibtnExcluir) Then
                ibtnExcluir.Attributes.Add("onclick", "return confirm('" & MngGlossary.GetText("msgsure") & "');")
                ibtnExcluir.Visible = True
                ibtnExcluir.Attributes.Add("title", MngGlossary.GetText("remove"))
            End If

            If lblTipoRelatorio.Text = "F" Then
                ' For form reports the delete command, edit link and preview link all carry the
                ' row's codAutSys key.
                ibtnExcluir.CommandArgument = e.Item.DataItem("codAutSys")

                Dim objconfFormulario As New confFormulario
                Dim objFormulario As New DLFormulario

                ' The form's ids are looked up again for every data row.
                objconfFormulario = objFormulario.GetInfo_FormID(lblFormID.Text, GetUserId)

                Dim ibtnEditar As LinkButton = e.Item.FindControl("ibtnEditar")
                ' Edit opens formsedit.aspx for the encrypted record id, passing the same 'True'
                ' flag as the add button.
                ibtnEditar.Attributes.Add("onclick", "return OpenEditor" & Me.ClientID & "('" & _
                        Library.Encryption.EncNumber(objconfFormulario.PortalID) & "', '" _
                        & Library.Encryption.EncNumber(objconfFormulario.Id) & "', '" _
                        & Library.Encryption.EncNumber(objconfFormulario.AreaID) & "', '" & Library.Encryption.EncNumber(e.Item.DataItem("codAutSys")) & "','" _
                        & "formsedit.aspx', 'True');")
                ibtnEditar.Attributes.Add("title", MngGlossary.GetText("edit"))

                Dim ibtnPreview As LinkButton = e.Item.FindControl("ibtnPreview")
                ' Preview opens the page from the pagepreview setting and passes no flag.
                ibtnPreview.Attributes.Add("onclick", "return OpenEditor" & Me.ClientID & "('" & _
                         Library.Encryption.EncNumber(objconfFormulario.PortalID) & "', '" _
                         & Library.Encryption.EncNumber(objconfFormulario.Id) & "', '" _
                         & Library.Encryption.EncNumber(objconfFormulario.AreaID) & "', '" & Library.Encryption.EncNumber(e.Item.DataItem("codAutSys")) & "','" & GetMetaValue("pagepreview") _
                         & "');")
                ibtnPreview.Attributes.Add("title", MngGlossary.GetText("consult"))
            End If
        ElseIf e.Item.ItemType = ListItemType.Footer Then

            ' Each column gets a footer total when all its cells, fixed cells included, are
            ' numbers, blanks or "&nbsp;"; any other text stops that column, so "3", "&nbsp;", "4"
            ' gives 7, and a zero sum is left blank.
            If GetMetaValue("sumtype") = SumType.SumColumn Then
                Dim somaValor As Decimal = 0
                For i As Integer = 0 To Me.dtgRelatorio.Items(0).Cells.Count - 1
                    For j As Integer = 0 To Me.dtgRelatorio.Items.Count - 1
                        If IsNumeric(Me.dtgRelatorio.Items(j).Cells(i).Text) _
                        OrElse dtgRelatorio.Items(j).Cells(i).Text.Trim = "" _
                        OrElse dtgRelatorio.Items(j).Cells(i).Text.Trim = "&nbsp;" Then
                            Dim numberToAdd As Decimal = 0

                            If dtgRelatorio.Items(j).Cells(i).Text.Trim <> "" AndAlso
                                    dtgRelatorio.Items(j).Cells(i).Text.Trim <> "&nbsp;" Then
                                numberToAdd = CDec(dtgRelatorio.Items(j).Cells(i).Text)
                            End If

                            somaValor += numberToAdd
                        Else
                            somaValor = 0
                            Exit For
                        End If
                    Next
                    If somaValor <> 0 Then
                        ' HasFooter tells later readers of Session that at least one column total
                        ' was written.
                        Session.Add("HasFooter", True)
                        e.Item.Cells(i).Text = CStr(somaValor)
                        somaValor = 0
                    End If
                Next
            End If
        End If

        'disabling preview metadata.
        If CType(GetMetaValue("disablepreview"), Boolean) Then
            e.Item.Cells(2).Visible = False
        Else
            e.Item.Cells(2).Visible = True
        End If

        ' For form reports cell 3, the codAutSys key, is cleared and hidden on every row.
        If lblTipoRelatorio.Text = "F" Then
            e.Item.Cells(3).Controls.Clear()
            e.Item.Cells(3).Visible = False
        End If

        If (bolMostraCodigo = False And lblTipoRelatorio.Text = "F") Then
            e.Item.Cells(3).Visible = False
        End If

        'começando alterar o conteúdo da coluna
        For I As Integer = 3 To e.Item.Cells.Count - 1
            e.Item.Cells(I).Text = Replace(e.Item.Cells(I).Text, "þ", " - ")
        Next

    End Sub

#End Region

#Region "Botões da  Página"
    ''' <summary>
    ''' Rebuilds the fixed filters on the text before the first WHERE, then lets Busca append the
    ''' search-box filters; procedure reports instead run the procedure once the validators pass.
    ''' </summary>
    Private Sub btnBusca_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBusca.Click
        If strFiltro.IndexOf("WHERE") > 0 Then
            strFiltro = Split(strFiltro, "WHERE")(0)
            strFiltroSemAlias = Split(strFiltroSemAlias, "WHERE")(0)
        End If

        ' A new search always starts from the first page.
        dtgRelatorio.CurrentPageIndex = 0

        If lblTipoRelatorio.Text = "F" Then
            Dim strValor As String
            'começando os filtros dos dados

            Dim objDLFiltros As New DLFiltros
            Dim dtFiltros As DataTable
            dtFiltros = objDLFiltros.ListFiltro(Me.ID)
            Dim drFiltros As DataRow
            Dim strCampo As String
            Dim intProvider As Short = 0
            ' ProviderType setting 1 selects Oracle-style date literals; otherwise SQL Server
            ' CONVERT is used.
            If Not System.Configuration.ConfigurationSettings.AppSettings("ProviderType") Is Nothing Then
                intProvider = CShort(System.Configuration.ConfigurationSettings.AppSettings("ProviderType"))
            End If

            For Each drFiltros In dtFiltros.Rows
                strCampo = drFiltros("FIL_C_CAM_C_ALIAS")
                Select Case drFiltros("FIL_C_TIPO_COMPARACAO").ToString.Trim
                    Case "N"
                        ' A value of "usuario" becomes the current user id; other numeric values
                        ' are wrapped in CONVERT(INT, ...).
                        If LCase(Trim(drFiltros("FIL_C_VALOR_COMPARACAO"))) = "usuario" Then
                            strValor = GetUserId
                        Else
                            strValor = " CONVERT(INT, '" & drFiltros("FIL_C_VALOR_COMPARACAO") & "')"
                        End If
                    Case "D"
                        If intProvider = 1 Then
                            If LCase(Trim(drFiltros("FIL_C_VALOR_COMPARACAO"))) = "hoje" Then
                                strValor = " SYSDATE"
                            Else
                                strValor = "'" & CDate(Trim(drFiltros("FIL_C_VALOR_COMPARACAO"))).ToString("dd-MMM-yy") & "'"
                            End If
                            strCampo = drFiltros("FIL_C_CAM_C_ALIAS")
                        Else
                            If LCase(Trim(drFiltros("FIL_C_VALOR_COMPARACAO"))) = "hoje" Then
                                strValor = "GETDATE()"
                            Else
                                strValor = " CONVERT(DATETIME, '" & drFiltros("FIL_C_VALOR_COMPARACAO") & "', 103)"
                            End If
                            strCampo = "CONVERT(DATETIME, " & drFiltros("FIL_C_CAM_C_ALIAS") & ", 103)"
                        End If
                    Case "T"
                        ' A value of "area" becomes the current user's area, quoted with single
                        ' quotes doubled.
                        If LCase(Trim(drFiltros("FIL_C_VALOR_COMPARACAO"))) = "area" Then
                            Dim uComplement As ValdaRex.ValueObjects.UserComplement = ValdaRex.Management.UserComplement.GetInfo(GetUserId)
                            strValor = " '" & If(uComplement.Area, "").Replace("'", "''") & "'"
                        Else
                            strValor = " '" & drFiltros("FIL_C_VALOR_COMPARACAO") & "'"
                        End If
                End Select

                'conforme as operações uma só busca

                If strValor.IndexOf("%%") <> -1 Then
                    strValor = Library.Context.ReplaceContextStrs(strValor.Trim)
                End If

                If strFiltro.IndexOf("WHERE") < 0 Then
                    strFiltro &= " WHERE "
                End If
                strFiltro = strFiltro & "UPPER(" & strCampo & ") " & drFiltros("FIL_C_OPERACAO") & " UPPER(" & strValor & ") AND "

                If strFiltroSemAlias.IndexOf("WHERE") < 0 Then
                    strFiltroSemAlias &= " WHERE "
                End If
                strFiltroSemAlias = strFiltroSemAlias & "UPPER(" & strCampo & ") " & drFiltros("FIL_C_OPERACAO") & " UPPER(" & strValor & ") AND "


            Next drFiltros

            ' Cuts a bare trailing "WHERE " when no filter row existed, or the trailing "AND "
            ' left by the loop.
            If Right(strFiltro, 6) = "WHERE " Then
                strFiltro = Left(strFiltro, strFiltro.Length - 6)
                strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 6)
            ElseIf Right(strFiltro, 4) = "AND " Then
                strFiltro = Left(strFiltro, strFiltro.Length - 4)
                strFiltroSemAlias = Left(strFiltroSemAlias, strFiltroSemAlias.Length - 4)
            End If

            Busca()
        Else

            ' IsValid checks the required-field validators that MontaFiltrosProcedure created for
            ' mandatory parameters.
            If Me.Page.IsValid Then
                BuscaRelatorioProcedure()
            End If
        End If

    End Sub


    Public Sub btnGerartxt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGerartxt.Click
        Export(ExportType.Txt)
    End Sub

    ''' <summary>
    ''' Walks the whole control tree depth first and notifies every control that implements IExport.
    ''' </summary>
    Private Sub NotifyChildren(Controls As ControlCollection, Args As DrataVia.SeldaNia.Management.ExportArgs)
        For Each child As Control In Controls
            If TypeOf child Is IExport Then
                DirectCast(child, IExport).Notify(Args)
            End If

            If child.Controls.Count > 0 Then
                NotifyChildren(child.Controls, Args)
            End If
        Next
    End Sub

    Public Sub btnGerarcsv_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGerarcsv.Click
        Export(ExportType.CSV)
    End Sub

    Public Sub btnGerarexcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGerarexcel.Click
        Export(ExportType.Excel)
    End Sub

    ''' <summary>
    ''' Re-runs the query (form reports with isExporting so Session holds unpaged, decrypted data),
    ''' then, if the grid has rows, sets _Args and redirects to the download page without ending the
    ''' response, so Page_PreRender still notifies the export controls.
    ''' </summary>
    Private Sub Export(ByVal objType As ExportType)
        'atualizando a base de dados.
        If lblTipoRelatorio.Text = "F" Then
            Busca(True)
        Else
            BuscaRelatorioProcedure()
        End If

        If (dtgRelatorio.Items.Count > 0) Then
            pnlErro.Visible = False
            lblErro.Text = ""

            Try
                _Args = New SeldaNia.Management.ExportArgs() With {.Type = objType}

                ' The download URL carries the export type as an integer, the report type letter
                ' and the content id.
                Response.Redirect(String.Format("{0}SeldaNia/Download.aspx?ExportType={1}&RelType={2}&ContentId={3}", ValdaRex.Management.Settings.AppSettings.Paths.Modules, CInt(objType), lblTipoRelatorio.Text, CInt(Me.ID)), False)

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorException, "SeldaNia.UI.RelatorioDinamico.Export", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
                lblErro.Text = "Ocorreu um erro ao exportar o arquivo: <BR>" & ex.Message
                pnlErro.Visible = True
            End Try
        Else
            pnlErro.Visible = True
            lblErro.Text = "Não há Registros."
        End If

    End Sub

    ''' <summary>
    ''' Verifica a variável de configuração para habilitar o botão de Export.-
    ''' Tag de verificação para o exportador de planilhas Excel e arquivos txt
    ''' </summary>
    ''' <remarks>SeldaNia.HabilitaExportarXLS, SeldaNia.HabilitaExportarTXT</remarks>
    Public Sub VerificaExportadores()
        ' Each setting defaults to 1, so a button stays visible unless its setting is explicitly
        ' something else.
        If (Library.Settings.GetSetting(Of Integer)("SeldaNia.HabilitaExportarTXT", 1) = 1) Then
            btnGerartxt.Visible = True
        Else
            btnGerartxt.Visible = False
        End If
        If (Library.Settings.GetSetting(Of Integer)("SeldaNia.HabilitaExportarCSV", 1) = 1) Then
            btnGerarcsv.Visible = True
        Else
            btnGerarcsv.Visible = False
        End If
        If (Library.Settings.GetSetting(Of Integer)("SeldaNia.HabilitaExportarXLS", 1) = 1) Then
            btnGerarexcel.Visible = True
        Else
            btnGerarexcel.Visible = False
        End If
    End Sub
#End Region

#Region "crio o arraylist de fitros na session"
    Private Sub MakeFilterSession()
        Dim M_ArrayListFiltros, M_ArrayListValores As New ArrayList
        Const LABEL_TEXT As String = "L"
        Const TEXT_BOX_TEXT As String = "T"
        Const LIST_TEXT As String = "D"
        Dim ultimoControl_Tipo As String = ""
        Dim I As Integer = 0
        Dim objCampo As Object
        For Each objCampo In phRelatorioDinamico.Controls
            If objCampo.GetType.Equals(GetType(Label)) Then
                If ultimoControl_Tipo = LABEL_TEXT Then
                    M_ArrayListFiltros(I - 1) = M_ArrayListFiltros(I - 1) & " " & CType(objCampo, System.Web.UI.WebControls.Label).Text
                Else
                    M_ArrayListFiltros.Add(CType(objCampo, System.Web.UI.WebControls.Label).Text)
                    I += 1
                End If
                ultimoControl_Tipo = LABEL_TEXT
            ElseIf objCampo.GetType.Equals(GetType(TextBox)) Then
                ultimoControl_Tipo = TEXT_BOX_TEXT
                M_ArrayListValores.Add(CType(objCampo, System.Web.UI.WebControls.TextBox).Text)
            ElseIf objCampo.GetType.Equals(GetType(DropDownList)) Then
                ultimoControl_Tipo = LIST_TEXT
                M_ArrayListValores.Add(CType(objCampo, System.Web.UI.WebControls.DropDownList).SelectedItem.Text)
            End If
        Next
        Me.Session.Add("ArrayListFiltros", M_ArrayListFiltros)
        Me.Session.Add("ArrayListValores", M_ArrayListValores)
    End Sub
#End Region

#Region " Collect UserID "
    ''' <summary>
    ''' Returns 0 when there is no current user or the user id is not positive.
    ''' </summary>
    Private Function GetUserId() As Integer
        If Not ValdaRex.Management.Settings.CurrentUser Is Nothing AndAlso ValdaRex.Management.Settings.CurrentUser.Id > 0 Then
            Return CType(ValdaRex.Management.Settings.CurrentUser.Id, Integer)
        Else
            Return 0
        End If

    End Function

#End Region

#Region "Adding a cssclass (custom) to grid columns"
    ''' <summary>
    ''' Matches each header cell's text to a field, first by name and then by alias, using the form
    ''' id for form reports and -1 for procedure reports, and uses the cleaned alias as the cell's
    ''' CSS class; any error is logged at debug level and leaves the remaining headers without a
    ''' class.
    ''' </summary>
    Private Sub AddCustonCssClassOnHeaderGrid(ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim objConfCampos As New confCampos
        Dim objDLCampos As New DLCampos
        Try
            Dim intFormID As Integer = IIf(lblTipoRelatorio.Text = "F", Me.ViewState("intFormID"), -1)
            For I As Integer = 0 To e.Item.Cells.Count - 1
                objConfCampos = objDLCampos.GetInfo(Me.ID, intFormID, e.Item.Cells(I).Text)
                'When ordering the values, the controls does not find the field of the form.
                If IsNothing(objConfCampos) OrElse String.IsNullOrEmpty(objConfCampos.cAlias) Then
                    objConfCampos = objDLCampos.GetInfo_Apelido(Me.ID, intFormID, e.Item.Cells(I).Text)
                End If
                e.Item.Cells(I).CssClass = Library.Text.ClearString(objConfCampos.cAlias)
            Next
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.DebugInfo, "SeldaNia.UI.RelatorioDinamico.AddCustonCssClassOnHeaderGrid", ex.ToString, Monitoring.EventCodes.SeldaNia, Nothing)
        End Try
    End Sub
#End Region

#Region " Filtros da Procedure "

    ''' <summary>
    ''' Creates one text box per procedure parameter flagged for the user, with the parameter name
    ''' as ID so FiltroSelectProcedure can match it, a keypress script chosen by parameter type, the
    ''' configured default text, and a required validator unless the parameter is nullable or the
    ''' request is a copy.
    ''' </summary>
    Private Sub MontaFiltrosProcedure()
        ' Instânciando os DL's
        Dim objFiltrosProc As New DLFiltrosProcedure

        phRelatorioDinamico.Controls.Clear()
        phRelatorioDinamico.Visible = False
        btnBusca.Visible = False

        Dim dtFiltrosProcedure As DataTable = DLFiltrosProcedure.List(Me.ID)

        ' local variables
        Dim hasFilter As Boolean = False

        If Not dtFiltrosProcedure Is Nothing Then
            ' pegando somente os filtros que são passíveis de usuário.
            For Each drowFiltroProcedure As DataRow In dtFiltrosProcedure.Rows
                If Convert.ToBoolean(drowFiltroProcedure("FIP_B_FILTRO")) Then
                    phRelatorioDinamico.Visible = True
                    hasFilter = True

                    phRelatorioDinamico.Controls.Add(New LiteralControl("<label>"))

                    Dim txtLabel As New Label
                    txtLabel.EnableViewState = False
                    txtLabel.Text = drowFiltroProcedure("FIP_C_TITULO").ToString()
                    phRelatorioDinamico.Controls.Add(txtLabel)

                    Dim txtControl As New TextBox
                    txtControl.ID = drowFiltroProcedure("FIP_C_PARAMETRO").ToString()
                    txtControl.CssClass = "reports-Input"
                    txtControl.EnableViewState = True

                    Dim Validator As New CustomValidator
                    Dim dataControl As Boolean = False

                    Select Case drowFiltroProcedure("FIP_C_PARAMETRO_TIPO").ToString.ToUpper()
                        Case "INT", "INTEGER", "NUMERIC"
                            txtControl.Attributes.Add("onkeypress", "return Valida_Numeros();")

                        Case "DATETIME", "DATE"
                            txtControl.MaxLength = 10
                            txtControl.Attributes.Add("onkeypress", "Formatadata(this, event);")
                            Validator.CssClass = "reports-Input"
                            dataControl = True
                    End Select

                    ' se existir algum valor no filtro ele já é retornado.
                    If drowFiltroProcedure("FIP_C_PARAMETRO_VALOR").ToString() <> String.Empty Then
                        txtControl.Text = drowFiltroProcedure("FIP_C_PARAMETRO_VALOR").ToString()
                    End If

                    phRelatorioDinamico.Controls.Add(txtControl)

                    Dim canBeEmpty As Boolean = False
                    ' On a copy request no required validators are added, so empty parameters
                    ' pass.
                    If ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.Copy Then
                        canBeEmpty = True
                    End If
                    If Not canBeEmpty AndAlso Not Convert.ToBoolean(drowFiltroProcedure("FIP_B_NULO")) Then

                        Dim objReqField As New RequiredFieldValidator
                        objReqField.Text = MngGlossary.GetText("E1")
                        objReqField.ControlToValidate = txtControl.ID
                        phRelatorioDinamico.Controls.Add(objReqField)
                    End If

                    If dataControl Then
                        phRelatorioDinamico.Controls.Add(Validator)
                    End If
                    phRelatorioDinamico.Controls.Add(New LiteralControl("</label>"))
                End If

            Next
        End If

        ' The search button appears when the user has parameters to fill, or when listonload is
        ' off and the report would otherwise never run.
        If hasFilter OrElse GetMetaValue("listonload") = False Then
            btnBusca.Visible = True
        End If
    End Sub

    Private Function FiltroSelectProcedure(ByVal pstrParametroProcedure As String) As String
        Dim arrayParameters() As String = pstrParametroProcedure.Split(","c)
        Dim result As String


        For I As Integer = 0 To phRelatorioDinamico.Controls.Count - 1
            If phRelatorioDinamico.Controls(I).GetType.Name = "TextBox" Then
                For J As Integer = 0 To arrayParameters.Length - 1
                    If arrayParameters(J).Trim().Split("="c)(0) = CType(phRelatorioDinamico.Controls(I),  _
                            TextBox).ID Then
                        ' An empty box sends SQL null to the procedure regardless of the
                        ' template's default.
                        If CType(phRelatorioDinamico.Controls(I), TextBox).Text = String.Empty Then
                            arrayParameters(J) = "null"
                            Exit For
                        Else
                            ' verifica apenas se tem data
                            If CType(phRelatorioDinamico.Controls(I), TextBox).Text.Trim().Split("/"c).Length =  _
                                    3 AndAlso _
                                    IsNumeric(CType(phRelatorioDinamico.Controls(I), TextBox).Text.Trim()  _
                                         .Split("/"c)(0)) AndAlso  _
                                    IsNumeric(CType(phRelatorioDinamico.Controls(I), TextBox).Text.Trim()  _
                                         .Split("/"c)(1)) AndAlso  _
                                    IsNumeric(CType(phRelatorioDinamico.Controls(I), TextBox).Text.Trim()  _
                                         .Split("/"c)(2)) Then
                                ' efetua a validação da data
                                If Not IsDate(CType(phRelatorioDinamico.Controls(I), TextBox).Text) Then
                                    ' Text shaped like three numeric parts separated by slashes
                                    ' that is not a valid date triggers an alert and the
                                    ' "ERRODATA" sentinel, which stops the caller from running the
                                    ' procedure.
                                    Page.RegisterStartupScript("alert", "<script>alert('" & _
                                        MngGlossary.GetText("E3") & "');</script>")
                                    result = "ERRODATA"

                                    Return result
                                Else
                                    arrayParameters(J) = SqlValue(CType(phRelatorioDinamico.Controls(I), TextBox).Text)
                                    Exit For
                                End If
                            Else
                                ' qualquer outro texto, numero, etc.
                                arrayParameters(J) = SqlValue(CType(phRelatorioDinamico.Controls(I), TextBox).Text)
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' The box's text is kept in view state under its ID, matched or not.
                Me.ViewState(CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).ID) = _
                    CType(phRelatorioDinamico.Controls(I), System.Web.UI.WebControls.TextBox).Text
            End If
        Next

        For I As Integer = 0 To arrayParameters.Length - 1
            ' Entries not replaced by a box still read name=value and are reduced to their value;
            ' replaced entries contain no "=" and are kept as they are.
            If arrayParameters(I).Split("="c).Length >= 2 Then
                arrayParameters(I) = arrayParameters(I).Split("="c)(1)
            End If
        Next

        Dim strFinal As String = String.Empty
        For Each strParametro As String In arrayParameters
            strFinal += strParametro + ", "
        Next
        ' Removes the final ", "; an empty template yields an empty argument string.
        strFinal = strFinal.Substring(0, strFinal.LastIndexOf(","))

        result = strFinal

        Return result
    End Function

#End Region

End Class
