' Drives the tile dashboard of a workflow control panel: tiles for processes, process SLAs, steps,
' step SLAs and user productivity, plus a filtered item list in the WFPainelItems child. Clicking
' a tile toggles one of five integer filters, resets the list to its first page and calls Refresh,
' which rebuilds every tile section and then the list. The filters and the user's managed-items
' list survive postbacks through a custom view-state wrapper. The user-data and SLA lists are
' cached only for the current request. The _ContentLoaded flag lets PreRender rebuild the panel
' once when no event handler already did.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Services.Listagens
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class WFPainelTiles
    Inherits System.Web.UI.UserControl
#Region "ViewState"

    ''' <summary>
    ''' Wraps the base view state together with the five selection filters and the managed-items
    ''' list, so all of them are restored as one object on postback.
    ''' </summary>
    <Serializable()>
    Private Class ControlPanelState
        Public Property BaseState As Object
        Public Property CurrentProcess As Integer
        Public Property CurrentStep As Integer
        Public Property CurrentUser As Integer
        Public Property CurrentProcessSLA As Integer
        Public Property CurrentStepSLA As Integer
        Public Property ManagedItems As IEnumerable(Of PainelControleResumo)

    End Class

    Protected Overrides Sub LoadViewState(savedState As Object)
        ' Saved state that is not a ControlPanelState goes to the base class unchanged. Only a
        ' wrapped state restores the filters and the cached managed items.
        Dim panelState = TryCast(savedState, ControlPanelState)
        Dim newState = savedState
        If panelState IsNot Nothing Then
            newState = panelState.BaseState
            Me._ManagedItems = panelState.ManagedItems
            CurrentProcess = panelState.CurrentProcess
            CurrentStep = panelState.CurrentStep
            CurrentUser = panelState.CurrentUser
            CurrentProcessSLA = panelState.CurrentProcessSLA
            CurrentStepSLA = panelState.CurrentStepSLA
        End If
        MyBase.LoadViewState(newState)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Dim panelState As New ControlPanelState
        ' The base state is nested inside the wrapper, so LoadViewState has to unwrap it before
        ' calling MyBase.LoadViewState.
        panelState.BaseState = MyBase.SaveViewState()
        panelState.CurrentProcess = CurrentProcess
        panelState.CurrentStep = CurrentStep
        panelState.CurrentUser = CurrentUser
        panelState.CurrentProcessSLA = CurrentProcessSLA
        panelState.CurrentStepSLA = CurrentStepSLA
        ' Reading the property here triggers the lazy load if nothing has loaded the list yet, so
        ' the list is always saved and later postbacks skip the service call.
        panelState.ManagedItems = Me.ManagedItems
        Return panelState
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' The five filters hold 0 when nothing is selected. ShowDetails treats any nonzero value as an
    ''' active filter.
    ''' </summary>
    Private Property CurrentProcess As Integer
    Private Property CurrentStep As Integer
    Private Property CurrentUser As Integer
    Private Property CurrentProcessSLA As Integer
    Private Property CurrentStepSLA As Integer

    Private ReadOnly Property PanelControl As WFPainel
        Get
            ' The cast assumes this control sits exactly three levels below a WFPainel. The
            ' panel's flags, contrast-color helper and update panel all come through this
            ' property.
            Return Parent.Parent.Parent
        End Get
    End Property

    Private _ManagedItems As IEnumerable(Of PainelControleResumo) = Nothing
    Private ReadOnly Property ManagedItems As IEnumerable(Of PainelControleResumo)
        Get
            ' The list is loaded once, then reused for this request and restored from view state
            ' on later postbacks. It is never reloaded while the control's state persists.
            If _ManagedItems Is Nothing Then
                _ManagedItems = Services.Listagens.PainelControle.ListUserManagedProcesses()
            End If
            Return _ManagedItems
        End Get
    End Property

    Private _ContentLoaded As Boolean
#End Region

