' Shows workflow statistics as a drill-down: processes, then the stages of one chosen process,
' then the users of one chosen stage, each with a summary of the SLAs it hit. ShowProcesses,
' ShowStages and ShowUsers each query Listagens.Estatisticas for the period given by StartDate and
' EndDate, bind a repeater and hand the collected SLA ids to ShowSLA. The chosen process, the
' chosen stage and the drill level (RenderMode) live in one StatisticsState object that wraps the
' base view state, so they survive postbacks. OnPreRender then shows or hides the lower panels
' from RenderMode alone, so each Show method only needs to set RenderMode and bind.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.Library
Imports DrataVia.ValdaRex
Imports DrataVia.WFWorkflow.Services
''' <summary>
''' Page module. Its drill-down state is kept in the custom view state below, not in the controls.
''' </summary>
Public Class WFEstatistica
   Inherits ModuleFactory
#Region "Controls"
   Protected WithEvents lblPeriod As Label
   Protected WithEvents ddlPeriod As DropDownList
   Protected WithEvents lblDtInterval As Literal
   Protected WithEvents pnCustomPeriod As Panel
   Protected WithEvents lblDtSearch As Label
   Protected WithEvents datefrom As ServerControls.DatePicker
   Protected WithEvents lblto As Label
   Protected WithEvents dateto As ServerControls.DatePicker
   Protected WithEvents btnsearch As Button
   Protected WithEvents h2proc As HtmlGenericControl
   Protected WithEvents lblprocesses As Literal
   Protected WithEvents rptProcesses As Repeater
   Protected WithEvents h2slaproc As HtmlGenericControl
   Protected WithEvents lblslaproc As Literal
   Protected WithEvents rptSLAProc As Repeater
   Protected WithEvents h2etapas As HtmlGenericControl
   Protected WithEvents lbletapa As Literal
   Protected WithEvents rptStages As Repeater
   Protected WithEvents h2slaletapa As HtmlGenericControl
   Protected WithEvents lblslaetapa As Literal
   Protected WithEvents rptSLAStage As Repeater
   Protected WithEvents h2produtividadeusuarios As HtmlGenericControl
   Protected WithEvents lblprodutividadeusuarios As Literal
   Protected WithEvents rptUsers As Repeater
#End Region
#Region "Properties MetaDados"
   Public Overrides ReadOnly Property ModuleGUID As String
       Get
           Return "387D501A-CA69-4165-A8F3-AC443D4F313B"
       End Get
   End Property
#End Region
#Region "States for View State and implementations"
   ''' <summary>
   ''' Holds the three drill-down values together with the base view state, so that a single object
   ''' can be saved and restored. It must stay serializable because the page stores it as view
   ''' state.
   ''' </summary>
   <Serializable()> _
   Private Class StatisticsState
       Public Property BaseState As Object
       Public Property RenderMode As RenderType
       Public Property CurrentProcess As Integer
       Public Property CurrentStage As Integer
   End Class
   ''' <summary>
   ''' Drill depth. Each level includes the panels of the levels above it, as laid out in
   ''' OnPreRender.
   ''' </summary>
   Private Enum RenderType As Short
       Processes = 0
       Stages = 1
       Users = 2
   End Enum
#End Region
#Region "Properties Screen"
   Public Overrides ReadOnly Property ModuleName As String
       Get
           Return "stats"
       End Get
   End Property
   'use this to define the state toe save in the view state
   Private Property RenderMode As RenderType
   'this property will keep the current process selected
   Private Property CurrentProcess As Integer
   'this property will keep the current process stage selected
   Private Property CurrentStage As Integer
   'this property will keep the name of the current process selected 
   Private ReadOnly Property CurrentProcessName As String
       Get
           ' Returns an empty string when no process matches CurrentProcess, for example when it
           ' is still 0.
           Dim proc = Processo.GetInfo(CurrentProcess)
           Return If(proc IsNot Nothing, proc.Nome, String.Empty)
       End Get
   End Property
   'this property will keep the name of the current process's stage selected 
   Private ReadOnly Property CurrentStageName As String
       Get
           ' The null-conditional gives Nothing when the stage is not found, so If falls back to
           ' an empty string.
           Dim stage = Processo.Configuration.Etapa.GetInfo(CurrentStage)
           Return If(stage?.Nome, String.Empty)
       End Get
   End Property
