' Sets up and feeds the listings of a workflow analytics user control that can show processes,
' groups (roles) or users. PreparaListagem configures six Telerik grids with glossary text.
' GetFilterParams turns the control's state into a ListParameters object for the list query.
' CheckOpenOnLoad and GetItemCommand reopen a deep-linked item as a client script on first load,
' and GetFullList decides when the whole list must be loaded. CurrentItemType is shared:
' GetFilterParams fills it when it is blank, and GetItemCommand depends on it, returning an empty
' string for any other value.
#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.UI
Imports Constantes = DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Library
Imports DrataVia.ValdaRex.BaseModules
Imports DrataVia.ValdaRex.ValueObjects
Imports Newtonsoft.Json
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement.AdvancedManagement


#End Region

Partial Public Class WFAnalytics
	Inherits ModuleFactory


	''' <summary>
	''' Labels every grid from the glossary and sets numeric paging, the empty-grid text and the
	''' sort tooltip on each. It then forces each listed column visible and gives it a header.
	''' Columns not named here keep whatever the markup defines.
	''' </summary>
	Private Sub PreparaListagem()
		Try
			grdProcesses.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdProcesses.PagerStyle.Mode = GridPagerMode.NumericPages
			grdProcesses.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdProcesses.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			' FindByUniqueName returns Nothing when the markup has no column with that name.
			' Setting Visible on Nothing throws, the Catch below handles it, and every grid after
			' that point stays unconfigured.
			grdProcesses.Columns.FindByUniqueName("PROCESSNAME").Visible = True
			grdProcesses.Columns.FindByUniqueName("PROCESSNAME").HeaderText = Services.MngGlossary.GetText("title")

			grdProcesses.Columns.FindByUniqueName("PROCESSOWNERS").Visible = True
			grdProcesses.Columns.FindByUniqueName("PROCESSOWNERS").HeaderText = Services.MngGlossary.GetText("managers")

			grdProcesses.Columns.FindByUniqueName("ACTIVEITEMSCOUNT").Visible = True
			grdProcesses.Columns.FindByUniqueName("ACTIVEITEMSCOUNT").HeaderText = Services.MngGlossary.GetText("runningitems")

			grdProcesses.Columns.FindByUniqueName("CLOSEDITEMSCOUNT").Visible = True
			grdProcesses.Columns.FindByUniqueName("CLOSEDITEMSCOUNT").HeaderText = Services.MngGlossary.GetText("finisheditems")

			'config da grdProcessSteps


			grdProcessSteps.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdProcessSteps.PagerStyle.Mode = GridPagerMode.NumericPages
			grdProcessSteps.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdProcessSteps.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			grdProcessSteps.Columns.FindByUniqueName("STEPNAME").Visible = True
			grdProcessSteps.Columns.FindByUniqueName("STEPNAME").HeaderText = Services.MngGlossary.GetText("wfstep")

			grdProcessSteps.Columns.FindByUniqueName("STEPOWNERS").Visible = True
			grdProcessSteps.Columns.FindByUniqueName("STEPOWNERS").HeaderText = Services.MngGlossary.GetText("managers")

			grdProcessSteps.Columns.FindByUniqueName("ITEMSCOUNT").Visible = True
			grdProcessSteps.Columns.FindByUniqueName("ITEMSCOUNT").HeaderText = Services.MngGlossary.GetText("items")

			grdProcessSteps.Columns.FindByUniqueName("EXECUTIONCOUNT").Visible = True
			grdProcessSteps.Columns.FindByUniqueName("EXECUTIONCOUNT").HeaderText = Services.MngGlossary.GetText("msgexecs")

			'config da grdRoles

			grdRoles.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdRoles.PagerStyle.Mode = GridPagerMode.NumericPages
			grdRoles.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdRoles.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			grdRoles.Columns.FindByUniqueName("ROLENAME").Visible = True
			grdRoles.Columns.FindByUniqueName("ROLENAME").HeaderText = Services.MngGlossary.GetText("title")

			Dim attitensheader As String = Services.MngGlossary.GetText("attitems")
			' Capitalises only the first letter and lowercases the rest, so a glossary text such
			' as "ATTACHED ITEMS" becomes "Attached items". An empty glossary text makes First()
			' throw into the Catch.
			Dim attitensformat As String = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdRoles.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").Visible = True
			' Appends the HTML entity for the information symbol so the header signals that it has
			' a tooltip, which is set on the next line.
			grdRoles.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdRoles.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("attachediteminfo")

			' Reuses the same two variables for the unattached header. The same attached and
			' unattached pair is rebuilt in the same way for grdRoleUsers and grdUsers further
			' down.
			attitensheader = Services.MngGlossary.GetText("notattitems")
			attitensformat = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdRoles.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").Visible = True
			grdRoles.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdRoles.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("unttachediteminfo")

			'config da grdRoleUsers


			grdRoleUsers.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdRoleUsers.PagerStyle.Mode = GridPagerMode.NumericPages
			grdRoleUsers.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdRoleUsers.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			grdRoleUsers.Columns.FindByUniqueName("USERNAME").Visible = True
			grdRoleUsers.Columns.FindByUniqueName("USERNAME").HeaderText = Services.MngGlossary.GetText("username")

			attitensheader = Services.MngGlossary.GetText("attitems")
			attitensformat = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdRoleUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").Visible = True
			grdRoleUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdRoleUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("attachediteminfo")

			attitensheader = Services.MngGlossary.GetText("notattitems")
			attitensformat = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdRoleUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").Visible = True
			grdRoleUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdRoleUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("unttachediteminfo")


			'config das solicitacoes

			grdUserRequests.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdUserRequests.PagerStyle.Mode = GridPagerMode.NumericPages
			grdUserRequests.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdUserRequests.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			grdUserRequests.Columns.FindByUniqueName("ITEMWORKFLOWID").Visible = True
			grdUserRequests.Columns.FindByUniqueName("ITEMWORKFLOWID").HeaderText = Services.MngGlossary.GetText("id")

			grdUserRequests.Columns.FindByUniqueName("ITEMNAME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("ITEMNAME").HeaderText = Services.MngGlossary.GetText("itemname")

			grdUserRequests.Columns.FindByUniqueName("PROCESSNAME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("PROCESSNAME").HeaderText = Services.MngGlossary.GetText("process")

			grdUserRequests.Columns.FindByUniqueName("STEPNAME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("STEPNAME").HeaderText = Services.MngGlossary.GetText("wfstep")

			grdUserRequests.Columns.FindByUniqueName("STEPASSIGNEDUSERS").Visible = True
			grdUserRequests.Columns.FindByUniqueName("STEPASSIGNEDUSERS").HeaderText = Services.MngGlossary.GetText("docresp")

			grdUserRequests.Columns.FindByUniqueName("ELAPSEDTIME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("ELAPSEDTIME").HeaderText = Services.MngGlossary.GetText("steptime")

			grdUserRequests.Columns.FindByUniqueName("ISACTIVE").Visible = True
			grdUserRequests.Columns.FindByUniqueName("ISACTIVE").HeaderText = Services.MngGlossary.GetText("itemstatus")

			grdUserRequests.Columns.FindByUniqueName("ISSTEPACTIVE").Visible = True
			grdUserRequests.Columns.FindByUniqueName("ISSTEPACTIVE").HeaderText = Services.MngGlossary.GetText("stepstatus")

			grdUserRequests.Columns.FindByUniqueName("PROCESSSLANAME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("PROCESSSLANAME").HeaderText = Services.MngGlossary.GetText("processslastatus")

			grdUserRequests.Columns.FindByUniqueName("STEPSLANAME").Visible = True
			grdUserRequests.Columns.FindByUniqueName("STEPSLANAME").HeaderText = Services.MngGlossary.GetText("stepssla")


			'config do grdUsers

			grdUsers.MasterTableView.NoMasterRecordsText = Services.MngGlossary.GetText("norecords")
			grdUsers.PagerStyle.Mode = GridPagerMode.NumericPages
			grdUsers.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("publicpager")
			grdUsers.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")

			grdUsers.Columns.FindByUniqueName("USERNAME").Visible = True
			grdUsers.Columns.FindByUniqueName("USERNAME").HeaderText = Services.MngGlossary.GetText("username")

			attitensheader = Services.MngGlossary.GetText("attitems")
			attitensformat = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").Visible = True
			grdUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdUsers.Columns.FindByUniqueName("ATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("attachediteminfo")

			attitensheader = Services.MngGlossary.GetText("notattitems")
			attitensformat = Char.ToUpper(attitensheader.First()) & attitensheader.Substring(1).ToLower()

			grdUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").Visible = True
			grdUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderText = attitensformat & " &#9432"
			grdUsers.Columns.FindByUniqueName("UNATTACHEDITEMCOUNT").HeaderTooltip = Services.MngGlossary.GetText("unttachediteminfo")

		Catch ex As Exception
			' Only the message is logged and the exception is not rethrown. Page rendering goes on
			' with the grids configured as far as the failing line.
			DrataVia.Monitoring.Events.Raise(EventTypes.Error, "WFAnalytics.PreparaListagem", ex.Message.ToString,
				EventCodes.WFWorkflow_Other_UnexpectedError, Nothing)
		End Try

	End Sub

	''' <summary>
	''' Builds the query parameters for the current view. As a side effect it sets CurrentItemType
	''' when it is blank, and GetItemCommand later relies on that value.
	''' </summary>
	Private Function GetFilterParams() As ListParameters
		Dim filterParams As New ListParameters

		' Falls back to the configured initial action. If AcaoInicial matches none of the three
		' cases, CurrentItemType stays blank and the Case Else below applies.
		If String.IsNullOrWhiteSpace(CurrentItemType) Then
			Select Case ItemConfig.AcaoInicial
				Case TipoAcaoInicial.ProcessSelectMyProcess
					CurrentItemType = "PROCESSES"
				Case TipoAcaoInicial.ProcessSelectMyGroup
					CurrentItemType = "GROUPS"
				Case TipoAcaoInicial.ProcessSelectMyTeam
					CurrentItemType = "USERS"
			End Select
		End If

		With filterParams
			Select Case CurrentItemType
				Case "PROCESSES" : .ListType = Constantes.AnalyticsType.Process
				Case "GROUPS" : .ListType = Constantes.AnalyticsType.Role
				Case "USERS" : .ListType = Constantes.AnalyticsType.User
				' An unknown or blank type returns early with ListType None and no process,
				' search, user or date fields, so the caller gets an unfiltered parameter object.
				Case Else
					.ListType = Constantes.AnalyticsType.None
					Return filterParams
			End Select

			.ProcessId = CurrentProcessId
			.SearchText = txtBusca.Text
			.CurrentUser = UserInfoManager.CurrentUser.Id

			' Each filter type sets a different subset of fields. Any FilterType not listed adds
			' no owner or date restriction.
			Select Case FilterType
				Case Constantes.FilterType.MyItens
					.ItemOwner = UserInfoManager.CurrentUser.Id
				Case Constantes.FilterType.LastWeek
					' Sets the end of the day seven days ago. If today is the 10th, the value is
					' the 3rd at 23:59:59.
					.StepEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59).AddDays(-7)
				Case Constantes.FilterType.DueToday
					.DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
					.DueEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
				Case Constantes.FilterType.DueThisWeek
					.DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
					' DayOfWeek counts Sunday as 0, so the range ends on the coming Sunday at
					' 23:59:59. On a Wednesday (3) it adds 4 days. On a Sunday (0) it adds 7,
					' reaching the following Sunday rather than today.
					.DueEndDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59).AddDays(7 - Now.DayOfWeek)
				Case Constantes.FilterType.DueThisMonth
					.DueStartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
					' DateSerial with day 0 gives the last day of the current month, and a month
					' of 13 rolls into January of the next year. Adding a day and subtracting a
					' second gives 23:59:59 on that last day, for example day 30 in a 30-day
					' month.
					.DueEndDate = DateSerial(Now.Year, Now.Month + 1, 0).AddDays(1).AddSeconds(-1)
				Case Constantes.FilterType.Late
					' Only an upper bound is set, so anything due before this instant counts as
					' late, however old it is.
					.DueEndDate = Now
			End Select
		End With

		Return filterParams
	End Function


	Private Sub CheckOpenOnLoad(listItems As IEnumerable(Of Listagem.Item))
		'------------------------------------------------------------
		'Esta parte E o MAIS chata, mas E necessaria. 
		'Query string pode ter o id do item ou a etapa dentro do item
		'Se Nao tiver nada passado, so carrega os itens normalmente, sem abrir um popup
		'Esta verificacao so serve no onLoad

		If Not Page.IsPostBack Then
			' Runs only on the first GET. A step id takes priority over an item id when both are
			' present.
			If OpenItemStepId >= 1 OrElse OpenItemId >= 1 Then
				If OpenItemStepId > 0 Then
					' Blank step ids are skipped before CInt, so items without a step cannot
					' match. FirstOrDefault keeps only the first match if several items share the
					' step id.
					Dim item = (From i In listItems
							Where Not String.IsNullOrWhiteSpace(i.EtapaItemId) AndAlso CInt(i.EtapaItemId) = OpenItemStepId
							Select i).FirstOrDefault
					' When no listed item matches, no script is registered and the list simply
					' loads. The fixed key "OpenItem" lets ASP.NET register at most one such
					' script per page type.
					If Not item Is Nothing Then Page.ClientScript.RegisterStartupScript(Page.GetType(), "OpenItem", GetItemCommand(item), True)

				ElseIf OpenItemId > 0 Then
					Dim item = (From i In listItems
								Where i.ItemWorkflowId = OpenItemId
								Select i).FirstOrDefault
					If Not item Is Nothing Then Page.ClientScript.RegisterStartupScript(Page.GetType(), "OpenItem", GetItemCommand(item), True)

				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the JavaScript call that opens one item. Ids are passed through Encryption before
	''' being placed in the script, so the client receives encoded values rather than raw ids.
	''' </summary>
	Private Function GetItemCommand(itemInfo As Listagem.Item) As String
		Dim ret = String.Empty
		Select Case CurrentItemType
			Case "PROCESSES"
				' Process listings open by step: ProcessItem gets the encoded step id together
				' with the encoded configuration id from LorvavexLoader.
				ret = String.Format("ProcessItem('{0}', '{1}');", _
						Encryption.EncNumber(CInt(itemInfo.EtapaItemId)), _
						Encryption.EncNumber(LorvavexLoader.GetConfigId))
			Case "GROUPS"
				' Group and user listings open by item with the same LoadItem call. They differ
				' only in the encoded origin string, MYPROCESSES for groups and OBSERVERS for
				' users.
				ret = String.Format("LoadItem('{0}','{1}','{2}','{3}');", _
						Encryption.EncNumber(itemInfo.ItemWorkflowId), _
						Encryption.EncNumber(itemInfo.IdProcesso), _
						Encryption.EncQueryStr("MYPROCESSES"), _
						Encryption.EncNumber(LorvavexLoader.GetConfigId))
			Case "USERS"
				ret = String.Format("LoadItem('{0}','{1}','{2}','{3}');", _
						Encryption.EncNumber(itemInfo.ItemWorkflowId), _
						Encryption.EncNumber(itemInfo.IdProcesso), _
						Encryption.EncQueryStr("OBSERVERS"), _
						Encryption.EncNumber(LorvavexLoader.GetConfigId))
		End Select

		' Returns an empty string for any other CurrentItemType, including a blank one, so a
		' caller such as CheckOpenOnLoad would register an empty script.
		Return ret
	End Function

	''' <summary>
	''' Returns True when the whole list must be loaded instead of a single page. Any of these
	''' triggers it: a page size below 1, a deep-linked item or step, export mode, a simple or
	''' advanced search, or a chosen sort field.
	''' </summary>
	Private Function GetFullList(buscaSimples As Boolean, buscaAvancada As Boolean, exportMode As Boolean) As Boolean
		'Caso seja passado o codigo de um item, record ou tarefa que o usuario nao tenha direito, mostra todos pra exibir
		If ItemConfig.TamanhodaPagina < 1 _
			OrElse OpenItemStepId > 0 _
			OrElse OpenItemId > 0 _
			OrElse exportMode _
			OrElse buscaSimples OrElse buscaAvancada _
			OrElse Not String.IsNullOrWhiteSpace(SortField) Then
			Return True
		Else
			' Reached only when none of the conditions above holds, which leaves the listing to
			' its normal page size.
			Return False
		End If
	End Function

End Class
