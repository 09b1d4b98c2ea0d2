' Hosts a marker list control and supplies its configuration. When view state holds no
' configuration yet, the page resolves one from the encrypted MARKERCFG query value, reads the
' popup and custom-column values, picks up any filters saved in session for that configuration id,
' and sets button and label texts. On every request it then copies this state into WFMarkerList
' and asks it to load. The control calls back through IMarkerParent to show the waiting or
' no-items panels, and the timer retries loading while waiting.
Imports System.Collections.Generic

Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services

Public Class WFMarkerList1
    Inherits ValdaRex.PortalCore.Page
    Implements IMarkerParent

#Region " Propriedades "

    ''' <summary>
    ''' Kept in view state so the configuration resolved once survives postbacks; Page_Load treats
    ''' Nothing here as meaning setup has not run yet.
    ''' </summary>
    Private Property MarkerConfig As MarkerList.Configuracao
        Get
            Return DirectCast(ViewState("MarkerConfig"), MarkerList.Configuracao)
        End Get
        Set(ByVal value As MarkerList.Configuracao)
            ViewState.Add("MarkerConfig", value)
        End Set
    End Property

    ''' <summary>
    ''' Reads as 0 until a value has been stored.
    ''' </summary>
    Private Property PopUpConfigId As Integer
        Get
            If ViewState("PopUpConfigId") Is Nothing Then Return 0
            Return CInt(ViewState("PopUpConfigId"))
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PopUpConfigId", value)
        End Set
    End Property

    Private Property CustomColsList As String
        Get
            Return CStr(ViewState("CustomColsList"))
        End Get
        Set(value As String)
            ViewState.Add("CustomColsList", value)
        End Set
    End Property

    ''' <summary>
    ''' Reads as False until a value has been stored.
    ''' </summary>
    Public Property DataListInitialized As Boolean Implements IMarkerParent.DataListInitialized
        Get
            If Not ViewState("DataListInitialized") Is Nothing Then
                Return CBool(ViewState("DataListInitialized"))
            End If
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("DataListInitialized", Value)
        End Set
    End Property
    ''' <summary>
    ''' Reads as False until a value has been stored.
    ''' </summary>
    Public Property DataListLoaded As Boolean Implements IMarkerParent.DataListLoaded
        Get
            If Not ViewState("DataListLoaded") Is Nothing Then
                Return CBool(ViewState("DataListLoaded"))
            End If
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("DataListLoaded", Value)
        End Set
    End Property
    ''' <summary>
    ''' An empty string means no sort field has been stored.
    ''' </summary>
    Public Property DataSortField As String Implements IMarkerParent.DataSortField
        Get
            If ViewState("DataSortField") Is Nothing Then
                Return String.Empty
            Else
                Return CStr(ViewState("DataSortField"))
            End If
        End Get
        Set(value As String)
            ViewState.Add("DataSortField", value)
        End Set
    End Property

    Public Property DataSortAscending As Boolean Implements IMarkerParent.DataSortAscending
        Get
            If ViewState("DataSortAscending") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("DataSortAscending"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("DataSortAscending", value)
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing unless setup found filters in session for this configuration.
    ''' </summary>
    Private Property FiltrosListagem As List(Of MarkerList.FiltroListagem)
        Get
            Return DirectCast(ViewState("FiltrosListagem"), List(Of MarkerList.FiltroListagem))
        End Get
        Set(ByVal value As List(Of MarkerList.FiltroListagem))
            ViewState.Add("FiltrosListagem", value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Always empty, so no cache tooltip text is offered.
    ''' </summary>
    Public ReadOnly Property CacheToolTip As String Implements IMarkerParent.CacheToolTip
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' The "G" pattern gives the short date followed by the long time in the current culture.
    ''' </summary>
    Public Function GetCacheDate(ByVal cacheDate As DateTimeOffset) As String Implements IMarkerParent.GetCacheDate
        Return cacheDate.ToString("G")
    End Function

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If MarkerConfig Is Nothing Then

            Dim markerCfgId As Integer = Encryption.DecNumber(Request("MARKERCFG"))
            MarkerConfig = Listagens.Markers.GetMarkerConfiguration(markerCfgId)
            PopUpConfigId = Encryption.DecNumber(Request("POPUPCFG"))

            If Not String.IsNullOrWhiteSpace(Request("CUSTOMCOLS")) Then
                CustomColsList = Encryption.DecQueryStr(Request("CUSTOMCOLS"))
            End If

            ' The session key includes the configuration id, so id 7 reads
            ' "WFMKR_FiltrosListagem_7" and each configuration keeps its own filters.
            If Session(String.Format("WFMKR_FiltrosListagem_{0}", markerCfgId)) IsNot Nothing Then
                FiltrosListagem = DirectCast(Session(String.Format("WFMKR_FiltrosListagem_{0}", markerCfgId)), List(Of MarkerList.FiltroListagem))
            End If
            TrataRegionalization()
        End If

        ' Runs on every request, postbacks included, so the control gets this page's state before
        ' any click or tick handler runs.
        MontaListagem(False)

        ' Registering the export buttons as full postback controls lets their responses replace
        ' the page instead of being applied as a partial update.
        ScriptManager1.RegisterPostBackControl(btnExport)
        ScriptManager1.RegisterPostBackControl(btnExportCSV)
    End Sub

    Private Sub TrataRegionalization()
        btnExport.Text = Services.MngGlossary.GetText("export")
        btnExportCSV.Text = Services.MngGlossary.GetText("exportcsv")

        btnExport.Visible = MarkerConfig.AllowExport
        btnExportCSV.Visible = MarkerConfig.AllowExport

        lblNoItemsFound.Text = Services.MngGlossary.GetText("norecords")
        lblExecuting.Text = Services.MngGlossary.GetText("reportExecuting")
    End Sub

    ''' <summary>
    ''' Page_Load has already loaded the normal view; the list is loaded again in export view before
    ''' the Excel export.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        MontaListagem(True)
        Me.WFMarkerList.ExportExcel()
    End Sub

    Private Sub btnExportCSV_Click(sender As Object, e As EventArgs) Handles btnExportCSV.Click
        MontaListagem(True)
        Me.WFMarkerList.ExportCSV()
    End Sub

    ''' <summary>
    ''' The stored state is pushed into the control before loading. HidePanels resets the panels
    ''' first, so a ShowWaiting or ShowNoItems callback during the load can override them.
    ''' </summary>
    Private Sub MontaListagem(exportView As Boolean)
        Me.WFMarkerList.MarkerConfig = Me.MarkerConfig
        Me.WFMarkerList.FiltrosListagem = Me.FiltrosListagem
        Me.WFMarkerList.PopUpConfigId = Me.PopUpConfigId
        Me.WFMarkerList.CustomColumnsList = Me.CustomColsList

        HidePanels()
        WFMarkerList.LoadItemsList(exportView)
    End Sub

    ''' <summary>
    ''' Enabling the timer makes refreshTimer_Tick retry the load while the executing label is
    ''' shown.
    ''' </summary>
    Private Sub IMarkerParent_ShowWaiting(mode As String) Implements IMarkerParent.ShowWaiting
        lblExecuting.Visible = True
        refreshTimer.Enabled = True
        WFMarkerList.Visible = False
    End Sub

    Public Sub ShowNoItems(mode As String) Implements IMarkerParent.ShowNoItems
        lblNoItemsFound.Visible = True
        WFMarkerList.Visible = False
    End Sub

    ''' <summary>
    ''' HidePanels disables the timer, so polling continues only if this load calls ShowWaiting
    ''' again.
    ''' </summary>
    Private Sub refreshTimer_Tick(sender As Object, e As EventArgs) Handles refreshTimer.Tick
        HidePanels()
        WFMarkerList.LoadItemsList(False)
    End Sub

    ''' <summary>
    ''' Restores the default state: list shown, messages hidden, polling off.
    ''' </summary>
    Public Sub HidePanels()
        lblExecuting.Visible = False
        refreshTimer.Enabled = False
        lblNoItemsFound.Visible = False
        WFMarkerList.Visible = True
    End Sub

End Class