#End Region
#Region "Overrides for view state load/save"
   ''' <summary>
   ''' Undoes SaveViewState. The wrapper has to be unpacked before the base call, because the base
   ''' class expects only its own state. Any other object is passed to the base unchanged, and then
   ''' the drill-down properties keep their defaults.
   ''' </summary>
   Protected Overrides Sub LoadViewState(savedState As Object)
       'restores de base view state
       Dim bstate = savedState
       Dim statescreen = TryCast(savedState, StatisticsState)
       If statescreen IsNot Nothing Then
           bstate = statescreen.BaseState
           RenderMode = statescreen.RenderMode
           CurrentProcess = statescreen.CurrentProcess
           CurrentStage = statescreen.CurrentStage
       End If
       ' Runs after the custom properties are set, so control state and drill-down state are both
       ' in place before events fire.
       MyBase.LoadViewState(bstate)
   End Sub

   ''' <summary>
   ''' Wraps the base state with RenderMode, CurrentProcess and CurrentStage. Without it those
   ''' auto-properties would reset to zero on every postback.
   ''' </summary>
   Protected Overrides Function SaveViewState() As Object
       Dim statescreen As New StatisticsState
       statescreen.BaseState = MyBase.SaveViewState
       statescreen.RenderMode = RenderMode
       statescreen.CurrentProcess = CurrentProcess
       statescreen.CurrentStage = CurrentStage

       Return statescreen
   End Function
#End Region
#Region "Metadados"
   ''' <summary>
   ''' Declares one checkbox setting, "manageronly". ShowProcesses reads it to decide whether the
   ''' process list is filtered by the user's manager roles.
   ''' </summary>
   Public Overrides ReadOnly Property MetadataCollection As List(Of ValdaRex.ValueObjects.Modules.Metadata)
       Get
           Dim md As New List(Of ValdaRex.ValueObjects.Modules.Metadata)
           AddMetaData(md, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "manageronly", "manageronly", True)
           Return md
       End Get
   End Property
#End Region
#Region "Page_Load"
   ''' <summary>
   ''' Does its work only when the request carries no special action. Setup happens only on the
   ''' first GET; postbacks rely on view state and on the event handlers.
   ''' </summary>
   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
       If ValdaRex.Management.Settings.Request.Action = ValdaRex.ValueObjects.RequestSettings.RequestAction.None Then
           ' An anonymous user, or one with Id 0, gets no statistics at all.
           If Management.Settings.CurrentUser Is Nothing OrElse Management.Settings.CurrentUser.Id = 0 Then
               HideMe()
           Else
               If Not Page.IsPostBack Then
                   ' A missing license hides the module and raises a monitoring error. Exit Sub
                   ' then skips the setup, so nothing is loaded.
                   If Not SELVILOR.License.Manager.IsFeatureLicensed("9F44E6EE-87D0-420f-BDE5-F66F345AE2D3") Then
                       HideMe()
                       Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFWorkflow Runtime", "License not found for WFWorkflow Runtime", Monitoring.EventCodes.LicenseNotFound, Nothing)
                       Exit Sub
                   End If
                   ' Regionalization has to run before ShowProcesses, because StartDate and
                   ' EndDate read ddlPeriod.SelectedValue and the list must already hold its
                   ' items.
                   Regionalization()
                   h2proc.Visible = False
                   HideTitles()
                   ShowProcesses()
               End If
           End If
       End If
   End Sub
   ''' <summary>
   ''' Hides every heading below the process level. OnPreRender calls it too, then turns headings
   ''' back on from RenderMode.
   ''' </summary>
   Private Sub HideTitles()
       h2slaproc.Visible = False
       h2etapas.Visible = False
       h2slaletapa.Visible = False
       h2produtividadeusuarios.Visible = False
   End Sub
#End Region
#Region "Regionalization"
   ''' <summary>
   ''' Fills the period list and sets the localized labels.
   ''' </summary>
   Private Sub Regionalization()
       ' Items are added only while the list is empty. On postbacks view state restores them, so
       ' they are not added twice. If ddlPeriod were Nothing, the comparison gives Nothing and the
       ' block is skipped.
       If ddlPeriod?.Items?.Count = 0 Then
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("thisweek"), "thisweek"))
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("thismonth"), "thismonth"))
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("thisyear"), "thisyear"))
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("lastweek"), "lastweek"))
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("lastmonth"), "lastmonth"))
           ' One glossary format string serves both day-count options, with the count filled in: 7
           ' here, 30 below.
           ddlPeriod.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 7), "last7days"))
           ddlPeriod.Items.Add(New ListItem(String.Format(MngGlossary.GetText("lastndays"), 30), "last30days"))
           ddlPeriod.Items.Add(New ListItem(MngGlossary.GetText("custom"), "custom"))
           ' The first item, "thisweek", is the default period. The custom date panel stays hidden
           ' until "custom" is chosen.
           ddlPeriod.SelectedIndex = 0
           pnCustomPeriod.Visible = False
       End If
       lblprocesses.Text = Domain.MngGlossary.GetText("processes")
       lblslaproc.Text = Domain.MngGlossary.GetText("procsla")
       lbletapa.Text = Domain.MngGlossary.GetText("stepstep")
       lblslaetapa.Text = Domain.MngGlossary.GetText("stepssla")
       lblprodutividadeusuarios.Text = Domain.MngGlossary.GetText("users")
       lblPeriod.Text = MngGlossary.GetText("period")
       lblto.Text = MngGlossary.GetText("filterto")
       ' The glossary text is used as a format string, and its placeholder is filled with an empty
       ' string.
       btnsearch.Text = String.Format(DrataVia.Globalization.Glossary.GetText("search", Nothing), String.Empty)
       lblDtSearch.Text = MngGlossary.GetText("enddate")

   End Sub