#Region "Initialization"

    Public Sub PageLoad()
        ' Cleared on every load, so PreRender can tell whether any handler in this request has
        ' already called Refresh.
        Me._ContentLoaded = False
        If Not IsPostBack Then
            LoadRegionalization()
            Me.Refresh()
        End If
        ' Runs on every request, including async postbacks, so the accordion script is
        ' re-initialised after each update-panel refresh.
        RegisterScript()
    End Sub

    Public Sub RegisterScript()
        ' Requires the parent panel to contain a control with the id "updControlPanel". The
        ' constant key means the startup script is registered at most once per response.
        Dim updControlPanel = CType(PanelControl.FindControl("updControlPanel"), UpdatePanel)
        ScriptManager.RegisterStartupScript(updControlPanel, updControlPanel.GetType, "CONTROLPANELTILESINIT", "accordionController.init(true);", True)
    End Sub


    Private Sub LoadRegionalization()
        litprocesses.Text = Domain.MngGlossary.GetText("processes")
        litslaproc.Text = Domain.MngGlossary.GetText("procsla")
        lbletapa.Text = Domain.MngGlossary.GetText("stepstep")
        lblslaetapa.Text = Domain.MngGlossary.GetText("stepssla")
        lblprodutividadeusuarios.Text = Domain.MngGlossary.GetText("userproductivity")
        ' The search box is shown only when the parent panel enables search. The other lines only
        ' fill in localized labels.
        phFilter.Visible = PanelControl.EnableSearch
        txtSearchText.Attributes.Add("placeholder", Domain.MngGlossary.GetText("searchWorkflowItems"))
        tooltipAttached.Text = Domain.MngGlossary.GetText("tooltipAttached")
        tooltipUnbound.Text = Domain.MngGlossary.GetText("tooltipUnbound")
        tooltipAttachedLbl.Text = Services.MngGlossary.GetText("attacheditems")
        tooltipUnboundLbl.Text = Services.MngGlossary.GetText("unattached")
    End Sub

    Public Sub Refresh()
        ' Set first, so the PreRender fallback does not rebuild the panel a second time in the
        ' same request.
        _ContentLoaded = True
        ' A step only makes sense inside a selected process, so the step filter is dropped
        ' whenever no process is selected.
        If Me.CurrentProcess = 0 Then Me.CurrentStep = 0
        Me.ShowProcesses()
        Me.ShowProcessSLA()
        Me.ShowSteps()
        Me.ShowStepsSLA()
        Me.ShowUsers()
        ' Runs last because it reads all the filters, which the tile click handlers have already
        ' updated.
        Me.ShowDetails()

    End Sub


#End Region

#Region "Processes"
#Region "Properties"

    Private ReadOnly Property ProcessIds As IEnumerable(Of Integer)
        Get
            ' With a process selected, only that id is returned, signed as stored. Otherwise the
            ' managed process ids are folded to absolute values and de-duplicated, so -7 and 7
            ' count as one process.
            If CurrentProcess <> 0 Then Return New List(Of Integer)({CurrentProcess})
            Return Me.ManagedItems.Select(Function(m) Math.Abs(m.ProcessId)).Distinct
        End Get
    End Property

    Private ReadOnly Property UserManagedProcesses As IEnumerable(Of Integer)
        Get
            ' These are processes where the user is process manager. The raw ProcessId is used
            ' here, with no absolute value.
            Dim processList As IEnumerable(Of Integer) = Me.ManagedItems.Where(Function(m) m.IsProcessManager).Select(Function(m) m.ProcessId).Distinct
            If processList IsNot Nothing AndAlso processList.Any Then
                If CurrentProcess = 0 Then Return processList
                ' The selected process is checked by absolute value but returned as stored. For
                ' example, a selection of -7 with 7 in the list returns {-7}, while a selection
                ' the user does not manage returns an empty list.
                If processList.Contains(Math.Abs(CurrentProcess)) Then Return New List(Of Integer)({CurrentProcess})
            End If
            Return New List(Of Integer)
        End Get
    End Property

    Private ReadOnly Property UserManagedSteps As IEnumerable(Of Integer)
        Get
            Dim steplist As IEnumerable(Of Integer)
            If CurrentProcess = 0 Then
                ' Steps the user manages as step manager only; rows where the user is process
                ' manager are excluded.
                steplist = Me.ManagedItems.Where(Function(m) Not m.IsProcessManager).Select(Function(m) m.StepId).Distinct
            Else
                ' With a process selected, only step-manager rows whose ProcessId equals the
                ' selection exactly are kept.
                steplist = Me.ManagedItems.Where(Function(m) m.ProcessId = CurrentProcess AndAlso Not m.IsProcessManager).Select(Function(m) m.StepId).Distinct
            End If
            If steplist IsNot Nothing AndAlso steplist.Any Then Return steplist
            Return New List(Of Integer)
        End Get
    End Property

    Private ReadOnly Property ProcessUserData As IEnumerable(Of PainelControleResumoUser)
        Get
            ' Computed on first access from the filters in effect at that moment. The field is not
            ' saved in view state, so each request recomputes it once.
            If _ProcessUserData Is Nothing Then
                _ProcessUserData = Services.Listagens.PainelControle.ListUserData(UserManagedProcesses, UserManagedSteps, "PROCESS")
            End If
            Return _ProcessUserData
        End Get
    End Property

    Dim _ProcessUserData As IEnumerable(Of PainelControleResumoUser) = Nothing

    Private ReadOnly Property StepUserData As IEnumerable(Of PainelControleResumoUser)
        Get
            If _StepUserData Is Nothing Then
                ' Same service call as ProcessUserData, but with the "STEP" mode.
                ' GetMaxUserStepPendencies reads it per step.
                _StepUserData = Services.Listagens.PainelControle.ListUserData(UserManagedProcesses, UserManagedSteps, "STEP")
            End If
            Return _StepUserData
        End Get
    End Property

    Private _StepUserData As IEnumerable(Of PainelControleResumoUser) = Nothing

