' Shows the signed-in user's pending-item counters as six hyperlinks: overdue, due today, due this
' week, due this month, the user's own requests, and pending for over a week. Page_Load reads the
' current user and hides the control when there is none. Otherwise LoadPendencies fetches all
' counters in one CountOverTime call and passes each count to SetCounter. SetCounter renders the
' label markup and gives the link a filter URL only when the count is positive.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects.Pendencies
Imports DrataVia.WFWorkflow.Services


Public Class PendenciesOverTime
    Inherits PendenciesBase


    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "9EC13EE0-6B6F-4A97-8921-0B3833C11257"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "zpendenciesovertime"
        End Get
    End Property

    Private _CurrentUser As DrataVia.Objects.Interfaces.IUserInfo
    Private Property CurrentUser As DrataVia.Objects.Interfaces.IUserInfo
        Get
            Return _CurrentUser
        End Get
        Set
            _CurrentUser = Value
        End Set
    End Property


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        CurrentUser = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser

        ' An Id below 1 counts as no user, so the control is hidden and the counters are never
        ' queried.
        If CurrentUser Is Nothing OrElse CurrentUser.Id < 1 Then
            Me.Visible = False
            Exit Sub
        End If

        LoadPendencies()
    End Sub

    Private Sub LoadPendencies()
        Dim pendCounters As SLAPendenciesOverTimeCounters = Services.Pendencies.CountOverTime(CurrentUser.Id)
        
        ' The null-conditional access means that if CountOverTime returns Nothing, every counter
        ' arrives as Nothing and shows 0 with no link.
        SetCounter(lnkOverdue, "pendenciesOverdue", pendCounters?.Overdue, Objects.Constantes.FilterType.Vencidas)
        SetCounter(lnkDueToday, "pendenciesDueToday", pendCounters?.DueToday, Objects.Constantes.FilterType.Hoje)
        SetCounter(lnkDueWeek, "pendenciesDueThisWeek", pendCounters?.DueThisWeek, Objects.Constantes.FilterType.EstaSemana)
        SetCounter(lnkDueMonth, "pendenciesDueThisMonth", pendCounters?.DueThisMonth, Objects.Constantes.FilterType.ENestaData)
        ' Only this counter passes ListType.Mine; every other counter falls back to the
        ' ListType.Todas default.
        SetCounter(lnkMine, "zmyrequests", pendCounters?.Mine, Objects.Constantes.FilterType.MinhasMyRequests, Objects.Constantes.ListType.Mine)
        SetCounter(lnkPendingOverWeek, "pendenciesOverWeekOld", pendCounters?.PendingOverWeek, Objects.Constantes.FilterType.Pendentes)
    End Sub

    Private Sub SetCounter(lnk As HyperLink, key As String, total As Integer?, filter As Objects.Constantes.FilterType, Optional mode As Objects.Constantes.ListType = Objects.Constantes.ListType.Todas)
        ' A missing count becomes 0, so it displays as 0 and skips the link.
        Dim _total = total.GetValueOrDefault()

        If lnk IsNot Nothing Then
            ' The URL is cleared first, so a zero count never keeps an earlier target. For
            ' example, total 0 leaves NavigateUrl empty, while total 3 sets GetFilterUrl(filter,
            ' mode, 0).
            lnk.NavigateUrl = String.Empty
            lnk.Text = $"<span class='title'><span class='counter'>{_total}</span>{MngGlossary.GetText(key)}</span> <span class='counter'>{_total}</span> <span class='calltoaction'>{MngGlossary.GetText("access")} <i data-feather='arrow-right'></i></span>"
            If _total > 0 Then
                lnk.NavigateUrl = GetFilterUrl(filter, mode, 0)
            End If
        End If
    End Sub

End Class
