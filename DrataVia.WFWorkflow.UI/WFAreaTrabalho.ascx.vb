' Keeps a workflow work-area control's state across postbacks and later visits, and reads
' encrypted deep-link values from the query string. SaveViewState packs the control's fields into
' an AreaTrabalhoState and returns it as view state. It also hands a copy to SaveToCache under a
' per-user, per-control key, and SaveSearchState stores the simple and advanced search panels
' beside it. On a first request with LOADSTATE=1, ReloadState feeds the cached snapshot back
' through LoadViewState and then refills the search controls. OpenItemType and FilterType sit in
' the snapshot, but a matching query-string value overrides whatever was restored.
#Region " Imports "
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports System.Collections.Generic
Imports System.Collections
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Objects.ValueObjects
Imports System
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports Lorvavex.Apis
Imports DrataVia.BaseProviders
Imports DrataVia.ValdaRex.UI
Imports System.Linq
Imports System.Web.UI.DataVisualization.Charting
Imports DrataVia.ServerControls

#End Region
Partial Public Class WFAreaTrabalho
    Inherits DrataVia.WFWorkflow.UI.ModuleFactory


#Region "Serialization Classes"

    ' AreaTrabalhoState (the control's state snapshot) stands once, in WFAreaTrabalho.ColumnProviders.aspx.vb.


#End Region