#End Region
#Region "Processes"

    Private Sub ShowProcesses()
        ' Hidden by default, so an early exit leaves the section invisible rather than showing
        ' stale tiles.
        phProcesses.Visible = False
        If Not PanelControl.ShowProcesses Then Exit Sub
        If Not If(ProcessIds?.Any, False) Then Exit Sub
        phProcesses.Visible = True
        litProcessCount.Text = "0"
        ' The last argument tells the service whether no process is selected. Each result row
        ' becomes an anonymous tile whose string fields feed CSS classes and labels in the
        ' repeater.
        Dim processList = Services.Listagens.PainelControle.ListProcessData(Me.UserManagedProcesses, Me.UserManagedSteps, Me.CurrentProcess = 0).Select(Function(p) New With {
            .Id = p.ProcessId,
            .IsSelected = If(Me.CurrentProcess = p.ProcessId, "selected", ""),
            .IsStopped = If(p.ProcessId < 1, "stopped", ""),
            .ViewMode = GetViewMode(p),
            .Name = p.ProcessName,
            .ItemsCount = p.ItemsCount,
            .ItemsCountMsg = Services.MngGlossary.GetText("items").ToLower(),
            .PendenciesCount = p.PendenciesCount,
            .PendenciesCountMsg = Services.MngGlossary.GetText("pendencies").ToLower(),
            .SLAPCT = Int(p.OnTimePCT).ToString,
            .SLAMsg = Services.MngGlossary.GetText("slaontime"),
            .MostPendenciesUser = GetMaxUserPendencies(p.ProcessId),
            .MostPendenciesMsg = Services.MngGlossary.GetText("mostpendencies"),
            .LastCreated = GetLastCreated(p),
            .LastCreatedMsg = Services.MngGlossary.GetText("lastcreated"),
            .Watermark = Services.MngGlossary.GetText("process"),
            .StoppedTitle = If(p.ProcessId < 1, Services.MngGlossary.GetText("stpditems"), String.Empty)
        })
        If processList?.Any Then
            litProcessCount.Text = processList.Count.ToString
        End If
        ' Tiles are sorted by name for display. The count shown above stays the unsorted total.
        rptProcesses.DataSource = processList.Select(Function(p) p).OrderBy(Function(p) p.Name)
        rptProcesses.DataBind()
    End Sub

    Private Function GetViewMode(pData As PainelControleResumo) As String
        ' Because UserManagedProcesses narrows to the selected process, only that process can get
        ' PROCESSADMIN while a selection is active.
        If Me.UserManagedProcesses.Contains(pData.ProcessId) Then Return "PROCESSADMIN"
        Return "STEPADMIN"
    End Function

    Private Function GetMaxUserPendencies(processId As Integer) As String
        If Me.UserManagedProcesses.Contains(processId) Then
            ' Picks the user with the highest TotalPendenciesCount for this process. On a tie, the
            ' first row in ProcessUserData order wins, because OrderByDescending keeps the
            ' original order of equal keys.
            Dim topUser = Me.ProcessUserData.Where(Function(p) p.ProcessId = processId).Select(Function(p) p).OrderByDescending(Function(p) p.TotalPendenciesCount).FirstOrDefault
            If topUser IsNot Nothing Then
                ' Produces text such as "<user name> (12 pendencies)", with the localized word in
                ' lower case.
                Return $"{topUser.UserName} ({topUser.TotalPendenciesCount} {Services.MngGlossary.GetText("pendencies").ToLower()})"
            End If
        End If
        Return String.Empty
    End Function

    Private Function GetLastCreated(pData As PainelControleResumo) As String
        ' The last-created timestamp is shown only to process managers. Step-only managers get an
        ' empty string.
        If Me.UserManagedProcesses.Contains(pData.ProcessId) Then Return $"{pData.LastCreated.ToShortDateString} {pData.LastCreated.ToShortTimeString}"
        Return String.Empty
    End Function

    Protected Sub Process_Click(sender As Object, e As EventArgs)
        Dim clickedProcess = TryCast(sender, IButtonControl)
        If clickedProcess Is Nothing Then Exit Sub
        ' Non-numeric arguments are ignored silently. A numeric string is then converted
        ' implicitly to Integer.
        If Not IsNumeric(clickedProcess.CommandArgument) Then Exit Sub
        ' The item list goes back to its first page before the filter changes, so the user does
        ' not land on a page that may no longer exist.
        WFPainelItems.SetCurrentPage(0)
        Dim processId As Integer = clickedProcess.CommandArgument
        If CurrentProcess = processId Then
            ' Clicking the selected tile again clears the filter, since Nothing becomes 0 for an
            ' Integer.
            CurrentProcess = Nothing
        Else
            CurrentProcess = processId
        End If
        Me.Refresh()
    End Sub
