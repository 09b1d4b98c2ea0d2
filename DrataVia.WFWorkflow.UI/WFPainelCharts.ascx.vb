' Coordinates three child panels (summary, process and item list) inside a WFPainel host. It
' chooses which panel is visible from a panel key kept in ViewState, and reloads that panel when
' the selected process or the search text changes. On first load it either fills the process
' filter (when the host enables search) or initializes the panels directly, and hides the host if
' that fails. Child panels raise navigation events that set the panel key, rerun InicializaPaineis
' and then load data, so PageLoad must run on every request to rewire those handlers.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.AccessManagement.AdvancedManagement

Public Class WFPainelCharts
    Inherits System.Web.UI.UserControl

    Private ReadOnly Property PanelControl As WFPainel
        Get
            ' Assumes this control sits exactly three levels below a WFPainel, so any change in
            ' nesting makes the cast throw.
            Return DirectCast(Parent.Parent.Parent, WFPainel)
        End Get
    End Property

    Friend Property CurrentProcess As Integer
        Get
            ' Returns 0 for an empty list, the same value as the "all" item that PrepareSearch
            ' inserts at index 0.
            If ddlProcess.Items Is Nothing OrElse ddlProcess.Items.Count = 0 Then
                Return 0
            Else
                Return CInt(ddlProcess.SelectedValue)
            End If
        End Get
        Set(value As Integer)
            ' Unknown values are ignored, which leaves the current selection unchanged.
            If ddlProcess.Items Is Nothing OrElse ddlProcess.Items.Count = 0 OrElse ddlProcess.Items.FindByValue(value.ToString()) Is Nothing Then Return
            ddlProcess.ClearSelection()
            ddlProcess.Items.FindByValue(value.ToString()).Selected = True
        End Set
    End Property

    Friend ReadOnly Property CurrentSearch As String
        Get
            Return txtSearchText.Text
        End Get
    End Property

    Private Property CurrentPanel As String
        Get
            ' With no key stored, the Case Else (summary) branch of InicializaPaineis is used.
            If String.IsNullOrWhiteSpace(CStr(ViewState("currentpanel"))) Then
                Return "SUMMARY"
            Else
                Return CStr(ViewState("currentpanel"))
            End If
        End Get
        Set(value As String)
            ViewState.Add("currentpanel", value)
        End Set
    End Property

    Private Property PreviousSearch As String
        Get
            Return CStr(ViewState("PreviousSearch"))
        End Get
        Set(value As String)
            ViewState.Add("PreviousSearch", value)
        End Set
    End Property

    Private Property PreviousProcess As Integer
        Get
            ' A default of 0 matches the "all" item, so an unset value compared with "all" does
            ' not count as a change.
            If ViewState("PreviousProcess") Is Nothing Then Return 0
            Return CInt(ViewState("PreviousProcess"))
        End Get
        Set(value As Integer)
            ViewState.Add("PreviousProcess", value)
        End Set
    End Property

    Public Sub PageLoad()
        ' On postbacks with search enabled nothing is initialized here. The search button or child
        ' events do that instead.
        If Not Page.IsPostBack AndAlso Not PrepareSearch() Then 'not prepared to search (no processes or orgs)
            PanelControl.HideMe()
        ElseIf Page.IsPostBack AndAlso Not PanelControl.EnableSearch Then
            If Not InicializaPaineis() Then 'not prepared to manage (non-processes, non-org managers or admins)
                PanelControl.HideMe()
            End If
        End If

        ' Event subscriptions are not persisted across postbacks, so they are attached again each
        ' request before child controls raise their events.
        AddHandlers()

        painelSumario.PageLoad()
        painelProcesso.PageLoad()
        WFPainelItems.PageLoad()
        btnShowSummary.Text = MngGlossary.GetText("backtosum")
    End Sub

    Public Sub Refresh()
    End Sub

    Private Function PrepareSearch() As Boolean
        pnlFilter.Visible = PanelControl.EnableSearch
        If Not PanelControl.EnableSearch Then
            Return InicializaPaineis()
        Else
            lblProcessName.Text = MngGlossary.GetText("selprocess")
            lblSearch.Text = MngGlossary.GetText("search")
            btnsearch.Text = MngGlossary.GetText("search")
            ddlProcess.DataTextField = "Nome"
            ddlProcess.DataValueField = "Id"
            ddlProcess.DataSource = Processo.ListProcessosGerenciados(UserInfoManager.CurrentUser.Id, False, True)
            ddlProcess.DataBind()
            ' The "0" item means all processes and is what CurrentProcess returns when it is
            ' selected.
            ddlProcess.Items.Insert(0, New ListItem(MngGlossary.GetText("msgall"), "0"))
            Return True
        End If
    End Function

    'Handlers for actions in childcontrols
    Private Sub AddHandlers()
        AddHandler WFPainelItems.ExibirProcesso, AddressOf ExibirProcesso
        AddHandler painelProcesso.ExibirLista, AddressOf ExibirLista
        AddHandler painelProcesso.ExibirSumario, AddressOf ExibirSumario
        AddHandler WFPainelItems.ExibirSumario, AddressOf ExibirSumario
        AddHandler painelSumario.ExibirLista, AddressOf ExibirLista
        AddHandler painelSumario.ExibirProcesso, AddressOf ExibirProcesso
    End Sub

    Private Function InicializaPaineis() As Boolean
        Dim forceRefresh As Boolean = False
        ' VB string comparison treats Nothing as equal to "", so an unset PreviousSearch and an
        ' empty textbox do not count as a change.
        Dim searchChanged As Boolean = PreviousSearch <> CurrentSearch

        If searchChanged Then forceRefresh = True
        If PreviousProcess <> CurrentProcess Then forceRefresh = True

        ' Both values are stored before loading, so a second call in the same request sees no
        ' change and does not reload again.
        PreviousProcess = CurrentProcess
        PreviousSearch = CurrentSearch

        btnShowSummary.Visible = True
        ' Keeps the panel key from before any switch to LIST and passes it to CarregarLista.
        ' Example: searching "abc" from SUMMARY shows the list with "SUMMARY" as the first
        ' argument.
        Dim cp As String = CurrentPanel
        If searchChanged AndAlso Not String.IsNullOrWhiteSpace(CurrentSearch) Then CurrentPanel = "LIST"
        Select Case CurrentPanel
            Case "PROCESS"
                ' Visibility is switched, and the panel initialized, only when it is not already
                ' shown.
                If Not painelProcesso.Visible Then
                    painelProcesso.InicializaPainel()
                    painelSumario.Visible = False
                    painelProcesso.Visible = True
                    WFPainelItems.Visible = False
                End If
                If forceRefresh Then painelProcesso.CarregarProcesso(CurrentProcess)
            Case "LIST"
                If Not WFPainelItems.Visible Then
                    painelSumario.Visible = False
                    painelProcesso.Visible = False
                    WFPainelItems.Visible = True
                End If
                If forceRefresh Then WFPainelItems.CarregarLista(cp, CurrentProcess, 0, 0, 0, 0, 0, 0, ExibirListaEventArgs.UserType.NotSet, CurrentSearch, True)
            Case Else
                btnShowSummary.Visible = False
                ' When nothing changed and the summary is already visible, it is left as is.
                If Not forceRefresh AndAlso painelSumario.Visible Then
                Else
                    If Not painelSumario.InicializaPainel() Then
                        painelSumario.Visible = False 'no summary, not prepared to manage
                        Return False
                    End If
                    painelSumario.Visible = True
                    painelProcesso.Visible = False
                    WFPainelItems.Visible = False
                End If
        End Select

        Return True
    End Function

    Private Sub ExibirProcesso(sender As Object, e As ExibirProcessoEventArgs)
        CurrentPanel = "PROCESS"
        ' This runs before the dropdown is updated below, so any forced reload here uses the
        ' previously selected process.
        InicializaPaineis()
        Dim sProcId As String = "0"
        ' Negative ids are made positive only for the dropdown lookup (for example, -7 selects
        ' item "7"). The signed id still goes to CarregarProcesso.
        If e.ProcessoId > 0 Then
            sProcId = e.ProcessoId.ToString
        Else
            sProcId = (-1 * e.ProcessoId).ToString
        End If

        If ddlProcess.Items.FindByValue(sProcId) IsNot Nothing Then
            ddlProcess.ClearSelection()
            ddlProcess.Items.FindByValue(sProcId).Selected = True
        End If

        painelProcesso.CarregarProcesso(e.ProcessoId)
    End Sub

    Private Sub ExibirSumario(sender As Object, e As EventArgs)
        CurrentPanel = "SUMMARY"
        InicializaPaineis()
    End Sub

    Private Sub ExibirLista(sender As Object, e As ExibirListaEventArgs)
        CurrentPanel = "LIST"
        InicializaPaineis()
        ' Loads with the filters carried by the event plus the current search text.
        WFPainelItems.CarregarLista(e.Referrer, e.ProcessoId, e.EtapaId, e.SLAEtapaId, e.SLAItemId, e.UserId, e.GestorProcessoId, e.GestorEtapaId, e.SelUser, CurrentSearch, False)
    End Sub

    Private Sub btnsearch_Click(sender As Object, e As EventArgs) Handles btnsearch.Click
        ' Choosing "all" while the process view is shown falls back to the summary.
        If ddlProcess.SelectedIndex = 0 AndAlso CurrentPanel = "PROCESS" Then CurrentPanel = "SUMMARY"
        ' This value differs from ordinary search text, so searchChanged becomes true and every
        ' click reloads. With non-empty text, it also switches to LIST.
        PreviousSearch = "τ"
        InicializaPaineis()
    End Sub

    Private Sub btnExibirSumario_Click(sender As Object, e As EventArgs) Handles btnShowSummary.Click
        ExibirSumario(sender, e)
    End Sub
End Class