#Region "State Persistence"




    ''' <summary>
    ''' This property and the ones after it, through TilesNames, round-trip through
    ''' AreaTrabalhoState in SaveViewState and LoadViewState. A new state property has to be added
    ''' to both methods, or it comes back unset after a postback or a cache reload.
    ''' </summary>
    Private Property Inicializado As Boolean
        Get
            Return _Inicializado
        End Get
        Set(ByVal value As Boolean)
            _Inicializado = value
        End Set
    End Property

    Private Property ItemConfig As Objects.AreadeTrabalho.Configuracao
        Get
            Return _ItemConfig
        End Get
        Set(ByVal value As Objects.AreadeTrabalho.Configuracao)
            _ItemConfig = value
        End Set
    End Property




    Private Property CurrentItemType As String
        Get
            Return _CurrentItemType
        End Get
        Set(ByVal value As String)
            _CurrentItemType = value
        End Set
    End Property



    Private Property CurrentProcessId As Integer
        Get
            Return _CurrentProcessId
        End Get
        Set(ByVal value As Integer)
            _CurrentProcessId = value
        End Set
    End Property


    Private Property CurrentParentSelected As Integer
        Get
            Return _CurrentParentSelected
        End Get
        Set(ByVal value As Integer)
            _CurrentParentSelected = value
        End Set
    End Property

    Private Property SortField As String
        Get
            Return _SortField
        End Get
        Set(ByVal value As String)
            _SortField = value
        End Set
    End Property


    Private Property LastAction As String
        Get
            Return _LastAction
        End Get
        Set(ByVal value As String)
            _LastAction = value
        End Set
    End Property


    ''' <summary>
    ''' The auto-properties below also travel in the snapshot. ListFilters and TilesNames are stored
    ''' as object references, so whatever is assigned here is what gets cached.
    ''' </summary>
    Protected Property MostrarResumo As Boolean

    Protected Property ListFilters As Dictionary(Of String, String)


    Private Property TilesNames As IList(Of Listagem.ItemAgrupador)


    ''' <summary>
    ''' Builds the cache key shared by the view-state snapshot and the ".SEARCH" and ".ADVSEARCH"
    ''' entries. For example, user 42 and control ID "Area1" give "USR:42-CTT:Area1". It returns an
    ''' empty string when there is no current user, when the user Id is 0, or when reading the user
    ''' throws.
    ''' </summary>
    Private Function GetStateKey() As String
        Try
            If (ValdaRex.Management.Settings.CurrentUser Is Nothing) OrElse (ValdaRex.Management.Settings.CurrentUser.Id = 0) Then
                Return String.Empty
            End If
            Return String.Format("USR:{0}-CTT:{1}", ValdaRex.Management.Settings.CurrentUser.Id, Me.ID)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The base view state is nested inside the snapshot as BaseState, so LoadViewState can unwrap
    ''' it and hand it back to the base class.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object

        Dim tCurrentState As New AreaTrabalhoState With {.BaseState = MyBase.SaveViewState(),
                                                    .Inicializado = Me.Inicializado,
                                                    .ItemConfig = Me.ItemConfig,
                                                    .CurrentItemType = Me.CurrentItemType,
                                                    .CurrentProcessId = Me.CurrentProcessId,
                                                    .CurrentParentSelected = Me.CurrentParentSelected,
                                                    .SortField = Me.SortField,
                                                    .LastAction = Me.LastAction,
                                                    .MostrarResumo = Me.MostrarResumo,
                                                    .ListFilters = Me.ListFilters,
                                                    .TilesNames = Me.TilesNames,
                                                    .ListType = OpenItemType,
                                                    .FilterType = FilterType
                                                  }

        ' The same snapshot is also cached for PersistTimespan so that ReloadState can restore it
        ' on a later non-postback request.
        SaveToCache(GetStateKey(), tCurrentState, PersistTimespan, Nothing)


        ' Runs on every view-state save, so the cached search entries always match the panels as
        ' last rendered.
        SaveSearchState()

        Return tCurrentState

    End Function

    ''' <summary>
    ''' Accepts either a snapshot from page view state or one pulled from cache by ReloadState. Any
    ''' other object, including Nothing, goes to the base class unchanged.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim tSnapshot = savedState
        Dim tCurrentState = TryCast(savedState, AreaTrabalhoState)

        If Not tCurrentState Is Nothing Then

            Inicializado = tCurrentState.Inicializado
            ItemConfig = tCurrentState.ItemConfig
            CurrentItemType = tCurrentState.CurrentItemType
            CurrentProcessId = tCurrentState.CurrentProcessId
            CurrentParentSelected = tCurrentState.CurrentParentSelected
            ' A missing sort field becomes an empty string, so later code never sees Nothing here.
            SortField = If(tCurrentState.SortField, String.Empty)
            LastAction = tCurrentState.LastAction
            ' From here on, only the nested base state is passed to MyBase.LoadViewState, never
            ' the wrapper.
            tSnapshot = tCurrentState.BaseState
            MostrarResumo = tCurrentState.MostrarResumo
            ListFilters = tCurrentState.ListFilters
            TilesNames = tCurrentState.TilesNames
            OpenItemType = tCurrentState.ListType
            FilterType = tCurrentState.FilterType


        End If
        MyBase.LoadViewState(tSnapshot)
    End Sub


    ''' <summary>
    ''' Returns True only on a first request where LOADSTATE is exactly "1". Any other non-blank
    ''' value, such as "0", returns False but still records False in the LOADSTATE cache entry.
    ''' </summary>
    Private Function LoadPreviousState() As Boolean

        If Page.IsPostBack Then Return False

        If String.IsNullOrWhiteSpace(Request("LOADSTATE")) Then
            Return False
        End If
        SaveToCache("WFAreaTrabalho.ascx_LOADSTATE", Request("LOADSTATE") = "1") ' to turn off state load on postback.

        Return Request("LOADSTATE") = "1"
    End Function

    ''' <summary>
    ''' Restoring happens in a fixed order. The snapshot is loaded first, then labels, then the
    ''' search controls, so that they build on the restored fields.
    ''' </summary>
    Private Sub ReloadState()
        If Not LoadPreviousState() Then
            Return
        End If
        ' Without a cached snapshot for this user and control, nothing is restored, including the
        ' search panels.
        If Not CacheContains(GetStateKey()) Then
            Return
        End If
        LoadViewState(GetFromCache(GetStateKey()))
        LoadLabels()
        LoadSearchState()
    End Sub

    Private Sub SaveSearchState()
        If pnlBuscaSimples.Visible Then
            ' The simple search is stored positionally as text|finished|SLAETAPA|SLAPROCESSO,
            ' for example "abc|True|False|True". LoadSearchState reads the three flags back
            ' from the end and joins the rest as the text, so the order must match.
            SaveToCache(String.Format("{0}.SEARCH", GetStateKey()), String.Format("{0}|{1}|{2}|{3}", txtBusca.Text, chkfinished.Checked, grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible, grdListagem.Columns.FindByUniqueName("SLAPROCESSO").Visible), PersistTimespan, Nothing)

        End If


        ' Every key is always added, even when its value is empty, because LoadSearchState reads
        ' each key by indexer without checking that it exists.
        If pnlBuscaAvancada.Visible Then

            Dim tAdvState As New Dictionary(Of String, String)
            tAdvState.Add("lstprocesso", lstprocesso.SelectedValue)
            tAdvState.Add("lstetapa", lstetapa.SelectedValue)
            ' Dates are written with CStr and read back with CDate, and both conversions use the
            ' current culture.
            tAdvState.Add("datefrom", If(datefrom.SelectedDate.HasValue, CStr(datefrom.SelectedDate.Value), String.Empty))
            tAdvState.Add("dateto", If(dateto.SelectedDate.HasValue, CStr(dateto.SelectedDate.Value), String.Empty))
            tAdvState.Add("UserPicker", UserPicker.SelectedValue)
            tAdvState.Add("txtitemid", txtitemid.Text)
            tAdvState.Add("txtitemname", txtitemname.Text)
            tAdvState.Add("txtParam1", txtParam1.Text)
            tAdvState.Add("txtParam2", txtParam2.Text)
            tAdvState.Add("txtParam3", txtParam3.Text)
            tAdvState.Add("txtParam4", txtParam4.Text)
            tAdvState.Add("txtParam5", txtParam5.Text)
            tAdvState.Add("txtParam6", txtParam6.Text)
            tAdvState.Add("txtParam7", txtParam7.Text)
            tAdvState.Add("txtParam8", txtParam8.Text)
            tAdvState.Add("txtParam9", txtParam9.Text)
            tAdvState.Add("txtParam10", txtParam10.Text)
            tAdvState.Add("txtBusca2", txtBusca2.Text)
            tAdvState.Add("chkFinished2", CStr(chkFinished2.Checked))
            ' The panel's inline style is kept so that an expanded or collapsed advanced search
            ' comes back the same way, which also drives searchToggleClass.
            tAdvState.Add("pnladvstate", pnlBuscaAvancada.Attributes("style"))
            tAdvState.Add("SLAETAPA", grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible.ToString)
            tAdvState.Add("SLAPROCESSO", grdListagem.Columns.FindByUniqueName("SLAPROCESSO").Visible.ToString)


            SaveToCache(String.Format("{0}.ADVSEARCH", GetStateKey()), tAdvState, PersistTimespan, Nothing)

        End If


        ' Writes the string "true" under the same cache key that LoadPreviousState and
        ' LoadSearchState write a Boolean to.
        SaveToCache("WFAreaTrabalho.ascx_LOADSTATE", "true") ' to turn off state load on postback.

    End Sub


    ''' <summary>
    ''' Returns "advsearch up" when the panel style contains "block", for example "display:block".
    ''' An empty style or "display:none" gives "advsearch".
    ''' </summary>
    Public ReadOnly Property searchToggleClass As String
        Get
            Dim tstate As String = pnlBuscaAvancada.Attributes("style")
            If String.IsNullOrWhiteSpace(tstate) OrElse Not tstate.Contains("block") Then Return "advsearch"
            Return "advsearch up"
        End Get


    End Property

    ''' <summary>
    ''' Restores what SaveSearchState cached under the same user and control key. Each part is
    ''' skipped when its cache entry is absent.
    ''' </summary>
    Private Sub LoadSearchState()

        If CacheContains(String.Format("{0}.SEARCH", GetStateKey())) Then
            ' The search text itself may contain "|", so only the last three pieces are treated as
            ' flags. For example, "a|b|True|False|True" gives the text "a|b", finished True,
            ' SLAETAPA hidden and SLAPROCESSO shown.
            Dim tstate As String() = CType(GetFromCache(String.Format("{0}.SEARCH", GetStateKey())), String).Split("|"c)
            txtBusca.Text = String.Join("|", tstate, 0, tstate.Length - 3)
            chkfinished.Checked = CBool(tstate(tstate.Length - 3))

            grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible = CBool(tstate(tstate.Length - 2))
            grdListagem.Columns.FindByUniqueName("SLAPROCESSO").Visible = CBool(tstate(tstate.Length - 1))
        End If

        If CacheContains(String.Format("{0}.ADVSEARCH", GetStateKey())) Then
            Dim tstate As Dictionary(Of String, String) = CType(GetFromCache(String.Format("{0}.ADVSEARCH", GetStateKey())), Dictionary(Of String, String))

            ' The process list is filled before its value is selected so the saved item is
            ' present. MontaEtapa then runs with that process selected, before the step value is
            ' set further down.
            If Not String.IsNullOrWhiteSpace(tstate("lstprocesso")) Then

                MontaProcesso()

                lstprocesso.SelectedValue = tstate("lstprocesso")

                MontaEtapa()
            End If

            If Not String.IsNullOrWhiteSpace(tstate("lstetapa")) Then
                lstetapa.SelectedValue = tstate("lstetapa")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("datefrom")) Then
                datefrom.SelectedDate = CDate(tstate("datefrom"))
            End If
            If Not String.IsNullOrWhiteSpace(tstate("dateto")) Then
                dateto.SelectedDate = CDate(tstate("dateto"))
            End If
            If Not String.IsNullOrWhiteSpace(tstate("UserPicker")) Then
                UserPicker.SelectedValue = tstate("UserPicker")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtitemid")) Then
                txtitemid.Text = tstate("txtitemid")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtitemname")) Then
                txtitemname.Text = tstate("txtitemname")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam1")) Then
                txtParam1.Text = tstate("txtParam1")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam2")) Then
                txtParam2.Text = tstate("txtParam2")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam3")) Then
                txtParam3.Text = tstate("txtParam3")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam4")) Then
                txtParam4.Text = tstate("txtParam4")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam5")) Then
                txtParam5.Text = tstate("txtParam5")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam6")) Then
                txtParam6.Text = tstate("txtParam6")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam7")) Then
                txtParam7.Text = tstate("txtParam7")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam8")) Then
                txtParam8.Text = tstate("txtParam8")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam9")) Then
                txtParam9.Text = tstate("txtParam9")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtParam10")) Then
                txtParam10.Text = tstate("txtParam10")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("txtBusca2")) Then
                txtBusca2.Text = tstate("txtBusca2")
            End If
            If Not String.IsNullOrWhiteSpace(tstate("chkFinished2")) Then
                chkFinished2.Checked = CBool(tstate("chkFinished2"))
            End If

            If Not String.IsNullOrWhiteSpace(tstate("SLAETAPA")) Then
                grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible = Convert.ToBoolean(tstate("SLAETAPA"))
            End If

            If Not String.IsNullOrWhiteSpace(tstate("SLAPROCESSO")) Then
                grdListagem.Columns.FindByUniqueName("SLAPROCESSO").Visible = Convert.ToBoolean(tstate("SLAPROCESSO"))
            End If

            ' The existing style attribute is removed before the saved one is added, so the panel
            ' ends up with only the saved style.
            pnlBuscaAvancada.Attributes.Remove("style")
            pnlBuscaAvancada.Attributes.Add("style", tstate("pnladvstate"))

        End If


        ' Records whether this request asked for LOADSTATE=1, the same flag that LoadPreviousState
        ' sets.
        SaveToCache("WFAreaTrabalho.ascx_LOADSTATE", Request("LOADSTATE") = "1") ' to turn off state load on postback.
    End Sub


#End Region

#Region "Deep Link"


    ''' <summary>
    ''' Only a first request can open an item from the link. On postbacks, or when OPENITEMID is
    ''' absent, the result is 0.
    ''' </summary>
    Private ReadOnly Property OpenItemId As Integer
        Get
            If Not Page.IsPostBack AndAlso Not String.IsNullOrEmpty(Request("OPENITEMID")) Then
                Return Encryption.DecNumber(Request("OPENITEMID"))
            End If
            Return 0
        End Get
    End Property

    Private ReadOnly Property OpenItemStepId As Integer
        Get
            If Not Page.IsPostBack AndAlso Not String.IsNullOrEmpty(Request("OPENITEMSTEPID")) Then
                Return Encryption.DecNumber(Request("OPENITEMSTEPID"))
            End If
            Return 0
        End Get
    End Property


    Private _openItemType As Constantes.ListType

    ''' <summary>
    ''' A LISTTYPE value in the query string wins on every read, including postbacks, and overwrites
    ''' the field that LoadViewState restored. Otherwise the stored field is returned.
    ''' </summary>
    Private Property OpenItemType As Constantes.ListType
        Get
            If Not String.IsNullOrEmpty(Request("LISTTYPE")) Then
                Dim tValue As Integer

                tValue = Encryption.DecNumber(Request("LISTTYPE"))

                _openItemType = CType(tValue, Constantes.ListType)
                Return _openItemType
            ElseIf Not IsNothing(_openItemType) Then
                Return _openItemType
            End If

            Return Nothing
        End Get
        Set(ByVal value As Constantes.ListType)
            _openItemType = value
        End Set
    End Property

    Private _filterType As Constantes.FilterType

    ''' <summary>
    ''' Follows the same pattern as OpenItemType: a FILTERTYPE value in the query string replaces
    ''' the stored field each time it is read.
    ''' </summary>
    Private Property FilterType As Constantes.FilterType
        Get
            If Not String.IsNullOrEmpty(Request("FILTERTYPE")) Then
                Dim tValue As Integer

                tValue = Encryption.DecNumber(Request("FILTERTYPE"))

                _filterType = CType(tValue, Constantes.FilterType)
                Return _filterType
            ElseIf Not IsNothing(_filterType) Then
                Return _filterType
            End If

            Return Nothing
        End Get
        Set(ByVal value As Constantes.FilterType)
            _filterType = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike OpenItemId, this is decoded on postbacks too, and it is 0 when FILTERSLA is absent.
    ''' </summary>
    Private ReadOnly Property SLAFilterValue As Integer
        Get
            If Not String.IsNullOrEmpty(Request("FILTERSLA")) Then
                Return Encryption.DecNumber(Request("FILTERSLA"))
            End If
            Return 0
        End Get
    End Property