#End Region
#Region "Variaveis Auxiliares"
   ''' <summary>
   ''' Computes the period start from the selected option. As a side effect it also writes the
   ''' result into datefrom, so the date box always shows the start actually used. It is
   ''' recalculated on every read.
   ''' </summary>
   Private ReadOnly Property StartDate As Date?
       Get
           Select Case ddlPeriod.SelectedValue
               Case "thisweek"
                   ' DayOfWeek counts from Sunday = 0, so weeks start on Sunday. On a Wednesday
                   ' (3), this gives today minus 3 days, which is that Sunday.
                   StartDate = Date.Today.AddDays(-Date.Today.DayOfWeek)
               Case "thismonth"
                   StartDate = New Date(Date.Today.Year, Date.Today.Month, 1)
               Case "thisyear"
                   StartDate = New Date(Date.Today.Year, 1, 1)
               Case "last7days"
                   StartDate = Today.AddDays(-7)
               Case "last30days"
                   StartDate = Today.AddDays(-30)
               Case "lastmonth"
                   ' First day of the current month moved back one month. In January, AddMonths
                   ' rolls back to December of the previous year.
                   StartDate = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1)
               Case "lastweek"
                   ' The Sunday that starts the previous week: this week's Sunday minus 7 days.
                   StartDate = Today.AddDays(-Date.Today.DayOfWeek).AddDays(-7)
               Case Else
                   ' custom period
                   Dim parsedFrom As Date
                   If String.IsNullOrWhiteSpace(datefrom.Text) OrElse Not Date.TryParse(datefrom.Text, parsedFrom) Then
                       ' A blank or unreadable custom start falls back to one month before today.
                       StartDate = Today.AddMonths(-1)
                   Else
                       ' TryParse parses with the current culture.
                       StartDate = parsedFrom.Date
                   End If
           End Select
           ' Writes the normalized short date back to the box. A typed custom date is therefore
           ' reformatted, and a blank or unreadable one is replaced by the fallback.
           If StartDate.HasValue Then
               datefrom.Text = DateTime.ToShortDate(StartDate.Value)
           End If
       End Get
   End Property

   ''' <summary>
   ''' Gives the last millisecond of the period, so that a query using the value as an inclusive
   ''' upper bound covers the whole final day. Like StartDate, it writes its result into dateto.
   ''' </summary>
   Private ReadOnly Property EndDate As Date?
       Get
           Select Case ddlPeriod.SelectedValue
               Case "thisweek", "thismonth", "thisyear", "last7days", "last30days"
                   ' Tomorrow at midnight minus 1 ms is 23:59:59.999 today. Each of these periods
                   ' runs up to the end of today.
                   EndDate = Today.AddDays(1).AddMilliseconds(-1)
               Case "lastmonth"
                   ' First day of the current month minus 1 ms is the last instant of the previous
                   ' month. This pairs with the "lastmonth" start above.
                   EndDate = New Date(Date.Today.Year, Date.Today.Month, 1).AddMilliseconds(-1)
               Case "lastweek"
                   ' This week's Sunday at midnight minus 1 ms is the end of the previous
                   ' Saturday. This closes the "lastweek" range that StartDate opens seven days
                   ' earlier.
                   EndDate = Today.AddDays(-Date.Today.DayOfWeek).AddMilliseconds(-1)
               Case Else
                   ' custom period
                   Dim parsedTo As Date
                   If String.IsNullOrWhiteSpace(dateto.Text) OrElse Not Date.TryParse(dateto.Text, parsedTo) Then
                       EndDate = Today.AddDays(1).AddMilliseconds(-1)
                   Else
                       ' A typed end date is made inclusive by moving to the last millisecond of
                       ' that day. A blank or unreadable date falls back to the end of today.
                       EndDate = parsedTo.Date.AddDays(1).AddMilliseconds(-1)
                   End If
           End Select
           If EndDate.HasValue Then
               dateto.Text = DateTime.ToShortDate(EndDate.Value)
           End If
       End Get
   End Property

#End Region
#Region "Carrega Processos"
   ''' <summary>
   ''' Builds the top-level process list. Every drill level calls it again so that the selected
   ''' process stays highlighted.
   ''' </summary>
   Private Sub ShowProcesses()
       'obtém lista de processos
       Dim proc = Processo.List(0, False)
       Dim proccollected As New List(Of Integer)
       For i = 0 To proc.Count - 1
           ' When "manageronly" is off, every process is kept. When it is on, a process is kept
           ' only if the user is in one of its manager roles.
           If Not CBool(GetMetaValue("manageronly")) OrElse AccessManagement.Security.IsInRoles(proc(i).Gestores) Then
               proccollected.Add(proc(i).Id)
           End If
       Next
       ' With no visible process, the module hides itself and nothing is bound.
       If proccollected.Count = 0 Then
           h2proc.Visible = False
           HideMe()
           Exit Sub
       End If
       'cria coleção para receber os slas que foram executados em todos os processos
       Dim slasexecuted As New List(Of Integer)
       'obtem lista de estatisticas de processos
       Dim processosAEX = Listagens.Estatisticas.Processos(proccollected, StartDate, EndDate)
       ' Once a process has been chosen, the list shrinks to that one entry. This is what the
       ' click handlers toggle.
       If CurrentProcess <> 0 Then processosAEX = processosAEX.Where(Function(p) p.Id = CurrentProcess).Select(Function(p) p)
       'verifica execuções
       If processosAEX IsNot Nothing Then
           'cria nova lista com dados formatados
           Dim processos = processosAEX.Select(Function(p)
                                               Return New With {.Id = p.Id,
                                          .Name = String.Format("{0} <span class='parentheses'>({1} {2})</span>", p.Name, p.ItemsCount, MngGlossary.GetText("items").ToLower()),
                                          .Average = String.Format("{0}: {1}", MngGlossary.GetText("msgavg"), p.AverageReal),
                                          .SLA = String.Format("<span>{0}:</span> <span>{1}</span>", MngGlossary.GetText("slaobserved"), p.SLAs.PercentOK),
                                          .UserName = String.Format("{0}: {1}", MngGlossary.GetText("biggestrequester"), p.UserName),
                                          .Last = String.Format("{0}: {1}", MngGlossary.GetText("lastexecution"), p.LastExecution),
                                          .ItemsCount = String.Format("{0}: {1}", MngGlossary.GetText("items"), p.ItemsCount),
                                          .Watermark = MngGlossary.GetText("process"), .IsSelected = If(CurrentProcess = p.Id, "selected", "")}
                                           End Function)
           ' Ids are added once per process without removing duplicates. ShowSLA counts repeats,
           ' so an SLA hit by two processes counts twice.
           For Each p In processosAEX
               slasexecuted.AddRange(p.SLAs.IDs)
           Next
           ' Set here because this is the top level. ShowStages and ShowUsers call this method
           ' first and then overwrite RenderMode, so the deepest call decides.
           RenderMode = RenderType.Processes
           ' Ordered by the formatted Name string, which begins with the process name followed by
           ' the HTML count suffix.
           rptProcesses.DataSource = processos.Select(Function(p) p).OrderBy(Function(p) p.Name)
           If processos.Count > 0 Then h2proc.Visible = True
           ' The process-level SLA summary is always built here. OnPreRender decides whether it is
           ' shown.
           ShowSLA(rptSLAProc, slasexecuted, MngGlossary.GetText("procsla"), MngGlossary.GetText("items"))
       Else
           h2proc.Visible = False
       End If
       rptProcesses.DataBind()
   End Sub
#End Region
#Region "OnPreRender"
   ''' <summary>
   ''' Resets all panel visibility on each render and rebuilds it from RenderMode. Processes mode
   ''' therefore shows only the process list.
   ''' </summary>
   Protected Overrides Sub OnPreRender(e As EventArgs)
       MyBase.OnPreRender(e)
       'evitando leitura do viewstate e facilitando o render
       HideTitles()
       rptSLAProc.Visible = False
       rptStages.Visible = False
       rptSLAStage.Visible = False
       rptUsers.Visible = False
       'define visualização conforme opção selecionada
       If RenderMode = RenderType.Stages Then
           rptStages.Visible = True
           rptSLAProc.Visible = True
           h2slaproc.Visible = True
           h2etapas.Visible = True
       End If
       ' Users mode shows every panel: stages, both SLA summaries and the user list.
       If RenderMode = RenderType.Users Then
           rptStages.Visible = True
           rptSLAProc.Visible = True
           rptSLAStage.Visible = True
           rptUsers.Visible = True
           h2slaproc.Visible = True
           h2etapas.Visible = True
           h2slaletapa.Visible = True
           h2produtividadeusuarios.Visible = True
       End If
       ' Reading StartDate and EndDate here recalculates the period from the current selection and
       ' also refreshes both date boxes.
       lblDtInterval.Text = String.Format("{0} {1} {2}", DateTime.ToShortDate(StartDate.Value.Date), MngGlossary.GetText("filterto"), DateTime.ToShortDate(EndDate.Value.Date))
   End Sub
#End Region
#Region "Carrega Estagios"
   ''' <summary>
   ''' Shows the stages of CurrentProcess. Passing procid means a new process was picked; omitting
   ''' it (as ShowUsers does) keeps the current stage selection.
   ''' </summary>
   Private Sub ShowStages(Optional ByVal procid As Integer? = Nothing)
       h2etapas.Visible = False
       ' Stores the chosen process before ShowProcesses runs, so that list is filtered and marked
       ' as selected.
       If procid IsNot Nothing Then CurrentProcess = procid.Value
       If CurrentProcess > 0 Then
           ' Only a new process choice re-renders the process list and clears the stage. This
           ' prevents a stale stage id from filtering the new process's stages.
           If procid IsNot Nothing Then
               ShowProcesses() 'garante seleçao do processo
               ' Set after ShowProcesses, which does not read CurrentStage.
               CurrentStage = 0
           End If
           'define render
           RenderMode = RenderType.Stages
           'carrega etapas
           Dim stagesAEX = Listagens.Estatisticas.Etapas(CurrentProcess, StartDate, EndDate)
           ' Once a stage is chosen, only that stage is listed, just as processes are filtered in
           ' ShowProcesses.
           If CurrentStage <> 0 Then stagesAEX = stagesAEX.Where(Function(p) p.Id = CurrentStage).Select(Function(p) p)
           'limpa datasource
           rptStages.DataSource = Nothing
           'verifica execuções
           'cria coleção para receber os slas que foram executados em todos os processos
           Dim slasexecuted As New List(Of Integer)
           If stagesAEX IsNot Nothing Then
               Dim stages = stagesAEX.Select(Function(d)
                                             Return New With {.Id = d.Id,
                                                 .Name = String.Format("{0} <span class='parentheses'>({1} {2})</span>", d.Name, d.ItemsCount, MngGlossary.GetText("items").ToLower()),
                                                 .Average = String.Format("{0}: {1}", MngGlossary.GetText("msgavg"), d.AverageReal),
                                                 .SLA = String.Format("<span>{0}:</span> <span>{1}</span>", MngGlossary.GetText("slaobserved"), d.SLAs.PercentOK),
                                                 .UserName = String.Format("{0}: {1}", MngGlossary.GetText("mostactive"), d.UserName),
                                                 .Last = String.Format("{0}: {1}", MngGlossary.GetText("lastexecution"), d.LastExecution),
                                                 .ItemsCount = String.Format("{0}: {1}", MngGlossary.GetText("msgexecs"), d.ItemsCount),
                                                 .Watermark = MngGlossary.GetText("wfstep"), .IsSelected = If(CurrentStage = d.Id, "selected", "")}
                                         End Function)
               rptStages.DataSource = stages.Select(Function(s) s).OrderBy(Function(s) s.Name)
               For Each d In stagesAEX
                   slasexecuted.AddRange(d.SLAs.IDs)
               Next
               If stages.Count > 0 Then h2etapas.Visible = True
           End If
           'marca execuções
           ShowSLA(rptSLAStage, slasexecuted, MngGlossary.GetText("stepssla"), MngGlossary.GetText("msgexecs"))
           ' Bound even when the query returns Nothing. The source was cleared above, so the
           ' repeater renders empty.
           rptStages.DataBind()
       End If
   End Sub
#End Region
#Region "Carrega Usuarios"
   ''' <summary>
   ''' Deepest level: shows per-user figures for CurrentStage of CurrentProcess. It needs both ids
   ''' to be greater than zero, otherwise it does nothing.
   ''' </summary>
   Private Sub ShowUsers(Optional stageid As Integer? = Nothing)
       If stageid IsNot Nothing Then CurrentStage = stageid.Value
       If CurrentProcess > 0 AndAlso CurrentStage > 0 Then
           ' Rebuilds both upper levels first. Both are bound with their single selected row, and
           ' their SLA repeaters are filled too.
           ShowProcesses() 'garante seleçao do processo
           ShowStages() 'garante seleção do estagio
           ' Set after ShowStages, which would otherwise leave RenderMode at Stages.
           RenderMode = RenderType.Users
           'carrega usuarios
           Dim stageUsers = Listagens.Estatisticas.EtapasDetail(CurrentProcess, CurrentStage, StartDate, EndDate)
           ' When the query returns Nothing, the previous data source is kept and bound again.
           If stageUsers IsNot Nothing Then
               Dim users = stageUsers.Select(Function(d)
                                                 Return New With {.Id = d.Id,
                                                 .Name = String.Format("{0} <span class='parentheses'>({1} {2})</span>", d.Name, d.ItemsCount, MngGlossary.GetText("items").ToLower()),
                                                 .Average = String.Format("{0}: {1}", MngGlossary.GetText("msgavg"), d.AverageReal),
                                                 .SLA = String.Format("<span>{0}:</span> <span>{1}</span>", MngGlossary.GetText("slaobserved"), d.SLAs.PercentOK),
                                                 .Last = String.Format("{0}: {1}", MngGlossary.GetText("lastexecution"), d.LastExecution),
                                                 .ItemsCount = String.Format("{0}: {1}", MngGlossary.GetText("msgexecs"), d.ItemsCount),
                                                 .Watermark = MngGlossary.GetText("docuser")}
                                             End Function)
               rptUsers.DataSource = users.Select(Function(u) u).OrderBy(Function(u) u.Name)
           End If
           rptUsers.DataBind()
       End If
   End Sub
#End Region
#Region "Carrega SLAs"
   ''' <summary>
   ''' Carrega slas de um determinado processo ou etapa
   ''' </summary>
   ''' <param name="rpt">repeater onde serão carregados os slas</param>
   ''' <param name="slasExecuted">ids dos slas que foram atingidos pelo processo/etapa selecionada</param>
   ''' <param name="watermarkText">texto a ser apresentado antes do nome do sla no cabeçalho da coluna</param>
   ''' <param name="countText">texto a ser apresentado antes da contagem de slas</param>
   Public Sub ShowSLA(rpt As Repeater, slasExecuted As IEnumerable(Of Integer), watermarkText As String, countText As String)
       ' Lists every configured SLA, not only the executed ones; SLAs that were never hit show a
       ' count of 0.
       Dim slas = Processo.Configuration.SLA.List()
       rpt.DataSource = Nothing
       If slasExecuted IsNot Nothing Then
           ' A group join counts how many times each SLA id occurs in slasExecuted. For example,
           ' [1, 1, 2] gives SLA 1 a total of 2 and SLA 2 a total of 1.
           Dim lst = From item In slas Group Join e In slasExecuted On item.Id Equals e Into Group, total = Count()
           ' The percent is the share of all hits: with [1, 1, 2], SLA 1 shows 2 / 3 = 66.67%. The
           ' guard for an empty list avoids 0 / 0.0, which would give NaN. Each row's font color
           ' is derived from its SLA color.
           rpt.DataSource = (From i In lst Select New With {.Name = String.Format("{0} <span class='parentheses'>({1} {2})</span>",
                                                                                   i.item.Nome, i.total, MngGlossary.GetText("items").ToLower()),
                                                            .Watermark = watermarkText,
                                                            .Color = i.item.Cor,
                                                            .FontColor = GetContrastColor(i.item.Cor),
                                                            .Count = String.Format("{0}: {1}", countText, i.total),
                                                            .Percentual = String.Format("<span>{0}:</span> <span>{1}</span>", DrataVia.Globalization.Glossary.GetText("percent", Nothing), If(slasExecuted.Count = 0, 0.0, i.total / CDbl(slasExecuted.Count)).ToString("P2"))})
       End If
       rpt.DataBind()
   End Sub

