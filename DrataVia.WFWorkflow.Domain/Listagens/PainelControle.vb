' Builds control-panel summaries of workflow processes, steps, SLA bands and users for the current
' user, drawing on database views and a stored procedure through DBContext. Each public function
' first looks up a cache key built from its arguments and returns the cached value on a hit;
' otherwise it loads rows through the Get*Data helpers, which cache their own raw results. It then
' aggregates counts per process, step, SLA or user and caches the result through SaveToCache. Row
' visibility is decided by CheckAccess against the process and step manager role strings. The
' process and step summaries use GetDelaySLAValue as the SLA order threshold for their percentage.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports System.Text
Imports DrataVia.AccessManagement
Imports Newtonsoft.Json
Imports DrataVia.AccessManagement.AdvancedManagement

Namespace Listagens

	''' <summary>
	''' Class used to manage Items List broadly (not by specific user).
	''' </summary>
	Public Module PainelControle


		''' <summary>
		''' ListUserManagedProcesses
		''' </summary>
		''' <returns></returns>
		Public Function ListUserManagedProcesses() As IEnumerable(Of PainelControleResumo)
			'verifica se é manager
			'verifica processos e ETAPAS que pode dar manage
			'monta resultado

			Dim user = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser
			' Without a logged-in user there is nothing to match manager roles against, so the
			' caller gets Nothing rather than an empty list.
			If user Is Nothing Then Return Nothing

			Dim uId = user.Id
			' The key ends in the user id because the result depends on that user's roles, so one
			' user's list is never served to another.
			Dim cacheText = $"Lorvavex.PainelControle.ListUserManagedProcesses.{uId}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumo))
			End If

			' Every management row is loaded, and the role filter is applied in memory, row by
			' row, through CheckAccess.
			Dim ProcessUsersToControl = DBContext.ListItems(Of ProcessManagementUsers)().ToArray()
			Dim resultItems As IEnumerable(Of PainelControleResumo) = Nothing
			' Rows the user cannot manage are dropped, and each remaining row is mapped with the
			' ProcessManagementUsers overload of ToResumo.
			If ProcessUsersToControl?.Any() Then
				resultItems = (From p In ProcessUsersToControl
							   Where CheckAccess(p.ProcessManagers, p.StepManagers)
							   Select ToResumo(p)).ToArray
			End If

			' An empty list is cached and returned instead of Nothing when there are no rows, so a
			' later call still hits the cache.
			If resultItems Is Nothing Then
				'cria se não há 
				resultItems = New List(Of PainelControleResumo)
			End If

			' This store calls CacheManagement directly without a duration, so the
			' WFWorkflow.UseControlPanelCache setting used by SaveToCache does not apply here.
			CacheManagement.SaveToCache(cacheText, resultItems)

			Return resultItems

		End Function

		''' <summary>
		''' Brings data from processes without splitting.
		''' </summary>
		''' <returns></returns>
		Public Function ListProcessData(fullProcessIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer), includeStopped As Boolean) As IEnumerable(Of PainelControleResumo)

			' The key is order-sensitive: ids {1,2} and {2,1} give different keys and are cached
			' separately.
			Dim cacheText = $"Lorvavex.PainelControle.ListProcessData.{GetCacheText(fullProcessIds, stepIds)}.{includeStopped}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumo))
			End If

			Dim processResumoData As New List(Of PainelControleResumo)

			' GetDelaySLAValue throws when no SLA is both active and delay-generating, so at least
			' one such SLA must exist before this function can run.
			Dim delayedSLAOrderValue = GetDelaySLAValue()

			'processos que serão buscados para depois agrupar
			Dim processIds As New List(Of Integer)

			'processos específicos
			If fullProcessIds?.Any Then
				processIds.AddRange(fullProcessIds)

				' With includeStopped, the negated id of each process is also requested. Rows
				' stored under negative process ids are loaded, and each negative id later yields
				' its own summary row.
				If includeStopped Then
					processIds.AddRange(fullProcessIds.Select(Function(id) -1 * id).ToArray)
				End If

				' GetProcessData returns Nothing only for an empty id list, and here the list
				' always has at least one id.
				Dim processData = GetProcessData(processIds)
				If processData?.Any Then
					For Each pid In processIds
						Dim currentProcessId = pid
						Dim delayedCount = 0

						' Rows of one process are sorted by ascending SLA order, so the first row
						' carries the lowest order, which the comments here treat as the worst
						' SLA.
						Dim orderedProcessPendencies = (From p In processData Where p.ProcessId = currentProcessId Select p).OrderBy(Function(p) p.ProcessSLAOrder)

						If orderedProcessPendencies?.Any Then

							'cria um processo em cima do primeiro, ou seja, o com
							'pior SLA
							'para o cenário de esperado, considera o SLA mais alto
							'e soma a quantidade de pendencias e contabiliza na 
							'quantidade de esperado
							Dim delayedProcess = CloneObject(CType(orderedProcessPendencies.First(), PainelControleProcesso))

							' The first row is a deep copy made by CloneObject, because the rows
							' may come straight from the cache and adding to them in place would
							' corrupt the cached data. Rows whose SLA order is below the threshold
							' count toward delayedCount.
							If delayedProcess.ProcessSLAOrder < delayedSLAOrderValue Then
								delayedCount = delayedProcess.ItemsCount
							End If

							' Rows after the first are folded into the copy. As soon as a second
							' row exists, the SLA id, name and colour are cleared, so a process
							' spread over several SLAs shows no single SLA. A process with a
							' single row keeps its SLA.
							For Each pendency In orderedProcessPendencies.Skip(1)
								'define SLA 0 para ocorrência que poderia impactar
								'na apresentação do processo
								delayedProcess.ProcessSLAId = 0
								delayedProcess.ProcessSLAName = String.Empty
								delayedProcess.ProcessSLAColor = String.Empty
								delayedProcess.ItemsCount += pendency.ItemsCount
								delayedProcess.PendenciesCount += pendency.PendenciesCount

								If pendency.ProcessSLAOrder < delayedSLAOrderValue Then
									delayedCount += pendency.ItemsCount
								End If
							Next

							' The percentage is the below-threshold share of items. For example,
							' with a threshold of 3 and rows with orders 1, 2 and 3 holding 4, 3
							' and 2 items, delayedCount is 7 and the total is 9, giving about
							' 77.8. The / operator divides as Double.
							processResumoData.Add(ToResumo(CType(delayedProcess, IPainelControleProcesso), (delayedCount / delayedProcess.ItemsCount) * 100))
						End If
					Next
				End If
			End If

			'processos e etapas (pode ter etapas em etapas)
			If stepIds?.Any Then
				'busca processos de etapas
				'pode ser + de um processo
				Dim stepProcessData = GetStepProcessData(stepIds)
				If stepProcessData?.Any Then
					' Processes already covered by the explicit id list, including the negated
					' ids, are skipped so their items are not counted twice. Distinct gives one
					' summary row per remaining process.
					Dim processIdsFromSteps = stepProcessData.Where(Function(i) Not processIds.Contains(i.ProcessId)).Select(Function(i) i.ProcessId).Distinct
					For Each pid In processIdsFromSteps
						Dim currentProcessId = pid
						Dim delayedCount = 0

						'busca dos valores trazendo as etapas mãe (vincendo
						'a informação de NR AGRUPAMENTO
						'separa processos
						Dim orderedProcessPendencies = (From p In stepProcessData Where p.ProcessId = currentProcessId Select p).OrderBy(Function(p) p.ProcessSLAOrder)

						' This uses the same folding as the process branch, applied to rows from
						' the step procedure. The result goes through the IPainelControleProcesso
						' overload of ToResumo, so step fields come out empty.
						If orderedProcessPendencies?.Any Then

							'cria um processo em cima do primeiro, ou seja, o com
							'pior SLA
							'para o cenário de esperado, considera o SLA mais alto
							'e soma a quantidade de pendencias e contabiliza na 
							'quantidade de esperado
							Dim delayedProcess = CloneObject(CType(orderedProcessPendencies.First(), PainelControleProcessoEtapa))

							If delayedProcess.ProcessSLAOrder < delayedSLAOrderValue Then
								delayedCount = delayedProcess.ItemsCount
							End If

							For Each pendency In orderedProcessPendencies.Skip(1)
								'define SLA 0 para ocorrência que poderia impactar
								'na apresentação do processo
								delayedProcess.ProcessSLAId = 0
								delayedProcess.ProcessSLAName = String.Empty
								delayedProcess.ProcessSLAColor = String.Empty
								delayedProcess.ItemsCount += pendency.ItemsCount
								delayedProcess.PendenciesCount += pendency.PendenciesCount

								If pendency.ProcessSLAOrder < delayedSLAOrderValue Then
									delayedCount += pendency.ItemsCount
								End If
							Next

							' The percentage is computed as in the process branch, from
							' below-threshold items over total items.
							processResumoData.Add(ToResumo(CType(delayedProcess, IPainelControleProcesso), (delayedCount / delayedProcess.ItemsCount) * 100))
						End If
					Next
				End If
			End If

			' Rows from both branches are merged and sorted by process name before caching.
			processResumoData = processResumoData.Select(Function(r) r).OrderBy(Function(r) r.ProcessName).ToList

			SaveToCache(cacheText, processResumoData)
			Return processResumoData
		End Function

		''' <summary>
		''' Lista dados por usuário.
		''' Recupera as informações de todos os usuários envolvidos e depois
		''' agrupa por processo e usuário.
		''' </summary>
		''' <param name="processIds">Processos que o item mãe deve ter.</param>
		''' <param name="stepIds">Etapas envolvidas. Se preenchido a informação é a consolidação entre
		''' processos e etapas.</param>
		''' <param name="groupType">Forma de agrupamento das informações.</param>
		''' <returns></returns>
		Public Function ListUserData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer), groupType As String) As IEnumerable(Of PainelControleResumoUser)
			' Returns Nothing, not an empty list, when both id lists are Nothing or empty. Later
			' code relies on this, because GetUserData only returns Nothing in that same case.
			If Not If(processIds?.Any() OrElse stepIds?.Any(), False) Then Return Nothing

			' groupType is matched case-insensitively and must not be Nothing, since Equals is
			' called on it.
			If groupType.Equals("PROCESS", StringComparison.InvariantCultureIgnoreCase) Then
				Return ListProcessUserData(processIds, stepIds)
			ElseIf groupType.Equals("STEP", StringComparison.InvariantCultureIgnoreCase) Then
				Return ListStepsUserData(processIds, stepIds)
			End If

			' Any groupType other than PROCESS or STEP falls through to the per-user totals.
			Return ListUserPendencies(processIds, stepIds)
		End Function

		''' <summary>
		''' Traz a lista de SLAs com a proporção de itens dos processos em cada um.
		''' Utilização: Processos que são mostrados no Controle Panel.
		''' </summary>
		''' <returns></returns>
		Public Function ListProcessSLAData(fullProcessIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer), includeStopped As Boolean) As IEnumerable(Of PainelControleResumo)


			' The key has no user id because this result is not filtered by roles.
			Dim cacheText = $"Lorvavex.PainelControle.ListProcessSLAData.{GetCacheText(fullProcessIds, stepIds)}.{includeStopped}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumo))
			End If

			Dim itemsByDelayBase As New List(Of PainelControleResumo)
			' One bucket is created per SLA from EtapaSla.List, starting at zero. An SLA with no
			' matching rows still appears, with a count of 0.
			For Each sla In EtapaSla.List
				itemsByDelayBase.Add(New PainelControleResumo With {
					.ItemKey = $"SLA{sla.Id}",
					.ProcessSLAName = sla.Nome,
					.ProcessSLAColor = sla.Cor,
					.ProcessSLAId = sla.Id,
					.ProcessSLAOrder = sla.Ordem,
					.ItemsCount = 0,
					.PendenciesCount = 0
				})
			Next

			Dim processIds As New List(Of Integer)
			If fullProcessIds?.Any Then
				processIds.AddRange(fullProcessIds)

				' The negated ids are added for stopped processes in the same way as in
				' ListProcessData.
				If includeStopped Then
					processIds.AddRange(fullProcessIds.Select(Function(id) -1 * id).ToArray)
				End If

				Dim processData = GetProcessData(processIds)
				If processData?.Any Then
					' The loop variable is copied before the query so that the deferred LINQ
					' filter captures a stable value. Each bucket sums the item and pendency
					' counts of rows sharing its SLA id.
					For Each delayBase In itemsByDelayBase

						Dim currentDelayBase = delayBase 'make a copy for the query
						Dim currentDelayBaseProcessData = (From p In processData
														   Where p.ProcessSLAId = currentDelayBase.ProcessSLAId
														   Select p)
						For Each p In currentDelayBaseProcessData
							delayBase.ItemsCount += p.ItemsCount
							delayBase.PendenciesCount += p.PendenciesCount
						Next
					Next
				End If
			End If

			If stepIds?.Any Then
				Dim stepProcessData = GetStepProcessData(stepIds)
				If stepProcessData?.Any Then
					' Step rows of processes already in processIds are removed so that those items
					' are counted only once.
					stepProcessData = (From i In stepProcessData
									   Where Not processIds.Contains(i.ProcessId)
									   Select i).ToArray
					For Each delayBase In itemsByDelayBase

						Dim currentDelayBase = delayBase 'make a copy for the query
						Dim currentDelayBaseProcessData = (From p In stepProcessData
														   Where p.ProcessSLAId = currentDelayBase.ProcessSLAId
														   Select p)

						For Each p In currentDelayBaseProcessData
							delayBase.ItemsCount += p.ItemsCount
							delayBase.PendenciesCount += p.PendenciesCount
						Next
					Next
				End If
			End If

			' OnTimePCT here is each bucket's share of all items. For example, buckets of 10, 5
			' and 5 give 50, 25 and 25. A zero total sets every share to 0 and avoids dividing by
			' zero.
			Dim countAll = itemsByDelayBase.Sum(Function(r) r.ItemsCount)
			For Each delayBase In itemsByDelayBase
				If Not countAll = 0 Then
					delayBase.OnTimePCT = (delayBase.ItemsCount / countAll) * 100
				Else
					delayBase.OnTimePCT = 0
				End If
			Next

			' Buckets are returned in ascending SLA order.
			itemsByDelayBase = (From r In itemsByDelayBase
								Select r
								Order By r.ProcessSLAOrder).ToList()

			SaveToCache(cacheText, itemsByDelayBase)

			Return itemsByDelayBase

		End Function

		''' <summary>
		''' Traz a lista de SLAs com a proporção de pendências das etapas em cada um.
		''' Utilização: Processos que são mostrados no Controle Panel.
		''' </summary>
		''' <param name="processIds">Processos aos quais as etapas devem pertencer.</param>
		''' <param name="stepIds">Etapas envolvidas.</param>
		''' <returns></returns>
		Public Function ListStepsSLAData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleResumo)

			' The key includes the user id because GetStepData filters rows by the user's roles.
			Dim cacheText = $"Lorvavex.PainelControle.ListStepsSLAData.{GetCacheText(processIds, stepIds)}.{AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser?.Id}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumo))
			End If

			Dim itemsByStepDelayBase As New List(Of PainelControleResumo)

			' With no process or step ids, no buckets are built, and an empty list is cached and
			' returned.
			If (processIds?.Any() OrElse stepIds?.Any()) Then

				'monta a estrutura básica, fazendo cópia dos SLAs
				For Each sla In EtapaSla.List
					itemsByStepDelayBase.Add(New PainelControleResumo With {
						.ItemKey = $"SLA{sla.Id}",
						.StepSLAName = sla.Nome,
						.StepSLAColor = sla.Cor,
						.StepSLAId = sla.Id,
						.StepSLAOrder = sla.Ordem,
						.ItemsCount = 0,
						.PendenciesCount = 0
					})
				Next

				' Only PendenciesCount is summed for each bucket, so ItemsCount stays 0 in every
				' bucket this function returns.
				Dim stepData = GetStepData(processIds, stepIds)
				If stepData?.Any Then
					For Each delayBase In itemsByStepDelayBase

						Dim currentDelayBase = delayBase 'make a copy for the query
						Dim currentDelayBaseProcessData = (From p In stepData
														   Where p.StepSLAId = currentDelayBase.StepSLAId
														   Select p)
						For Each p In currentDelayBaseProcessData
							delayBase.PendenciesCount += p.PendenciesCount
						Next
					Next
				End If
			End If

			' Each bucket's share is taken of all pendencies, with the same zero guard as
			' ListProcessSLAData.
			Dim countAll = itemsByStepDelayBase.Sum(Function(r) r.PendenciesCount)
			For Each delayBase In itemsByStepDelayBase
				If Not countAll = 0 Then
					delayBase.OnTimePCT = (delayBase.PendenciesCount / countAll) * 100
				Else
					delayBase.OnTimePCT = 0
				End If
			Next

			itemsByStepDelayBase = (From r In itemsByStepDelayBase
									Select r
									Order By r.StepSLAOrder).ToList()

			SaveToCache(cacheText, itemsByStepDelayBase)
			Return itemsByStepDelayBase

		End Function

		''' <summary>
		''' Lists statistics by step based on an specific process id.
		''' </summary>
		''' <param name="processId">Process identifier.</param>
		''' <returns></returns>
		Public Function ListProcessStepData(processId As Integer) As IEnumerable(Of PainelControleResumo)
			' Comparing an Integer to Nothing tests for 0, so a process id of 0 returns Nothing.
			If processId = Nothing Then Return Nothing

			' The key is per user because the step rows are filtered by the user's roles.
			Dim cacheText = $"Lorvavex.PainelControle.ListProcessStepData.{processId}.{AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser?.Id}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumo))
			End If

			Dim processStepResumoData As New List(Of PainelControleResumo)
			Dim delayedSLAOrderValue = GetDelaySLAValue()

			'pode ter etapas em etapas
			'busca processos de etapas
			'pode ser + de um processo
			Dim stepData = GetStepData(New List(Of Integer) From {processId}, Nothing)
			If stepData?.Any Then
				' One summary row is produced per distinct step of the process. Several rows for
				' one step, for example a parent step with children, are merged.
				For Each stepId In stepData.Select(Function(d) d.StepId).Distinct
					Dim currentStepId = stepId
					Dim delayedCount = 0

					'recupera as informações de SLA e os agrupa para pendências em caso
					'de mais de um SLA para etapas que são mães, ou seja, tem filhos
					Dim orderedStepPendencies = (From p In stepData Where p.StepId = currentStepId Select p).OrderBy(Function(p) p.ProcessSLAOrder)

					' Rows are sorted by process SLA order, but the threshold test below uses the
					' step SLA order of each row.
					If orderedStepPendencies?.Any Then

						'cria um processo em cima do primeiro, ou seja, o com
						'pior SLA
						'para o cenário de esperado, considera o SLA mais alto
						'e soma a quantidade de pendencias e contabiliza na 
						'quantidade de esperado
						Dim delayedStep = CloneObject(orderedStepPendencies.First())

						delayedCount = 0
						' The first row is a deep copy, so the cached step rows are left
						' untouched. Its pendencies count as below threshold when its step SLA
						' order is under the delay threshold.
						If delayedStep.StepSLAOrder < delayedSLAOrderValue Then
							delayedCount = delayedStep.PendenciesCount
						End If

						' Item and pendency counts are summed across the step's rows. Unlike the
						' process summaries, the SLA fields of the first row are kept.
						For Each pendency In orderedStepPendencies.Skip(1)
							delayedStep.ItemsCount += pendency.ItemsCount
							delayedStep.PendenciesCount += pendency.PendenciesCount

							If pendency.StepSLAOrder < delayedSLAOrderValue Then
								delayedCount += pendency.PendenciesCount
							End If
						Next

						' The percentage is based on pendencies, not items. For example, 3 of 4
						' pendencies below the threshold gives 75. The PainelControleEtapa
						' overload keeps the step and step SLA fields.
						processStepResumoData.Add(ToResumo(delayedStep, (delayedCount / delayedStep.PendenciesCount) * 100))
					End If

				Next
			End If

			processStepResumoData = (From r In processStepResumoData
									 Select r
									 Order By r.ProcessName).ToList

			SaveToCache(cacheText, processStepResumoData)
			Return processStepResumoData
		End Function

		''' <summary>
		''' Produces one row per process and user. Pendencies are split into those where the user is
		''' attached directly and those reached through a group.
		''' </summary>
		Private Function ListProcessUserData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleResumoUser)

			Dim cacheText = $"Lorvavex.PainelControle.ListProcessUserData.{GetCacheText(processIds, stepIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumoUser))
			End If

			Dim userResumoData As New List(Of PainelControleResumoUser)

			Dim userData = GetUserData(processIds, stepIds)
			' The caller has already ensured that one id list is non-empty, so userData is never
			' Nothing here.
			For Each processId In (From a In userData Select ProcId = a.ProcessId).Distinct
				Dim currentProcessId = processId

				For Each userId In (From a In userData
									Where a.ProcessId = currentProcessId
									Select UsrId = a.UserId).Distinct
					Dim currentProcessId2 = currentProcessId
					Dim currentUserId = userId

					' The step set is recreated for each user, so StepCount counts the distinct
					' non-zero steps of this user within this process.
					Dim distinctSteps As New List(Of Integer)

					Dim loopUserData = (From a In userData
										Where a.ProcessId = currentProcessId2 AndAlso a.UserId = currentUserId
										Select a)

					If loopUserData?.Any Then
						Dim uData = loopUserData.First
						Dim currentUserData As New PainelControleResumoUser With {
							.ItemKey = uData.ItemKey,
							.ListType = "PROCESSUSERDATA",
							.ProcessId = uData.ProcessId,
							.UserId = uData.UserId,
							.UserName = uData.UserName,
							.UserAvatar = uData.UserAvatar,
							.StepId = uData.StepId
						}

						'gerencia o step
						If Not uData.StepId = 0 AndAlso Not distinctSteps.Contains(uData.StepId) Then distinctSteps.Add(uData.StepId)

						' IsAttachedUser decides whether a row's pendencies go to the attached
						' total or the group total. The first row assigns the total and later rows
						' add to it.
						If uData.IsAttachedUser Then
							currentUserData.AttachedPendenciesCount = uData.PendenciesCount
						Else
							currentUserData.GroupPendenciesCount = uData.PendenciesCount
						End If

						For Each uData2 In loopUserData.Skip(1)
							'gerencia o step
							If Not uData2.StepId = 0 AndAlso Not distinctSteps.Contains(uData2.StepId) Then distinctSteps.Add(uData2.StepId)

							If uData2.IsAttachedUser Then
								currentUserData.AttachedPendenciesCount += uData2.PendenciesCount
							Else
								currentUserData.GroupPendenciesCount += uData2.PendenciesCount
							End If
						Next

						' When the user spans more than one step, StepId is cleared to 0, while
						' StepCount still reports how many steps there were.
						currentUserData.StepCount = distinctSteps.Count
						If currentUserData.StepCount > 1 Then
							'não mostra step se o usuario está em mais de um step
							'para não poluir a tela
							currentUserData.StepId = 0
						End If

						userResumoData.Add(currentUserData)
					End If

				Next
			Next

			SaveToCache(cacheText, userResumoData)

			Return userResumoData

		End Function

		''' <summary>
		''' Produces one row per user and step pair, so StepCount is fixed at 1. The pendencies of
		''' all rows sharing that pair are summed into the attached and group totals.
		''' </summary>
		Private Function ListStepsUserData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleResumoUser)

			Dim cacheText = $"Lorvavex.PainelControle.ListStepsUserData.{GetCacheText(processIds, stepIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumoUser))
			End If

			Dim userResumoData As New List(Of PainelControleResumoUser)

			Dim userData = GetUserData(processIds, stepIds)
			If userData?.Any() Then
				' The user and step pairs come from two nested Distinct queries, so each pair is
				' visited once.
				For Each userId In (From u In userData Select UsrId = u.UserId).Distinct
					Dim currentUserId = userId

					For Each stepId In (From u In userData
										Where u.UserId = currentUserId
										Select StpId = u.StepId).Distinct
						Dim currentStepId = stepId
						Dim currentUserId2 = currentUserId
						Dim loopUserData = (From a In userData
											Where a.UserId = currentUserId2 _
											And a.StepId = currentStepId
											Select a)

						If loopUserData?.Any Then
							Dim uData = loopUserData.First
							Dim currentUserData As New PainelControleResumoUser With {
								.ItemKey = uData.ItemKey,
								.UserId = uData.UserId,
								.UserName = uData.UserName,
								.UserAvatar = uData.UserAvatar,
								.ListType = "STEPSUSERDATA",
								.ProcessId = uData.ProcessId,
								.StepId = uData.StepId,
								.StepCount = 1
							}

							' Attached and group pendencies are split as in ListProcessUserData.
							' ProcessId is taken from the first row of the pair.
							If uData.IsAttachedUser Then
								currentUserData.AttachedPendenciesCount = uData.PendenciesCount
							Else
								currentUserData.GroupPendenciesCount = uData.PendenciesCount
							End If

							For Each uData2 In loopUserData.Skip(1)
								If uData2.IsAttachedUser Then
									currentUserData.AttachedPendenciesCount += uData2.PendenciesCount
								Else
									currentUserData.GroupPendenciesCount += uData2.PendenciesCount
								End If
							Next

							userResumoData.Add(currentUserData)
						End If
					Next
				Next
			End If

			SaveToCache(cacheText, userResumoData)

			Return userResumoData
		End Function

		''' <summary>
		''' Produces one row per user across all processes and steps. ProcessId and ItemKey come
		''' from that user's first row.
		''' </summary>
		Private Function ListUserPendencies(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleResumoUser)

			Dim cacheText = $"Lorvavex.PainelControle.ListUserPendencies.{GetCacheText(processIds, stepIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleResumoUser))
			End If

			Dim userResumoData As New List(Of PainelControleResumoUser)

			Dim userData = GetUserData(processIds, stepIds)
			If userData?.Any() Then
				' Every row of the user is folded into a single result regardless of process, so
				' the attached and group totals cover everything GetUserData returned.
				For Each userId In (From u In userData Select UsrId = u.UserId).Distinct
					Dim currentUserId = userId

					Dim distinctSteps As New List(Of Integer)

					Dim loopUserData = (From a In userData
										Where a.UserId = currentUserId
										Select a)

					If loopUserData?.Any Then
						Dim uData = loopUserData.First
						Dim currentUserData As New PainelControleResumoUser With {
							.ItemKey = uData.ItemKey,
							.UserId = uData.UserId,
							.UserName = uData.UserName,
							.UserAvatar = uData.UserAvatar,
							.ListType = "USERPENDENCIES",
							.ProcessId = uData.ProcessId,
							.StepId = uData.StepId,
							.StepCount = 1
						}

						' The first row's step seeds the step set before later rows are added.
						' Later rows skip step 0 and duplicates.
						distinctSteps.Add(uData.StepId)

						If uData.IsAttachedUser Then
							currentUserData.AttachedPendenciesCount = uData.PendenciesCount
						Else
							currentUserData.GroupPendenciesCount = uData.PendenciesCount
						End If

						For Each uData2 In loopUserData.Skip(1)
							'gerencia o step
							If Not uData2.StepId = 0 AndAlso Not distinctSteps.Contains(uData2.StepId) Then distinctSteps.Add(uData2.StepId)

							If uData2.IsAttachedUser Then
								currentUserData.AttachedPendenciesCount += uData2.PendenciesCount
							Else
								currentUserData.GroupPendenciesCount += uData2.PendenciesCount
							End If
						Next

						' When more than one step is counted, StepId is cleared to 0, as in
						' ListProcessUserData.
						currentUserData.StepCount = distinctSteps.Count
						If currentUserData.StepCount > 1 Then
							'não mostra step se o usuario está em mais de um step
							'para não poluir a tela
							currentUserData.StepId = 0
						End If

						userResumoData.Add(currentUserData)
					End If
				Next
			End If

			SaveToCache(cacheText, userResumoData)

			Return userResumoData
		End Function

		''' <summary>
		''' Returns the SLA order used as the threshold by the process and step summaries: rows
		''' whose order is below it are counted in the percentage.
		''' </summary>
		Private Function GetDelaySLAValue() As Integer
			Dim orderdSlaArray = (From s In EtapaSla.List()
								  Where s.Ativo AndAlso s.GeraAtraso
								  Select s
								  Order By s.Ordem).ToArray

			' First throws InvalidOperationException when no SLA is both Ativo and GeraAtraso.
			Return orderdSlaArray.First.Ordem
		End Function

		''' <summary>
		''' Loads process rows for the given process ids, which may include negated ids, and caches
		''' them under a key listing the ids.
		''' </summary>
		Private Function GetProcessData(processIds As IEnumerable(Of Integer)) As IEnumerable(Of IPainelControleProcesso)

			' Nothing is returned only for a missing or empty id list, and callers test the result
			' with ?.Any.
			If processIds Is Nothing OrElse Not processIds.Any Then Return Nothing

			Dim cacheText = $"Lorvavex.ControlPanel.GetProcessData.{String.Join(";", processIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleProcesso))
			End If

			' The ids are passed to the IN filter as one semicolon-joined string, for example
			' 5;7;-5.
			Dim processFilter = Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", String.Join(";", processIds)))
			Dim delayData As IEnumerable(Of PainelControleProcesso) = DBContext.ListItems(Of PainelControleProcesso)(Nothing, processFilter).ToArray
			' An empty result is stored as an empty list so that repeated calls hit the cache
			' instead of querying again.
			If delayData Is Nothing OrElse Not delayData.Any Then
				delayData = New List(Of PainelControleProcesso)
			End If

			SaveToCache(cacheText, delayData)

			Return delayData

		End Function

		''' <summary>
		''' Loads process rows reached through steps by calling a stored procedure. The step ids are
		''' passed as one semicolon-joined parameter.
		''' </summary>
		Private Function GetStepProcessData(stepIds As IEnumerable(Of Integer)) As IEnumerable(Of IPainelControleProcesso)

			If stepIds Is Nothing OrElse Not stepIds.Any Then Return Nothing

			Dim cacheText = $"Lorvavex.ControlPanel.GetStepProcessData.{String.Join(";", stepIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleProcessoEtapa))
			End If

			' The rows are materialised with ToArray, so the cached value is a fixed array rather
			' than a deferred query.
			Dim delayData As IEnumerable(Of PainelControleProcessoEtapa) = DBContext.ListProcedure(Of PainelControleProcessoEtapa)(New Dictionary(Of String, Object) From {
																																{"@IN_ETAPAIDS", String.Join(";", stepIds)}
																														  }).ToArray
			If delayData Is Nothing OrElse Not delayData.Any Then
				delayData = New List(Of PainelControleProcessoEtapa)
			End If

			SaveToCache(cacheText, delayData)

			Return delayData
		End Function

		''' <summary>
		''' Loads step rows for the given processes and steps and keeps only those the current user
		''' may manage. That is why the cache key includes the user id.
		''' </summary>
		Private Function GetStepData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleEtapa)

			If Not If(processIds?.Any OrElse stepIds?.Any, False) Then Return Nothing

			Dim cacheText = $"Lorvavex.ControlPanel.GetStepData.{GetCacheText(processIds, stepIds)}.{AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser?.Id}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleEtapa))
			End If

			' The base filter always requires ProcessId > 0, so rows under negated (stopped)
			' process ids never appear here. The process and step IN filters are combined with it
			' using AND.
			Dim filterCriteria = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Greater, 0))
			If processIds?.Any() Then filterCriteria.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", String.Join(";", processIds))))
			If stepIds?.Any() Then filterCriteria.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("StepId", String.Join(";", stepIds))))

			Dim stepData As IEnumerable(Of PainelControleEtapa) = DBContext.ListItems(Of PainelControleEtapa)(Nothing, filterCriteria).ToArray
			' Each row is checked against its own process and step manager roles through
			' CheckAccess.
			If stepData?.Any Then
				stepData = (From p In stepData
							Where CheckAccess(p.ProcessManagers, p.StepManagers)
							Select p).ToList
			End If

			If stepData Is Nothing OrElse Not stepData.Any Then
				stepData = New List(Of PainelControleEtapa)
			End If

			SaveToCache(cacheText, stepData)

			Return stepData
		End Function

		''' <summary>
		''' Loads user pendency rows. These rows are not filtered by roles, so the cache key has no
		''' user id.
		''' </summary>
		Private Function GetUserData(processIds As IEnumerable(Of Integer), stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleUsuario)
			If Not If(processIds?.Any() OrElse stepIds?.Any, False) Then Return Nothing

			Dim cacheText = $"Lorvavex.ControlPanel.GetUserData.{GetCacheText(processIds, stepIds)}"
			If CacheManagement.CacheContains(cacheText) Then
				Return CType(CacheManagement.GetFromCache(cacheText), IEnumerable(Of PainelControleUsuario))
			End If

			Dim userFilter As FilterItem = Nothing
			' When both lists are given, a row matches if its process is in the first list OR its
			' step is in the second, unlike GetStepData, which requires both.
			If processIds?.Any() Then userFilter = Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", String.Join(";", processIds)))
			If stepIds?.Any Then
				If userFilter Is Nothing Then
					userFilter = Filter.CreateFilter(Expressions.CreateInFilter("StepId", String.Join(";", stepIds)))
				Else
					userFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("StepId", String.Join(";", stepIds))))
				End If
			End If

			' userFilter is never Nothing here, because the guard above requires at least one
			' non-empty list.
			Dim userData As IEnumerable(Of PainelControleUsuario) = DBContext.ListItems(Of PainelControleUsuario)(Nothing, userFilter).ToArray
			If userData Is Nothing OrElse Not userData.Any Then
				userData = New List(Of PainelControleUsuario)
			End If

			SaveToCache(cacheText, userData)

			Return userData
		End Function

		''' <summary>
		''' Caches a value for 600 when the WFWorkflow.UseControlPanelCache setting is true, and for
		''' 30 otherwise. The duration is passed unchanged to CacheManagement. Every Get*Data helper
		''' and most public functions store through here.
		''' </summary>
		Private Sub SaveToCache(cacheKey As String, cacheValue As Object)
			If Settings.GetSetting(Of Boolean)("WFWorkflow.UseControlPanelCache", False) Then
				CacheManagement.SaveToCache(cacheKey, cacheValue, 600)
			Else
				CacheManagement.SaveToCache(cacheKey, cacheValue, 30)
			End If
		End Sub

		''' <summary>
		''' Builds the id part of a cache key. An empty or missing list becomes NA, so (1,2) with
		''' Nothing gives "1;2.NA".
		''' </summary>
		Private Function GetCacheText(intCollection1 As IEnumerable(Of Integer), intCollection2 As IEnumerable(Of Integer)) As String
			Dim text1 = "NA"
			Dim text2 = "NA"

			If intCollection1?.Any Then text1 = String.Join(";", intCollection1)
			If intCollection2?.Any Then text2 = String.Join(";", intCollection2)

			Return $"{text1}.{text2}"
		End Function

		''' <summary>
		''' Maps a step row to a summary row tagged PAINELCONTROLEETAPA. It keeps the step fields
		''' and both sets of SLA fields.
		''' </summary>
		Private Function ToResumo(p As PainelControleEtapa, onTimePct As Double) As PainelControleResumo
			Return New PainelControleResumo With {
				.ItemKey = p.ItemKey,
				.ListType = "PAINELCONTROLEETAPA",
				.IsProcessManager = AccessManagement.Security.IsInRoles(p.ProcessManagers),
				.ProcessId = p.ProcessId,
				.ProcessName = p.ProcessName,
				.ProcessManagers = p.ProcessManagers,
				.StepId = p.StepId,
				.StepManagers = p.StepManagers,
				.StepName = p.StepName,
				.ProcessSLAId = p.ProcessSLAId,
				.ProcessSLAName = p.ProcessSLAName,
				.ProcessSLAColor = p.ProcessSLAColor,
				.StepSLAId = p.StepSLAId,
				.StepSLAName = p.StepSLAName,
				.StepSLAColor = p.StepSLAColor,
				.LastCreated = p.LastCreated,
				.LastStepStart = p.LastStepStart,
				.ItemsCount = p.ItemsCount,
				.PendenciesCount = p.PendenciesCount,
				.OnTimePCT = onTimePct
			}
		End Function

		''' <summary>
		''' Maps a process row to a summary row tagged PAINELCONTROLEPROCESSO. It blanks the step
		''' fields and sets IsProcessManager from the process manager roles.
		''' </summary>
		Private Function ToResumo(p As IPainelControleProcesso, onTimePct As Double) As PainelControleResumo
			Return New PainelControleResumo With {
				.ItemKey = p.ItemKey,
				.ListType = "PAINELCONTROLEPROCESSO",
				.IsProcessManager = AccessManagement.Security.IsInRoles(p.ProcessManagers),
				.ProcessId = p.ProcessId,
				.ProcessName = p.ProcessName,
				.ProcessManagers = p.ProcessManagers,
				.StepId = 0,
				.StepManagers = String.Empty,
				.StepName = String.Empty,
				.ProcessSLAId = p.ProcessSLAId,
				.ProcessSLAName = p.ProcessSLAName,
				.ProcessSLAColor = p.ProcessSLAColor,
				.LastCreated = p.LastCreated,
				.ItemsCount = p.ItemsCount,
				.PendenciesCount = p.PendenciesCount,
				.OnTimePCT = onTimePct
			}
		End Function

		''' <summary>
		''' Maps a management row to a summary row tagged PROCESSMANAGEMENTUSERS. It carries no
		''' counts, SLA data or percentage.
		''' </summary>
		Private Function ToResumo(p As ProcessManagementUsers) As PainelControleResumo
			Return New PainelControleResumo With {
				.ItemKey = p.ItemKey,
				.ListType = "PROCESSMANAGEMENTUSERS",
				.IsProcessManager = AccessManagement.Security.IsInRoles(p.ProcessManagers),
				.ProcessId = p.ProcessId,
				.ProcessName = p.ProcessName,
				.ProcessManagers = p.ProcessManagers,
				.StepId = p.StepId,
				.StepManagers = p.StepManagers,
				.StepName = p.StepName
			}
		End Function

		''' <summary>
		''' Grants access when the user is in the process manager roles, or in the step manager
		''' roles when these are not blank.
		''' </summary>
		Private Function CheckAccess(processManagers As String, stepManagers As String) As Boolean
			Try
				If AccessManagement.Security.IsInRoles(processManagers) Then
					Return True
				End If

				' Blank step manager strings are skipped, so only the process manager roles decide
				' access for such rows.
				If Not String.IsNullOrWhiteSpace(stepManagers) Then
					If AccessManagement.Security.IsInRoles(stepManagers) Then
						Return True
					End If
				End If

				Return False

			Catch ex As Exception
				' Any exception is logged as a monitoring error together with both role strings.
				' The row is then treated as not accessible instead of failing the whole listing.
				Dim msg As New StringBuilder("Error processing CheckAccess method for ")
				msg.AppendFormat("PM:[{0}] and ", processManagers)
				msg.AppendFormat("SM:[{0}].", stepManagers)
				msg.AppendLine()
				msg.Append(ex.ToString)

				Events.Raise(EventTypes.Error, "ControlPanel", msg.ToString, EventCodes.Monitoramento)

				Return False
			End Try
		End Function

		''' <summary>
		''' Deep-copies through a JSON round trip, so only the members Json.NET serialises are
		''' copied. The aggregation loops use this to add to a copy instead of the cached row.
		''' </summary>
		Private Function CloneObject(Of T)(ByVal baseObj As T) As T
			Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(baseObj))
		End Function

	End Module

End Namespace
