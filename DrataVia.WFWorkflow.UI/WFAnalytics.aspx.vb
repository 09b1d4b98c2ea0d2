' Declares the server-side fields of an analytics page's partial class, which inherits
' ModuleFactory and carries the event-capable controls plus a little private per-request state.
' The controls fall into groups: a simple text search and an advanced search with separate started
' and finished date filters, three tiles for processes, groups and users with count labels, an
' UpdatePanel refreshed by a Timer, a three-level breadcrumb, hidden fields, and Telerik tooltip
' and window managers. Because each field is declared WithEvents, handlers in the class can attach
' to a control's events with Handles clauses.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.BaseProviders.Objects
Imports System.Web
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ServerControls
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.UI.WFAnalytics


Partial Public Class WFAnalytics : Inherits ModuleFactory

    ''' <summary>
    ''' Painel is typed as the project's own WFPainel control rather than a standard WebControl.
    ''' </summary>
    Protected WithEvents Painel As Global.DrataVia.WFWorkflow.UI.WFPainel
    Protected WithEvents pnlBusca As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlBuscaSimples As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtBusca As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnBusca As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lnkAvancada As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents searchtoggle As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents finished1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Each filter checkbox sits beside an HtmlGenericControl wrapper, started1 or finished1, so
    ''' the wrapper and the checkbox can be addressed separately.
    ''' </summary>
    Protected WithEvents chkfinished As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents started1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkstarted As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlBuscaAvancada As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' The started and finished panels have the same shape: a period dropdown plus from and until
    ''' DatePickers, each with its own label.
    ''' </summary>
    Protected WithEvents pnlStarted As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblPeriodStarted As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlPeriodStarted As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDtIntervalStarted As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblFromStarted As Global.System.Web.UI.WebControls.Label
    Protected WithEvents datefromstarted As Global.DrataVia.ServerControls.DatePicker
    Protected WithEvents lblUntilStarted As Global.System.Web.UI.WebControls.Label
    Protected WithEvents datetostarted As Global.DrataVia.ServerControls.DatePicker
    Protected WithEvents pnlFinished As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblPeriodFinished As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlPeriodFinished As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDtIntervalFinished As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblFromFinished As Global.System.Web.UI.WebControls.Label
    Protected WithEvents datefromfinished As Global.DrataVia.ServerControls.DatePicker
    Protected WithEvents lblUntilFinished As Global.System.Web.UI.WebControls.Label
    Protected WithEvents datetofinished As Global.DrataVia.ServerControls.DatePicker
    Protected WithEvents btnBuscaAdv As Global.System.Web.UI.WebControls.Button
    Protected WithEvents pnlListType As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Each tile repeats the same five-part layout: an HTML container, a LinkButton, a title label,
    ''' a second label and a count label.
    ''' </summary>
    Protected WithEvents ProcessTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkProcess As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblProcess As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ProcessWM As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProcessCount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents GroupsTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkGroups As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblGroups As Global.System.Web.UI.WebControls.Label
    Protected WithEvents GroupsWM As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblGroupsCount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UsersTile As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkUsers As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblUsers As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UsersWM As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblUsersCount As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Controls placed inside this UpdatePanel can be redrawn by partial postbacks, including ones
    ''' raised by contentTimer ticks.
    ''' </summary>
    Protected WithEvents pnlAreaTrabalho As Global.System.Web.UI.UpdatePanel
    Protected WithEvents contentTimer As Global.System.Web.UI.Timer
    Protected WithEvents pnlBreadcrumb As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' HiddenField values are posted back with the form, so they survive between requests while
    ''' ordinary fields do not.
    ''' </summary>
    Protected WithEvents hddLevel2Id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lnkLevel2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLevel1Spacer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkLevel3 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLevel2Spacer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblLevel1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PostBackHidden As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hidGrafico As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' These Telerik managers host tooltips and popup windows; WFListCustom is a RadWindow that can
    ''' be opened inside that window manager.
    ''' </summary>
    Protected WithEvents myTooltipManager As Global.Telerik.Web.UI.RadToolTipManager
    Protected WithEvents CustomWindowManager As Global.Telerik.Web.UI.RadWindowManager
    Protected WithEvents WFListCustom As Global.Telerik.Web.UI.RadWindow

    ''' <summary>
    ''' ASP.NET builds a new page instance for every request, so this flag starts as False on each
    ''' one.
    ''' </summary>
    Private listBound As Boolean = False
    ''' <summary>
    ''' Stays Nothing until some code assigns a sequence, so readers must check for Nothing first.
    ''' </summary>
    Private parentIds As IEnumerable(Of Integer) = Nothing

#Region "Propriedades"

    ''' <summary>
    ''' A Const with no access modifier in a class is Private and fixed at compile time.
    ''' </summary>
    Const PersistTimespan As Integer = 180

#End Region

#Region "Membros"

    ''' <summary>
    ''' Class-level Dim fields are Private and, being enums, start at their zero value until
    ''' assigned.
    ''' </summary>
    Dim _openItemType As AnalyticsType
    Dim _filterType As FilterType

    Private _ConfigString As String = Nothing

    ''' <summary>
    ''' Created by the field initializer, so it is never Nothing and begins each request empty.
    ''' </summary>
    Private _titulosDados As New List(Of String)

#End Region

    ''' <summary>
    ''' Field initializers, such as the list above, still run in this constructor after the base
    ''' ModuleFactory constructor.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