#End Region

#End Region

#Region "ProcessSLA"

    Public ReadOnly Property SLAList As IEnumerable(Of Objects.EtapaSla)
        Get
            If _SLAList Is Nothing Then
                ' Loaded once per request from the SLA configuration, with no filter applied.
                _SLAList = DrataVia.WFWorkflow.Services.Processo.Configuration.SLA.List
            End If
            Return _SLAList
        End Get
    End Property
    Private _SLAList As IEnumerable(Of Objects.EtapaSla) = Nothing

    Public ReadOnly Property SLASOk As IEnumerable(Of Integer)
        Get
            If _SLASOk Is Nothing Then

                ' Takes the Ordem of the first SLA in list order that has GeraAtraso set, or 0 if
                ' none has it. For example, Ordem 1, 2 and 3 with GeraAtraso only on 3 gives 3, so
                ' the ids of Ordem 1 and 2 are returned.
                Dim firstSLANoDelay = SLAList.Where(Function(s) s.GeraAtraso).Select(Function(s) s.Ordem).FirstOrDefault
                _SLASOk = SLAList.Where(Function(s) s.Ordem < firstSLANoDelay).Select(Function(s) s.Id)
            End If
            Return _SLASOk
        End Get
    End Property
    Private _SLASOk As IEnumerable(Of Integer) = Nothing

    Private Sub ShowProcessSLA()
        phProcessSLA.Visible = False
        If Not PanelControl.ShowProcessSLAs Then Exit Sub
        If Not If(ProcessIds?.Any, False) Then Exit Sub
        phProcessSLA.Visible = True
        ' Uses the same managed process and step lists as the process tiles, so the SLA tiles
        ' follow the current process selection.
        Dim processSLAList = Services.Listagens.PainelControle.ListProcessSLAData(UserManagedProcesses, UserManagedSteps, CurrentProcess = 0)

        If processSLAList?.Any Then
            ' Adjusts the percentages before projection, so the displayed values include the extra
            ' point.
            CheckPCT(processSLAList)
            Dim slas = processSLAList.Select(Function(s) New With {.Id = s.ProcessSLAId,
                                                                   .Name = $"SLA {s.ProcessSLAName}",
                                                                   .SLAPCT = Int(s.OnTimePCT).ToString,
                                                                   .Color = s.ProcessSLAColor,
                                                                   .FontColor = PanelControl.GetContrastColor(s.ProcessSLAColor),
                                                                   .ItemsCount = s.ItemsCount,
                                                                   .ItemsCountMsg = Services.MngGlossary.GetText("items").ToLower(),
                                                                   .PendenciesCount = s.PendenciesCount,
                                                                   .PendenciesCountMsg = Services.MngGlossary.GetText("pendencies").ToLower(),
                                                                   .Watermark = Services.MngGlossary.GetText("procsla"),
                                                                   .IsSelected = If(Me.CurrentProcessSLA = s.ProcessSLAId, "selected", "")})
            rptSLAProc.DataSource = slas
            rptSLAProc.DataBind()
        End If
    End Sub

    Private Sub ShowStepsSLA()
        phStepsSLA.Visible = False
        If Not PanelControl.ShowStepsSLAs Then Exit Sub
        ' The section is also hidden when the selected process id is negative, that is, a stopped
        ' process.
        If Not If(Me.ProcessIds?.Any, False) OrElse Me.CurrentProcess < 0 Then Exit Sub
        phStepsSLA.Visible = True
        ' Unlike the process SLAs, this call receives the plain process ids instead of the managed
        ' lists, and Nothing as its second argument.
        Dim stepSLAList = Services.Listagens.PainelControle.ListStepsSLAData(Me.ProcessIds, Nothing)

        If stepSLAList?.Any Then
            CheckPCT(stepSLAList)
            Dim stepSLAs = stepSLAList.Select(Function(s) New With {.Id = s.StepSLAId,
                                                                   .Name = $"SLA {s.StepSLAName}",
                                                                   .SLAPCT = Int(s.OnTimePCT).ToString,
                                                                   .Color = s.StepSLAColor,
                                                                   .FontColor = PanelControl.GetContrastColor(s.StepSLAColor),
                                                                   .PendenciesCount = s.PendenciesCount,
                                                                   .PendenciesCountMsg = Services.MngGlossary.GetText("pendencies").ToLower(),
                                                                   .Watermark = Services.MngGlossary.GetText("procsla"),
                                                                   .IsSelected = If(Me.CurrentStepSLA = s.StepSLAId, "selected", "")})
            rptSLAStep.DataSource = stepSLAs
            rptSLAStep.DataBind()
        End If
    End Sub


    ''' <summary>
    ''' Repairs rounding so the displayed percentages add up to 100. Each value is truncated with
    ''' Int and summed; if the sum is neither 100 nor 0, the entry with the highest OnTimePCT gets
    ''' one more point. For example, 33.4, 33.3 and 33.3 truncate to 99, so 33.4 becomes 34.4 and is
    ''' shown as 34.
    ''' </summary>
    Private Sub CheckPCT(ByRef slas As IEnumerable(Of PainelControleResumo))
        Dim total = slas.Select(Function(s) Int(s.OnTimePCT)).Sum
        If total <> 100 AndAlso total <> 0 Then
            ' Only one entry is raised, by exactly one point, whatever the size of the gap.
            Dim maxPCT = slas.Select(Function(s) s).OrderByDescending(Function(s) s.OnTimePCT).First
            maxPCT.OnTimePCT += 1
        End If
    End Sub

    Protected Sub SLAProcess_Click(sender As Object, e As EventArgs)
        Dim clickedProcess = TryCast(sender, IButtonControl)
        If clickedProcess Is Nothing Then Exit Sub
        If Not IsNumeric(clickedProcess.CommandArgument) Then Exit Sub
        WFPainelItems.SetCurrentPage(0)
        Dim processSLAId As Integer = clickedProcess.CommandArgument
        ' Works like Process_Click, but toggles the process-SLA filter.
        If CurrentProcessSLA = processSLAId Then
            CurrentProcessSLA = Nothing
        Else
            CurrentProcessSLA = processSLAId
        End If
        Me.Refresh()
    End Sub

    Protected Sub SLAStep_Click(sender As Object, e As EventArgs)
        Dim clickedProcess = TryCast(sender, IButtonControl)
        If clickedProcess Is Nothing Then Exit Sub
        If Not IsNumeric(clickedProcess.CommandArgument) Then Exit Sub
        WFPainelItems.SetCurrentPage(0)
        Dim processSLAId As Integer = clickedProcess.CommandArgument
        ' Works like Process_Click, but toggles the step-SLA filter.
        If CurrentStepSLA = processSLAId Then
            CurrentStepSLA = Nothing
        Else
            CurrentStepSLA = processSLAId
        End If
        Me.Refresh()
    End Sub

