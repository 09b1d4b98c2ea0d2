' Shows the current user's pending items grouped by SLA, once for the user's own items ("mine")
' and once for the group's ("group"). Page_Load checks the user, and LoadPendencies then fetches
' the counters once. ShowPendencies filters them per section, computes each SLA's share of the
' total and binds a repeater. For each SLA, HandleSLABind renders a colored bar segment and a
' filtered link built by the base class's GetFilterUrl.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.AccessManagement.AdvancedManagement

Public Class Pendencies
	Inherits PendenciesBase

#Region "Constants"
	Public Overrides ReadOnly Property ModuleGUID() As String
		Get
			Return "CD4A0224-5B4C-4567-9E6E-85E0ED415DB1"
		End Get
	End Property

	Public Overrides ReadOnly Property ModuleName() As String
		Get
			Return "zpendencies"
		End Get
	End Property

#End Region

#Region "Public Properties"

	''' <summary>
	''' Set in Page_Load before any other method reads it.
	''' </summary>
	Private Property CurrentUser As Global.DrataVia.Objects.Interfaces.IUserInfo

#End Region

#Region "Inet Controls"

#End Region

#Region "Protected Methods"

#End Region

#Region "Private Methods"

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		CurrentUser = UserInfoManager.CurrentUser

		' With no signed-in user, the whole control is hidden and no counters are loaded.
		If CurrentUser Is Nothing OrElse CurrentUser.Id < 1 Then
			Visible = False
			Return
		End If

		LoadPendencies()
	End Sub

	Private Sub LoadPendencies()
		' A single query serves both sections, and ShowPendencies splits it by CounterType.
		Dim SLAPendencies = Services.Pendencies.ListBySLA(CurrentUser.Id)

		ShowPendencies(Objects.Constantes.FilterType.STAFF, SLAPendencies, "mine", Services.MngGlossary.GetText("mypendencies"), Me.lnkMine, Me.linkMine2, Me.rptMine)
		ShowPendencies(Objects.Constantes.FilterType.TEAM, SLAPendencies, "group", Services.MngGlossary.GetText("mygrouppendencies"), Me.lnkGroup, Me.lnkGroup2, Me.rptGroup)
	End Sub

	Private Sub ShowPendencies(ByVal t As Objects.Constantes.FilterType, ByVal counters As IEnumerable(Of Objects.Pendencies.SLAPendencyCounters), ByVal counterType As String, ByVal title As String, ByVal summary As HyperLink, ByVal showall As HyperLink, ByVal list As Repeater)
		' The totals stay zero when nothing matches, so the labels still render with 0 and get no
		' link.
		Dim total As Decimal = Decimal.Zero
		Dim totalPercent As Decimal = Decimal.Zero
		Dim last As Objects.Pendencies.SLAPendencyCounters = Nothing
		If counters IsNot Nothing AndAlso counters.Any Then
			Dim myCounters = counters.Where(Function(c) c.CounterType.Equals(counterType)).ToArray
			If myCounters IsNot Nothing AndAlso myCounters.Any Then
				total = myCounters.Sum(Function(item) item.Total)
				' Skipping this when the total is zero avoids dividing by zero, and Percent then
				' keeps whatever value the counter already had.
				If total > Decimal.Zero Then
				For Each c In myCounters
					last = c
					' Truncates to four decimals, so totals of 1, 1 and 1 give 0.3333 each.
					c.Percent = Decimal.Truncate(c.Total / total * 10000D) / 10000D
					totalPercent = totalPercent + c.Percent
				Next
				' The rounding remainder goes to the last counter so the shares add up to exactly
				' 1; in the example the last 0.3333 becomes 0.3334 and the bar fills its width.
				last.Percent = last.Percent + (1 - totalPercent)
				End If

				' Attached before DataBind so it runs for every bound item.
				AddHandler list.ItemDataBound, AddressOf HandleSLABind

				list.DataSource = myCounters
				list.DataBind()
			End If
		End If

		' The total appears twice, in two layouts selected by the CSS classes.
		summary.Text = $"<span class='span-with-total'>{total} {title}</span> <span class='span-with-sup'>{title}</span><sup>{total}</sup>"
		showall.Text = $"{Services.MngGlossary.GetText("showall")}<i data-feather='arrow-right'></i>"

		If total > Decimal.Zero Then
			summary.NavigateUrl = GetFilterUrl(t, Objects.Constantes.ListType.PROCESS)
			showall.NavigateUrl = GetFilterUrl(t, Objects.Constantes.ListType.PROCESS)
		End If
	End Sub

	Private Sub HandleSLABind(sender As Object, e As RepeaterItemEventArgs)
		Dim c = TryCast(e.Item.DataItem, Objects.Pendencies.SLAPendencyCounters)
		If c IsNot Nothing Then
			Dim item = TryCast(e.Item.FindControl("item"), HtmlGenericControl)
			If item IsNot Nothing Then
				' The invariant culture keeps a dot as the decimal separator in the CSS width, so
				' 0.3334 formats as 33.34%.
				item.Attributes.Add("style", $"background-color:{c.Color};color:{GetContrastColor(c.Color)};width: {c.Percent.ToString("0.##%", CultureInfo.InvariantCulture)}")
			End If

			Dim lnkSLA = TryCast(e.Item.FindControl("lnkSLA"), HyperLink)
			If lnkSLA IsNot Nothing Then
				lnkSLA.Text = $"<span class='number'>{c.Total}</span> <span class='number-with-label'><span style='background-color:{c.Color}' class='icon'><i data-feather='clock'></i></span><span><b>{c.Total}</b><br>{c.Name}</span></span>"
				lnkSLA.ToolTip = $"{c.Name}: {c.Total}"
				' Maps the counter group back to its section's filter, and any value other than
				' "mine", ignoring case, means team.
				Dim t = If(c.CounterType.Equals("mine", StringComparison.InvariantCultureIgnoreCase), Objects.Constantes.FilterType.STAFF, Objects.Constantes.FilterType.TEAM)
				' Passing c.Id adds the FILTERSLA parameter only when the Id is positive.
				lnkSLA.NavigateUrl = GetFilterUrl(t, Objects.Constantes.ListType.PROCESS, c.Id)
			End If
		End If
	End Sub

#End Region

End Class