#End Region


#Region " Variaveis e Propriedades da Classe "
    ''' <summary>
    ''' A fixed GUID string returned through the ModuleFactory override.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "17876C8B-9924-4DC0-A6CE-AF28AB250CFE"
        End Get
    End Property




    Protected WithEvents lblOutlookCount As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' The visibility of this grid's SLAETAPA and SLAPROCESSO columns is saved and restored by the
    ''' search-state methods.
    ''' </summary>
    Protected WithEvents grdListagem As Global.DrataVia.ServerControls.LorvavexGrid

    Protected WithEvents grdListagemHistorico As Global.DrataVia.ServerControls.LorvavexGrid

    Protected WithEvents btndelete As Global.System.Web.UI.WebControls.Button

    Protected WithEvents btnexecute As Global.System.Web.UI.WebControls.Button

    Protected WithEvents btnexport As Global.System.Web.UI.WebControls.Button

    Protected WithEvents btnexportHistory As Global.System.Web.UI.WebControls.Button

    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField

    Protected WithEvents hidGrafico As Global.System.Web.UI.WebControls.HiddenField

    Protected WithEvents myTooltipManager As Global.Telerik.Web.UI.RadToolTipManager

    Protected WithEvents LorvavexLoader As Global.DrataVia.WFWorkflow.UI.LorvavexLoader

    Protected WithEvents CustomWindowManager As Global.Telerik.Web.UI.RadWindowManager

    ''' <summary>
    ''' A window declared alongside CustomWindowManager and wired through WithEvents like the other
    ''' control fields.
    ''' </summary>
    Protected WithEvents WFListCustom As Global.Telerik.Web.UI.RadWindow

#End Region

End Class