#End Region

#Region "Steps"
    Private Sub ShowSteps()
        ' Steps are shown only for a selected, positive process id. Stopped (negative) processes
        ' and the no-selection state hide the section.
        phSteps.Visible = CurrentProcess > 0
        If phSteps.Visible Then
            Dim stepList = Services.Listagens.PainelControle.ListProcessStepData(CurrentProcess)
            If stepList?.Any Then
                Dim steps = stepList.Select(Function(s) New With {
                                                                   .Id = s.StepId,
                                                                   .IsSelected = If(Me.CurrentStep = s.StepId, "selected", ""),
                                                                   .Name = s.StepName,
                                                                   .ItemsCount = s.ItemsCount,
                                                                   .ItemsCountMsg = Services.MngGlossary.GetText("items").ToLower(),
                                                                   .PendenciesCount = s.PendenciesCount,
                                                                   .PendenciesMsg = Services.MngGlossary.GetText("pendencies").ToLower(),
                                                                   .SLAPCT = Int(s.OnTimePCT).ToString,
                                                                   .SLAMsg = Services.MngGlossary.GetText("slaontime"),
                                                                   .MostPendenciesUser = GetMaxUserStepPendencies(s.StepId),
                                                                   .MostPendenciesMsg = Services.MngGlossary.GetText("mostpendencies"),
                                                                   .LastStart = GetLastStart(s),
                                                                   .LastStartMsg = Services.MngGlossary.GetText("laststart"),
                                                                   .Watermark = Services.MngGlossary.GetText("wfstep")
                                                                   })

                ' Step tiles are sorted by name before binding.
                rptSteps.DataSource = steps.Select(Function(s) s).OrderBy(Function(s) s.Name)
                Me.rptSteps.DataBind()
            End If
        End If
    End Sub

    Protected Sub Step_Click(sender As Object, e As EventArgs)
        Dim clickedStep = TryCast(sender, IButtonControl)
        If clickedStep Is Nothing Then Exit Sub
        If Not IsNumeric(clickedStep.CommandArgument) Then Exit Sub
        WFPainelItems.SetCurrentPage(0)
        Dim stepId As Integer = clickedStep.CommandArgument
        If CurrentStep = stepId Then
            CurrentStep = Nothing
        Else
            CurrentStep = stepId
        End If
        Me.Refresh()
    End Sub

    Private Function GetMaxUserStepPendencies(stepId As Integer) As String

        ' Unlike the process version, this does not check management rights. It picks the step's
        ' user with the most pendencies, and the first row wins on a tie.
        Dim topUser = Me.StepUserData.Where(Function(s) s.StepId = stepId).Select(Function(p) p).OrderByDescending(Function(p) p.TotalPendenciesCount).FirstOrDefault
        If topUser IsNot Nothing Then
            Return $"{topUser.UserName} ({topUser.TotalPendenciesCount} {Services.MngGlossary.GetText("pendencies").ToLower()})"
        Else
            Return String.Empty
        End If
    End Function

    Private Function GetLastStart(pData As PainelControleResumo) As String
        ' The last step start is shown only when the user manages the step's whole process.
        If Me.UserManagedProcesses.Contains(pData.ProcessId) Then Return $"{pData.LastStepStart.ToShortDateString} {pData.LastStepStart.ToShortTimeString}"
        Return String.Empty
    End Function