#End Region
#Region "Altera Período"
   ''' <summary>
   ''' Re-runs the current process query with the period now read from the dropdown or the custom
   ''' date boxes.
   ''' </summary>
   Private Sub btnsearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsearch.Click
       ShowProcesses()
   End Sub
   ''' <summary>
   ''' Choosing "custom" shows the date boxes and hides the interval text. Every other option
   ''' reverses this. The list is then refreshed for the new period.
   ''' </summary>
   Private Sub ddlPeriod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPeriod.SelectedIndexChanged
       pnCustomPeriod.Visible = ddlPeriod.SelectedValue.Equals("custom", StringComparison.InvariantCultureIgnoreCase)
       lblDtInterval.Visible = Not pnCustomPeriod.Visible
       ShowProcesses()
   End Sub
#End Region
#Region "Métodos para selecionar processo, etapa, e usuario"
   ''' <summary>
   ''' Toggle on a process button. With nothing selected, the click drills into the process whose id
   ''' is in CommandArgument. With a process already selected, the click clears the selection and
   ''' lists all processes again. A non-numeric argument is ignored.
   ''' </summary>
   Protected Sub Process_Click(ByVal sender As Object, ByVal e As EventArgs)
       Dim btn = TryCast(sender, IButtonControl)
       If btn IsNot Nothing AndAlso IsNumeric(btn.CommandArgument) Then
           If CurrentProcess = 0 Then
               ShowStages(CInt(btn.CommandArgument))
           Else
               ' Cleared before ShowProcesses, so the filter in that method no longer applies.
               CurrentProcess = 0
               ShowProcesses()
           End If

       End If
   End Sub
   ''' <summary>
   ''' Same toggle one level down: it drills into the clicked stage's users, or clears the stage and
   ''' goes back to the stage list.
   ''' </summary>
   Protected Sub Stage_Click(ByVal sender As Object, ByVal e As EventArgs)
       Dim btn = TryCast(sender, IButtonControl)
       If btn IsNot Nothing AndAlso IsNumeric(btn.CommandArgument) Then
           If CurrentStage = 0 Then
               ShowUsers(CInt(btn.CommandArgument))
           Else
               CurrentStage = 0
               ' Passing CurrentProcess as procid makes ShowStages re-render the process list and
               ' reset CurrentStage to 0, which it also sets just above.
               ShowStages(CurrentProcess)
           End If
       End If
   End Sub
#End Region
End Class
