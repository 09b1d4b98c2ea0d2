' Turns workflow history into process and step analytics records. CreateStatistics keeps a
' ZZ_STATSCALC work table, seeds it once from active and finished history, and reads a batch of
' unprocessed rows of one kind. For each row it adds a process record if the item process has
' none, then a step record. It then marks the row processed and collects log lines. The Create
' methods, CalculaSLA and the AnalyticsManager timing helpers supply the records. The shared
' getters expose the import switch and an update time window.
Imports System.Text
Imports DrataVia.AccessManagement
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Analytics
Public Class Import
	Public Shared Function EnableImport() As Boolean
		' Reads the import switch, passing False as the default value.
		Return Settings.GetSetting(Of Boolean)("Lorvavex.Analytics.EnableServiceImport", False)
	End Function

	Public Shared Function GetUpdateStartTime() As TimeSpan
		' The defaults put the start (20:00) after the end (08:00), so the window they describe
		' wraps past midnight.
		Return Dados.GetTimespanFromConfig("Lorvavex.Analytics.StartUpdateTime", "20:00").Value
	End Function

	Public Shared Function GetUpdateEndTime() As TimeSpan
		Return Dados.GetTimespanFromConfig("Lorvavex.Analytics.EndUpdateTime", "08:00").Value
	End Function

	''' <summary>
	''' A count of 0 means no row limit. The active flag decides whether history rows from active
	''' items (ACTIVE = 1) or finished items (ACTIVE = 0) are imported. Returns one log line per
	''' successful row and two per failed row.
	''' </summary>
	Public Shared Function CreateStatistics(count As Integer, active As Boolean) As IEnumerable(Of String)
		'Check table
		Dim sb_Consulta As New StringBuilder
		Dim Command As New DACommand
		' The OBJECT_ID guard makes creation idempotent, so the batch can be run repeatedly.
		sb_Consulta.AppendLine("IF OBJECT_ID('ZZ_STATSCALC') IS NULL")
		sb_Consulta.AppendLine("BEGIN")
		sb_Consulta.AppendLine("  CREATE TABLE ZZ_STATSCALC(")
		sb_Consulta.AppendLine("		[ITEMWORKFLOWID] [int] NOT NULL,")
		sb_Consulta.AppendLine("		[PROCESSID] [int] NOT NULL,")
		sb_Consulta.AppendLine("		[STEPITEMID] [int] NOT NULL,")
		sb_Consulta.AppendLine("		[ACTIVE] [int] NOT NULL,")
		sb_Consulta.AppendLine("		[PROCESSED] [int] NOT NULL")
		sb_Consulta.AppendLine("	)")
		sb_Consulta.AppendLine("END")

		Command.CommandType = CommandType.Text
		Command.CommandText = sb_Consulta.ToString
		DAContext.ExecuteNonQuery("WFWorkflow", Command, "")

		'Check data
		sb_Consulta = New StringBuilder
		Command = New DACommand
		' The table is seeded only while it is empty. Processed rows stay in it, so later calls
		' never reseed. DISTINCT keeps one row per item, process and step item triple from each
		' history table.
		sb_Consulta.AppendLine("IF(NOT EXISTS(SELECT 1 FROM ZZ_STATSCALC))")
		sb_Consulta.AppendLine("BEGIN")
		sb_Consulta.AppendLine("	INSERT INTO ZZ_STATSCALC")
		sb_Consulta.AppendLine("	SELECT DISTINCT HIS_N_IWF_N_CODIGO, HIS_N_PRO_N_CODIGO, HIS_N_ETI_N_CODIGO, 1, 0 FROM WHIS_HISTORICO_ITEM")
		sb_Consulta.AppendLine("	INSERT INTO ZZ_STATSCALC")
		sb_Consulta.AppendLine("	SELECT DISTINCT HIF_N_IWF_N_CODIGO, HIF_N_PRO_N_CODIGO, HIF_N_ETI_N_CODIGO, 0, 0 FROM WHIF_HISTORICO_FINALIZADO")
		sb_Consulta.AppendLine("END")

		Command.CommandType = CommandType.Text
		Command.CommandText = sb_Consulta.ToString
		DAContext.ExecuteNonQuery("WFWorkflow", Command, "")

		'Build filter 
		If active Then
			' For example, count = 50 with active = True gives "SELECT TOP 50 * FROM ZZ_STATSCALC
			' WHERE ACTIVE = 1 AND PROCESSED = 0".
			If count = 0 Then
				sb_Consulta = New StringBuilder("SELECT * FROM ZZ_STATSCALC WHERE ACTIVE = 1 AND PROCESSED = 0")
			Else
				sb_Consulta = New StringBuilder($"SELECT TOP {count} * FROM ZZ_STATSCALC WHERE ACTIVE = 1 AND PROCESSED = 0")
			End If
		Else
			If count = 0 Then
				sb_Consulta = New StringBuilder("SELECT * FROM ZZ_STATSCALC WHERE ACTIVE = 0 AND PROCESSED = 0")
			Else
				sb_Consulta = New StringBuilder($"SELECT TOP {count} * FROM ZZ_STATSCALC WHERE ACTIVE = 0 AND PROCESSED = 0")
			End If
		End If

		Command = New DACommand
		Command.CommandType = CommandType.Text
		Command.CommandText = sb_Consulta.ToString

		'Get result
		Dim data = DAContext.ExecuteDataTable("WFWorkflow", Command, "")
		' These are declared outside the loop so the Catch can report ItemId. If a row fails
		' before ItemId is read, the message shows the previous row's id or 0.
		Dim ItemId = 0
		Dim ProcessId = 0
		Dim StepItemId = 0
		Dim IsActive = False
		Dim LogMessage As New List(Of String)

		For Each row As DataRow In data.Rows
			' Each row has its own Try, so one failure does not stop the batch. A failed row keeps
			' PROCESSED = 0 and is selected again by the next call.
			Try

				'Read data
				ItemId = row("ITEMWORKFLOWID")
				ProcessId = row("PROCESSID")
				StepItemId = row("STEPITEMID")
				IsActive = row("ACTIVE")

				'Read ItemProcess
				Dim itemInfo = ItemProcess.GetInfo(ItemId, ProcessId)

				'Check ProcessAnalytics
				sb_Consulta = New StringBuilder
				Command = New DACommand

				' Checks both the open and the closed analytics tables, so an item process gets at
				' most one process record whichever table holds it. A zero result means neither
				' has one.
				sb_Consulta.AppendLine($"SELECT 1 FROM ZAANP_ANALYTICS_PROCESS WHERE ANP_IPR_N_CODIGO  = {itemInfo.Id}")
				sb_Consulta.AppendLine("UNION")
				sb_Consulta.AppendLine($"SELECT 1 FROM ZAANP_ANALYTICS_PROCESS_CLOSED WHERE ANP_IPR_N_CODIGO  = {itemInfo.Id}")

				Command.CommandType = CommandType.Text
				Command.CommandText = sb_Consulta.ToString

				If CType(DAContext.ExecuteScalar("WFWorkflow", Command, ""), Integer) = 0 Then
					If IsActive Then
						CreateActiveProcessAnalytics(itemInfo)
					Else
						CreateClosedProcessAnalytics(itemInfo)
					End If
				End If

				'Check ActiveSteps
				If IsActive Then
					' If the step item can no longer be loaded, the row falls back to the
					' ended-step path, with IsActive still True, so it reads active history.
					Dim eti = EtapaItem.GetInfo(StepItemId, True)
					If eti IsNot Nothing Then
						CreateActiveStepAnalytics(itemInfo, eti)
					Else
						CreateEndedStepAnalytics(itemInfo, StepItemId, IsActive)
					End If
				Else
					CreateEndedStepAnalytics(itemInfo, StepItemId, IsActive)
				End If


				'Set table to processed 
				sb_Consulta = New StringBuilder
				Command = New DACommand
				' The update filters only on STEPITEMID, so every work-table row sharing that step
				' item id is marked, not just the current one.
				sb_Consulta.AppendLine($"UPDATE ZZ_STATSCALC SET PROCESSED = 1 WHERE STEPITEMID = {StepItemId}")
				Command.CommandType = CommandType.Text
				Command.CommandText = sb_Consulta.ToString

				DAContext.ExecuteNonQuery("WFWorkflow", Command, "")

				LogMessage.Add($"## Item #{ItemId} imported!")
			Catch ex As Exception
				LogMessage.Add($"### Error importing statistics for item #{ItemId}:")
				LogMessage.Add(ex.ToString)
			End Try
		Next

		'Run MoveClosedStats SP to pass over leftover data
		Command = New DACommand() With {
			.CommandText = "wpr_MoveClosedStats",
			.CommandType = CommandType.StoredProcedure
			}
		
		' Runs after the loop whatever the per-row outcomes. An exception here leaves the method
		' without returning the log.
		DAContext.ExecuteNonQuery("WFWorkflow", Command, "")


		Return LogMessage
	End Function

	''' <summary>
	''' Errors are raised as events and then rethrown, so the caller skips the step records and
	''' leaves the row unprocessed.
	''' </summary>
	Public Shared Sub CreateActiveProcessAnalytics(itemInfo As IWItemProcesso)
		' Errors are raised as events and then rethrown, so CreateStatistics still logs the row as
		' failed.
		Try
			Dim ProcessAnalytics = New ProcessAnalytics With {
				.ItemWorkflowId = itemInfo.Item.Id,
				.ItemProcessId = itemInfo.Id,
				.ProcessId = itemInfo.ProcessoId,
				.SLAValue = itemInfo.SLAAtual,
				.StartDate = itemInfo.DataInicio,
				.LocationId = itemInfo.Localidade,
				.DueDate = itemInfo.DataLimite
				}

			'Check if the last step has ended
			If itemInfo.DataFim IsNot Nothing AndAlso itemInfo.DataFim.HasValue Then
				' End date and durations are filled only once DataFim has a value. Step id 0 asks
				' for process-level work time.
				ProcessAnalytics.EndDate = itemInfo.DataFim
				ProcessAnalytics.TotalSeconds = AnalyticsManager.GetTotalElapsedTime(ProcessAnalytics.StartDate, ProcessAnalytics.EndDate)
				ProcessAnalytics.WorkSeconds = AnalyticsManager.GetWorkElapsedTime(itemInfo.ProcessoId, 0, itemInfo.Localidade, ProcessAnalytics.StartDate, ProcessAnalytics.EndDate)
			End If

			DBContext.AddItem(ProcessAnalytics, Nothing)
		Catch ex As Exception
			Events.Raise(EventTypes.FAIL, "Analytics.UpdateProcessAnalytics", ex.ToString, EventCodes.EXCEPTION_THROWN, Nothing)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Builds exactly the same record as CreateActiveProcessAnalytics, and reports failures under
	''' the same event source name.
	''' </summary>
	Public Shared Sub CreateClosedProcessAnalytics(itemInfo As IWItemProcesso)
		Try
			Dim ProcessAnalytics = New ProcessAnalytics With {
				.ItemWorkflowId = itemInfo.Item.Id,
				.ItemProcessId = itemInfo.Id,
				.ProcessId = itemInfo.ProcessoId,
				.SLAValue = itemInfo.SLAAtual,
				.StartDate = itemInfo.DataInicio,
				.LocationId = itemInfo.Localidade,
				.DueDate = itemInfo.DataLimite
				}

			'Check if the last task has ended
			If itemInfo.DataFim IsNot Nothing AndAlso itemInfo.DataFim.HasValue Then
				ProcessAnalytics.EndDate = itemInfo.DataFim
				ProcessAnalytics.TotalSeconds = AnalyticsManager.GetTotalElapsedTime(ProcessAnalytics.StartDate, ProcessAnalytics.EndDate)
				ProcessAnalytics.WorkSeconds = AnalyticsManager.GetWorkElapsedTime(itemInfo.ProcessoId, 0, itemInfo.Localidade, ProcessAnalytics.StartDate, ProcessAnalytics.EndDate)
			End If

			DBContext.AddItem(ProcessAnalytics, Nothing)
		Catch ex As Exception
			Events.Raise(EventTypes.FAIL, "Analytics.UpdateProcessAnalytics", ex.ToString, EventCodes.EXCEPTION_THROWN, Nothing)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Has no Try, so any exception goes straight to the caller's per-row handler. The record has
	''' no end date, and its SLA value is the id of the step's current SLA.
	''' </summary>
	Public Shared Sub CreateActiveStepAnalytics(itemInfo As IWItemProcesso, eti As Objects.EtapaItem)
		Dim Analytics = New StepsAnalytics With {
			.ItemWorkflowId = itemInfo.Item.Id,
			.ItemProcessId = itemInfo.Id,
			.ProcessId = itemInfo.ProcessoId,
			.SLAValue = eti.EtapaSla.Id,
			.StartDate = eti.DataInicio,
			.StepId = eti.EtapaId,
			.StepItemId = eti.Id,
			.LocationId = itemInfo.Localidade,
			.DueDate = eti.Deadline
		}

		' The step record is added before its access rows, which take Analytics.Id as their parent
		' key.
		DBContext.AddItem(Analytics, Nothing)

		If Not String.IsNullOrWhiteSpace(eti.ListaEdicao) Then
			' ListaEdicao is a semicolon-separated list of role ids. For example, "12;;x;7" adds
			' roles 12 and 7 and skips the empty and non-numeric parts.
			For Each PermissaoId In eti.ListaEdicao.Split(";"c)
				If Not String.IsNullOrWhiteSpace(PermissaoId) AndAlso IsNumeric(PermissaoId) Then
					Dim Permission = New StepsAnalyticsAccess With {
						.StepsAnalyticsId = Analytics.Id,
						.Type = RelationshipType.Role,
						.RelatedId = CInt(PermissaoId)
					}

					DBContext.AddItem(Permission, Nothing)
				End If
			Next
		End If

		' Adds one user access row per user assigned to the step item.
		If eti.Users IsNot Nothing AndAlso eti.Users.Count > 0 Then
			For Each User In eti.Users
				Dim Usr = New StepsAnalyticsAccess With {
					.StepsAnalyticsId = Analytics.Id,
					.Type = RelationshipType.User,
					.RelatedId = User.UserId
				}

				DBContext.AddItem(Usr, Nothing)
			Next
		End If
	End Sub

	''' <summary>
	''' Takes step data from the step statistics list first and falls back to raw history. If
	''' neither source has data, nothing is written, yet the caller still marks the row processed.
	''' </summary>
	Public Shared Sub CreateEndedStepAnalytics(itemInfo As IWItemProcesso, stepitemid As Integer, isactive As Boolean)
		'get stepdata
		Dim Step_history = EstatisticaEtapa.List(itemInfo.ProcessoId, Nothing, Nothing, 0, itemInfo.Id).Where(Function(f) f.ItemEtapaId = stepitemid).Select(Function(f) f).FirstOrDefault()

		If Step_history IsNot Nothing Then
			' Fim must have a value; otherwise .Value throws and the caller logs the row as
			' failed.
			Dim Analytics = New StepsAnalytics With {
				.ItemWorkflowId = itemInfo.Item.Id,
				.ItemProcessId = Step_history.ItemProcessoId,
				.ProcessId = Step_history.Processo.Id,
				.SLAValue = Step_history.SLA.Id,
				.StartDate = Step_history.Inicio,
				.StepId = Step_history.Etapa.Id,
				.StepItemId = Step_history.ItemEtapaId,
				.EndDate = Step_history.Fim.Value,
				.ExecutorId = Step_history.Executor,
				.ExecutorName = Step_history.NomeExecutor
			}

			Analytics.TotalSeconds = AnalyticsManager.GetTotalElapsedTime(Analytics.StartDate, Analytics.EndDate)
			Analytics.WorkSeconds = AnalyticsManager.GetWorkElapsedTime(itemInfo.ProcessoId, Analytics.StepId, itemInfo.Localidade, Analytics.StartDate, Analytics.EndDate)
			Analytics.LocationId = itemInfo.Localidade

			DBContext.AddItem(Analytics, Nothing)
			' Finished steps get a single access row: their executor.
			Dim Usr = New StepsAnalyticsAccess With {
				.StepsAnalyticsId = Analytics.Id,
				.Type = RelationshipType.User,
				.RelatedId = Step_history.Executor
				}

			DBContext.AddItem(Usr, Nothing)
		Else
			'If the stepafter is inactive, check HCO
			Dim HCOs As IEnumerable(Of IWHistorico)

			' isactive chooses the active-item history list or the finished-item history list for
			' the same step item.
			If isactive Then
				HCOs = HistoricoItem.List(itemInfo.Item.Id, -1, stepitemid, -1, -1, False, Constantes.HistoryLogLevel.GeneralInfo)
			Else
				HCOs = HistoricoFinalizado.List(itemInfo.Item.Id, -1, stepitemid, -1, -1, Constantes.HistoryLogLevel.GeneralInfo)
			End If

			If HCOs IsNot Nothing AndAlso HCOs.Any Then
				' Ordering by Id makes the earliest entry the start of the step and the latest
				' entry the end. The latest entry also gives the executor.
				Dim HCO_start = HCOs.OrderBy(Function(h) h.Id).First

				Dim HCO_end = HCOs.OrderBy(Function(h) h.Id).Last

				' An executor whose user cannot be found is recorded with the name "N/A".
				Dim User = UserManager.GetUser(HCO_end.UsrExecutor.ToString, False)

				Dim Executor_Name = "N/A"
				If User IsNot Nothing Then
					Executor_Name = User.FullName
				End If

				' The SLA is chosen from the span between the first and last history entries. For
				' example, entries at 09:00 and 15:00 give 6 hours, which picks the first SLA.
				' Gravacao must have a value on both entries.
				Dim Analytics = New StepsAnalytics With {
					.ItemWorkflowId = itemInfo.Item.Id,
					.ItemProcessId = itemInfo.Id,
					.ProcessId = itemInfo.ProcessoId,
					.SLAValue = CalculaSLA(HCO_end.EtapaId, HCO_end.Gravacao.Value - HCO_start.Gravacao.Value),
					.StartDate = HCO_start.Gravacao,
					.StepId = HCO_end.EtapaId,
					.StepItemId = HCO_end.EtapaItemId,
					.EndDate = HCO_end.Gravacao.Value,
					.ExecutorId = HCO_end.UsrExecutor,
					.ExecutorName = Executor_Name
				}

				Analytics.TotalSeconds = AnalyticsManager.GetTotalElapsedTime(Analytics.StartDate, Analytics.EndDate)
				Analytics.WorkSeconds = AnalyticsManager.GetWorkElapsedTime(itemInfo.ProcessoId, Analytics.StepId, itemInfo.Localidade, Analytics.StartDate, Analytics.EndDate)
				Analytics.LocationId = itemInfo.Localidade

				DBContext.AddItem(Analytics, Nothing)
				Dim Usr = New StepsAnalyticsAccess With {
					.StepsAnalyticsId = Analytics.Id,
					.Type = RelationshipType.User,
					.RelatedId = HCO_end.UsrExecutor
					}

				DBContext.AddItem(Usr, Nothing)
			End If
		End If
	End Sub

	Public Shared Function CalculaSLA(stepid As Integer, elapsedtime As TimeSpan) As Integer
		' Uses every SLA, ordered by Ordem, regardless of the step. An empty list makes First or
		' Last throw.
		Dim slas = EtapaSla.List.Select(Function(s) s).OrderBy(Function(s) s.Ordem)
		Dim SLA_TO_USE As Integer

		' Under 8 hours picks the first SLA. Up to and including 24 hours picks the second, but
		' only when there are more than two SLAs. Anything else picks the last. So with three
		' SLAs, 10 hours gives the second and 30 hours the third. With two SLAs, 10 hours gives
		' the last.
		If elapsedtime < New TimeSpan(8, 0, 0) Then
			'first SLA
			SLA_TO_USE = slas.First.Id
		ElseIf slas.Count > 2 AndAlso elapsedtime <= New TimeSpan(24, 0, 0) Then
			'second sla
			SLA_TO_USE = slas.Skip(1).First.Id
		Else
			'thirds SLA
			SLA_TO_USE = slas.Last.Id
		End If

		Return SLA_TO_USE
	End Function

End Class
End Namespace