#End Region

#Region "Users"
    Private Sub ShowUsers()
        phUserProductivity.Visible = False
        If Not PanelControl.ShowProductivity Then Exit Sub
        ' Productivity is hidden for stopped (negative) process selections, as the step SLAs are.
        If Not If(Me.ProcessIds?.Any, False) OrElse CurrentProcess < 0 Then Exit Sub
        phUserProductivity.Visible = True

        Dim userList = Services.Listagens.PainelControle.ListUserData(Me.UserManagedProcesses, Me.UserManagedSteps, "USER")

        If userList?.Any Then
            Dim users = userList.Select(Function(s) New With {
                                                               .Id = s.UserId,
                                                               .Name = s.UserName,
                                                               .Avatar = GetUserAvatar(s),
                                                               .AttachedCount = s.AttachedPendenciesCount,
                                                               .AttachedCountMsg = Services.MngGlossary.GetText("attacheditems"),
                                                               .NonAttachedCount = s.GroupPendenciesCount,
                                                               .NonAttachedCountMsg = Services.MngGlossary.GetText("unattached"),
                                                               .PCTAttached = Int(s.AttachedPendenciesCount / s.TotalPendenciesCount * 100),
                                                               .PendenciesCount = s.TotalPendenciesCount,
                                                               .PendenciesCountMsg = Services.MngGlossary.GetText("pendencies").ToLower(),
                                                               .StepCount = s.StepCount,
                                                               .StepCountMsg = Services.MngGlossary.GetText("wfsteps"),
                                                               .Watermark = Services.MngGlossary.GetText("docuser"),
                                                               .IsSelected = If(Me.CurrentUser = s.UserId, "selected", "")
                                                               })
            rptUsers.DataSource = users.Select(Function(s) s).OrderBy(Function(s) s.Name)
            Me.rptUsers.DataBind()
        End If
    End Sub

    Function GetUserAvatar(s As PainelControleResumoUser) As String
        If String.IsNullOrWhiteSpace(s.UserAvatar) Then Return String.Empty
        ' The avatar path is the configured users folder, then the user id, then the file name.
        ' For example, id 15 with "a.png" gives "<users path>15/a.png". Users without an avatar
        ' get an empty string.
        Return $"{Settings.AppSettings.Paths.Users}{s.UserId}/{s.UserAvatar}"
    End Function


    Protected Sub User_Click(sender As Object, e As EventArgs)
        Dim clickedUser = TryCast(sender, IButtonControl)
        If clickedUser Is Nothing Then Exit Sub
        If Not IsNumeric(clickedUser.CommandArgument) Then Exit Sub
        WFPainelItems.SetCurrentPage(0)
        Dim userId As Integer = clickedUser.CommandArgument
        ' Works like Process_Click, but toggles the user filter.
        If CurrentUser = userId Then
            CurrentUser = Nothing
        Else
            CurrentUser = userId
        End If
        Me.Refresh()
    End Sub

