' Two web components that each sit inside a LorvavexItem form and find that form by walking up the
' control tree, caching the result. GPS lists the available views for the form's current item in a
' drop-down during init and keeps the chosen view id across postbacks inside its own view state.
' In pre-render it builds SVG and JPG URLs for that view. Historico loads the item's history once,
' offers a subprocess filter when any entry has a subprocess, binds the filtered list to a Telerik
' grid, and reformats date cells when exporting to Excel.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Elements
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI

Partial Public Class GPS
    Inherits LorvavexComponentFactory

#Region "Properties"
    ''' <summary>
    ''' Wraps the base view state together with ViewId so the selected view survives postbacks. It
    ''' is serializable so it can be persisted with the page's view state.
    ''' </summary>
    <Serializable()> _
    Private Class GPSState
        Public ViewId As Integer
        Public State As Object
    End Class

    ''' <summary>
    ''' Looked up once and cached. The properties below use it without a null check, so this
    ''' control must sit inside a LorvavexItem.
    ''' </summary>
    Private _ParentForm As LorvavexItem
    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            If _ParentForm Is Nothing AndAlso DirectCast(Me, Control) IsNot Nothing Then
                _ParentForm = DirectCast(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            End If

            Return _ParentForm
        End Get
    End Property

    ''' <summary>
    ''' Accepts either the GPSState written by SaveViewState or a plain base state. With a plain
    ''' state, ViewId keeps its current value and the whole object goes to the base class.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim baseState As Object = savedState
        Dim myState As GPSState = TryCast(savedState, GPSState)
        If (myState IsNot Nothing) Then
            baseState = myState.State
            Me.ViewId = myState.ViewId
        End If
        MyBase.LoadViewState(baseState)
    End Sub

    ''' <summary>
    ''' Always wraps the base state, so LoadViewState must unwrap it before calling the base class.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim myState As New GPSState()
        myState.State = MyBase.SaveViewState()
        myState.ViewId = Me.ViewId
        Return myState
    End Function

    ''' <summary>
    ''' The raw id is used for the GPS service calls, while CurrentItem below exposes the same id
    ''' passed through Encryption.EncNumber.
    ''' </summary>
    Private ReadOnly Property ItemId As Integer
        Get
            Return ParentForm.CurrentItem.Id
        End Get
    End Property

    Protected ReadOnly Property CurrentItem As String
        Get
            Return Encryption.EncNumber(ParentForm.CurrentItem.Id)
        End Get
    End Property

    Protected ReadOnly Property CurrentSubProcessId As Integer
        Get
            Return ParentForm.SubProcessId
        End Get
    End Property

    Protected ReadOnly Property CurrentProcess As String
        Get
            Return Encryption.EncNumber(ParentForm.CurrentProcess.Id)
        End Get
    End Property

    Private _ViewId As Integer
    Public Property ViewId As Integer
        Get
            Return _ViewId
        End Get
        Set(value As Integer)
            _ViewId = value
        End Set
    End Property
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Options are loaded in init, before the posted selection is applied, so the items exist when
    ''' it is matched. The change handler is also attached on every request, because AddHandler is
    ''' not persisted between requests.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        LoadGPSOptions()
    End Sub

    ''' <summary>
    ''' SelectedValue is a string holding the view id and is converted implicitly to Integer.
    ''' </summary>
    Public Sub GPSView_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ViewId = ddlGPSs.SelectedValue
    End Sub

    Private _SvgUrl As String
    Protected Property SvgUrl As String
        Get
            Return _SvgUrl
        End Get
        Set(value As String)
            _SvgUrl = value
        End Set
    End Property
    Private _ImgUrl As String
    Protected Property ImgUrl As String
        Get
            Return _ImgUrl
        End Get
        Set(value As String)
            _ImgUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the selection again here so the URLs use the final selected view. On a first request
    ''' with no change event, this is the first listed view, since the drop-down defaults to its
    ''' first item.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)

        ViewId = ddlGPSs.SelectedValue
        ' Both URLs share the same item, view and subprocess arguments and differ only in render
        ' mode. The 0 matches the second argument passed to ListURLs.
        SvgUrl = Services.GPS.GetURL(ItemId, 0, ViewId, Services.GPS.ViewRenderMode.svg, CurrentSubProcessId)
        ImgUrl = Services.GPS.GetURL(ItemId, 0, ViewId, Services.GPS.ViewRenderMode.Jpg, CurrentSubProcessId)

    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' When the service returns no views, the whole control is hidden. With exactly one view, the
    ''' drop-down and label are hidden, but that single view is still selected and used for the
    ''' URLs.
    ''' </summary>
    Public Sub LoadGPSOptions()
        Dim ViewURL As IEnumerable(Of GPSView) = Services.GPS.ListURLs(ItemId, 0)

        If (ViewURL IsNot Nothing AndAlso ViewURL.Any) Then
            If (ddlGPSs IsNot Nothing) Then
                AddHandler ddlGPSs.SelectedIndexChanged, AddressOf GPSView_Changed

                ' Each item shows the view name and stores the view id as text, which is what
                ' ViewId is later read from.
                Dim ddlListItems As ListItem() = ViewURL.Select(Function(g) New ListItem(g.Name, g.Id.ToString)).ToArray
                ddlGPSs.Items.Clear()
                ddlGPSs.Items.AddRange(ddlListItems)
                ddlGPSs.Visible = ddlListItems.Length > 1

                If (Me.GPSViewLabel IsNot Nothing) Then
                    Me.GPSViewLabel.Text = Services.MngGlossary.GetText("gpsviewtype")
                    Me.GPSViewLabel.Visible = Me.ddlGPSs.Visible
                End If

            End If
        Else
            Visible = False
        End If
    End Sub
#End Region

End Class

Partial Public Class Historico
    Inherits LorvavexComponentFactory

#Region "Properties"

    ''' <summary>
    ''' Unlike ParentForm, this repeats the tree lookup on every read instead of caching it.
    ''' </summary>
    Private ReadOnly Property IsParentOK As Boolean
        Get
            Dim isOK As Boolean
            If DirectCast(Me, Control) IsNot Nothing AndAlso DirectCast(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem) IsNot Nothing Then
                isOK = True
            Else
                isOK = False
            End If
            Return isOK
        End Get
    End Property

    Private _ParentForm As LorvavexItem
    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            If _ParentForm Is Nothing AndAlso DirectCast(Me, Control) IsNot Nothing Then
                _ParentForm = DirectCast(Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            End If

            Return _ParentForm
        End Get
    End Property

    Private ReadOnly Property CurrentItem As IWItemProcesso
        Get
            Return ParentForm.CurrentItem
        End Get
    End Property

    ''' <summary>
    ''' The nullable field caches the flag for the current request, and ViewState carries it across
    ''' postbacks. A missing "initialized" key reads as False, and the setter writes both.
    ''' </summary>
    Private _Initialized As Boolean?
    Private Property Initialized As Boolean
        Get
            If (_Initialized.HasValue AndAlso _Initialized IsNot Nothing) Then
                Return _Initialized
            Else
                If Me.ViewState("initialized") Is Nothing Then
                    _Initialized = False
                Else
                    _Initialized = CBool(Me.ViewState("initialized"))
                End If
                Return _Initialized
            End If
        End Get
        Set(value As Boolean)
            _Initialized = value
            Me.ViewState.Add("initialized", value)
        End Set
    End Property

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' After the first request nothing is rebound here. Only a change in the subprocess drop-down
    ''' calls BindList again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Initialized Then
            TrataRegionalization()
            grdHistorico.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("norecords")
            BindList()
            Initialized = True
        End If

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the filter only when at least one entry has a non-blank subprocess. Option values are
    ''' "" for the full history, "|MAIN|" for entries without a subprocess, and then each distinct
    ''' subprocess name, whose text is also its value. The grid's SUBPROCESSO column is shown or
    ''' hidden along with the filter.
    ''' </summary>
    Private Sub CheckSubProcesses(ByVal hisItems As IEnumerable(Of Objects.Listagem.Historico))
        If (hisItems.Where(Function(h) Not String.IsNullOrWhiteSpace(h.SubProcesso)).Select(Function(h) h).Any) Then
            ddlSubprocess.Items.Clear()
            ddlSubprocess.Items.Add(New ListItem(MngGlossary.GetText("fullhist"), String.Empty))
            ddlSubprocess.Items.Add(New ListItem(MngGlossary.GetText("mainproconly"), "|MAIN|"))
            For Each subp As String In hisItems.Where(Function(h) Not String.IsNullOrWhiteSpace(h.SubProcesso)).Select(Function(h) h.SubProcesso).Distinct
                ddlSubprocess.Items.Add(subp)
            Next
            phsubprocess.Visible = True
            grdHistorico.Columns.FindByUniqueName("SUBPROCESSO").Visible = True
        Else
            phsubprocess.Visible = False
            grdHistorico.Columns.FindByUniqueName("SUBPROCESSO").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Each header text comes from a glossary key, and the named columns must exist in the grid
    ''' markup.
    ''' </summary>
    Private Sub TrataRegionalization()
        grdHistorico.Columns.FindByUniqueName("ETAPA").HeaderText = MngGlossary.GetText("wfstep")
        grdHistorico.Columns.FindByUniqueName("SUBPROCESSO").HeaderText = MngGlossary.GetText("subprocess")
        grdHistorico.Columns.FindByUniqueName("EXECUTOR").HeaderText = MngGlossary.GetText("executor")
        grdHistorico.Columns.FindByUniqueName("EXECUCAO").HeaderText = MngGlossary.GetText("execdate")
        grdHistorico.Columns.FindByUniqueName("ACAO").HeaderText = MngGlossary.GetText("activity")
        grdHistorico.Columns.FindByUniqueName("DESCRICAO").HeaderText = MngGlossary.GetText("wfmessage")
        grdHistorico.Columns.FindByUniqueName("STATUS").HeaderText = MngGlossary.GetText("status")
        btnExport.Text = MngGlossary.GetText("export")
    End Sub

    Private Sub ddlSubprocess_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlSubprocess.SelectedIndexChanged
        BindList()
    End Sub

    ''' <summary>
    ''' An item counts as exited when it has an end date, and that flag is passed to the history
    ''' listing.
    ''' </summary>
    Private Sub BindList()
        Dim exittedItem As Boolean = False
        If CurrentItem.Item.DataFim.HasValue Then
            exittedItem = True
        End If
        'Chame o Metodo para ver se o HistoryLevel permite.
        Dim _LogLevel As HistoryLogLevel = HistoryLogLevel.FULL_INFORMATION
        Try
            ''Setando _LogLevel para 2 caso não tenha configuração para o HISTORY
            _LogLevel = Library.Settings.GetSetting(Of Int32)("WFWorkflow.SetHistoryLevel", 2)
        Catch ex As System.Exception
            _LogLevel = HistoryLogLevel.FULL_INFORMATION
        End Try

        Dim hisItems As List(Of Objects.Listagem.Historico) = Listagens.Historico.List(CurrentItem.Item.Id, exittedItem, CurrentItem.ProcessoId, _LogLevel)
        ' Page_Load calls BindList before setting Initialized, so the filter is built only on the
        ' first bind. Rebuilding it on later change events would clear the user's selection.
        If Not Initialized Then
            Me.CheckSubProcesses(hisItems)
        End If

        ' An empty value keeps every entry. "|MAIN|" keeps only entries with a blank subprocess.
        ' Any other value keeps exact, case-sensitive matches, so for entries with subprocesses
        ' "", "A" and "B", choosing "A" leaves one row.
        If Not String.IsNullOrWhiteSpace(ddlSubprocess.SelectedValue) Then
            If ddlSubprocess.SelectedValue = "|MAIN|" Then
                hisItems = hisItems.Where(Function(h) String.IsNullOrWhiteSpace(h.SubProcesso)).Select(Function(h) h).ToList
            Else
                hisItems = hisItems.Where(Function(h) String.Equals(h.SubProcesso, ddlSubprocess.SelectedValue)).Select(Function(h) h).ToList
            End If
        End If

        grdHistorico.MasterTableView.DataSource = hisItems
        grdHistorico.DataBind()
        ' The export button is hidden when the filtered list is empty.
        btnExport.Visible = hisItems.Any
    End Sub

    ''' <summary>
    ''' Exports only the master table, using the data currently bound to the grid.
    ''' </summary>
    Protected Sub btnExport_Click(sender As Object, e As EventArgs)
        Me.grdHistorico.MasterTableView.ExportToExcel()
    End Sub

    Private Sub grdHistorico_ExcelExportCellFormatting(sender As Object, e As ExportCellFormattingEventArgs) Handles grdHistorico.ExportCellFormatting
        ' A null Cell yields Nothing here, so the cell is skipped. Cells starting with "&nbsp"
        ' are empty placeholders and are skipped as well.
        If Not String.IsNullOrEmpty(e.Cell?.Text.Trim) AndAlso Not e.Cell.Text.StartsWith("&nbsp") Then
            ' Text is parsed with the current culture. Cells that parse as dates are rewritten as
            ' year-month-day with a 24-hour time, and the mso-number-format style tells Excel how
            ' to display the value.
            Dim d As System.DateTime
            If System.DateTime.TryParse(e.Cell.Text, d) Then
                e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
                e.Cell.Text = d.ToString("yyyy-MM-dd HH:mm:ss")
            End If
        End If
    End Sub
#End Region

End Class