#End Region

#Region "Details"
    Private Sub ShowDetails()
        ' The filtered list is bound if the search box has text or any filter is nonzero.
        ' Otherwise the child control shows its initial, unfiltered state.
        If Not String.IsNullOrWhiteSpace(txtSearchText.Text) OrElse
        Me.CurrentProcess <> 0 OrElse Me.CurrentStep <> 0 OrElse Me.CurrentProcessSLA <> 0 OrElse Me.CurrentStepSLA <> 0 OrElse Me.CurrentUser <> 0 Then
            ' Passes all five filters in a fixed order, then 0, then the raw search text.
            Me.WFPainelItems.BindList(CurrentProcess, CurrentStep, CurrentProcessSLA, CurrentStepSLA, CurrentUser, 0, txtSearchText.Text)
        Else
            Me.WFPainelItems.Initialize()
        End If

    End Sub

    Private Sub txtSearchText_TextChanged(sender As Object, e As EventArgs) Handles txtSearchText.TextChanged

        ' Search text is applied only through ShowDetails, so the whole panel is rebuilt. Setting
        ' the flag here also stops the PreRender fallback from running again.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Event handlers run between Load and PreRender, so by this point _ContentLoaded is true if
    ''' any click or search handler in this control has already refreshed.
    ''' </summary>
    Private Sub WFPainelTiles_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' If There was a postback from a diferent user control, refresh list anyway
        If Not _ContentLoaded Then Me.Refresh()
    End Sub

#End Region

End Class
