' Imports a workflow process from a zip package: the archive is unpacked to a temporary folder, an
' existing process is updated or a new one is created, and then a fixed series of stages imports
' the design, steps, links and other parts into it. Every stage shares one ImportMapping, seeded
' from the caller's related mappings, and one ImportResult that collects messages and the process
' id. The stage name is tracked so that any exception can be logged with where it happened. The
' temporary folder is removed whether the import succeeds or fails.
Imports System.IO
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Execucao.Export.StringConverter
Imports System.Xml
Imports System.Text
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.ValdaRex.Management
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao

Partial Public Module Import
	Friend Function ImportarProcesso(ByVal importDefs As DrataVia.WFWorkflow.Objects.Execucao.Export.ImportParameters) As DrataVia.WFWorkflow.Objects.ImportResult
		Dim retval As New DrataVia.WFWorkflow.Objects.ImportResult
		' Holds the name of the running stage so the catch block can report where the failure
		' happened.
		Dim stage As String = "process"
		' A positive UpdateProcessId selects update mode; zero or a negative value creates a new
		' process.
		Dim UpdateProcess As Boolean = (importDefs.UpdateProcessId > 0)

		Try

			' The folder path is stored on importDefs so later stages and the Finally block can
			' reach the extracted files.
			importDefs.TempImportFolder = GetImportFolderPath(importDefs.FileName)
			Using zip As New Ionic.Zip.ZipFile(importDefs.FileName, System.Text.Encoding.UTF8)
				zip.ExtractAll(importDefs.TempImportFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
			End Using

			retval.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impstart"))
			Dim mappingInfo As New DrataVia.WFWorkflow.Objects.Abstractions.ImportMapping

			' Seeds the mapping with the old-to-new values the caller already resolved, so stages
			' can translate ids from the package.
			For Each relItem In importDefs.RelatedMapping
				mappingInfo.AddMappedValue(relItem.ItemType, relItem.ItemValue, relItem.NewValue)
			Next

			' Adds a NotSet entry that maps 0 to -1.
			mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.NotSet, 0, -1)

			If UpdateProcess Then
				stage = "PROCESS UPDATE"
				UpdateProcessInfo(importDefs, mappingInfo, retval)
			Else
				stage = "PROCESS CREATION"
				' Cria a instância de Processo.
				CreateProcessInfo(importDefs.ImportedInfo.ProcessInfo, importDefs.AreaId, importDefs.ProcessName, mappingInfo, retval)
				' Finaliza a execução se houver erro na criação de processo.
				If retval.ProcessId < 1 Then
					' Thrown inside the Try, so it ends up as the generic error message and a
					' logged event, not as an exception to the caller.
					Throw New Exception("Error when creating the new process! Check the database log!")
				End If
				' Reloads the process as stored, so later stages work with the saved values
				' instead of the package copy.
				importDefs.ImportedInfo.ProcessInfo = Processo.GetInfo(retval.ProcessId)
				retval.AddMessage(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impcreated"), importDefs.ProcessName, retval.ProcessId))
			End If

			' Cleared before the stages run; UpdateStartStep later maps this value through the
			' Etapa mapping.
			importDefs.ImportedStartStepId = 0

			' Each stage gets the same mappingInfo and retval objects, so any mapping an earlier
			' stage adds is visible to the stages after it.
			stage = "IMPORT DESIGN"
			ImportFlowDesign(importDefs, mappingInfo, retval)

			stage = "IMPORT ACTIVITIES"
			ImportActivities(importDefs, mappingInfo, retval)

			stage = "IMPORT STEPS"
			ImportSteps(importDefs, mappingInfo, retval)

			stage = "IMPORT LINKS"
			ImportLinks(importDefs, mappingInfo, retval)

			stage = "IMPORT OBSERVERS"
			ImportObservers(importDefs, mappingInfo, retval)

			stage = "IMPORT ENTRYPOINTS"
			ImportEntryPoints(importDefs, mappingInfo, retval)

			stage = "IMPORT CONDENSERS"
			ImportCondensers(importDefs, mappingInfo, retval)

			stage = "IMPORT EVENTS"
			ImportEvents(importDefs, mappingInfo, retval)

			stage = "IMPORT MARKERS"
			ImportMarkers(importDefs, mappingInfo, retval)

			stage = "IMPORT GPS"
			ImportGPS(importDefs, mappingInfo, retval)

			stage = "IMPORT DEPENDENCIES"
			ImportDependencies(importDefs, mappingInfo, retval)

			stage = "UPDATE ACTIVITIES"
			' Unlike its neighbours, this stage is passed the process id and the extraction folder
			' instead of importDefs.
			UpdateActivityConfigs(retval.ProcessId, mappingInfo, retval, importDefs.TempImportFolder)

			stage = "UPDATE STEPCONFIGS"
			UpdateStepConfigs(importDefs, mappingInfo, retval)

			stage = "UPDATE EMAILS"
			ImportEmails(importDefs, mappingInfo, retval)

			stage = "IMPORT ACTIVITY CONFIGS"
			ImportActivityConfigs(importDefs, mappingInfo, retval)

			stage = "UPDATE NODELINK EVENTS"
			UpdateNodeLinkEvents(importDefs, mappingInfo)

			stage = "UPDATE START STEP"
			' Runs after the steps are imported, because it resolves the start step through the
			' step mapping.
			UpdateStartStep(importDefs, mappingInfo, retval)

			stage = "FIX PROCESS"
			Export.FixProcessData(retval.ProcessId)

			Return retval
		Catch ex As Exception
			Dim msg As String = String.Format("## ERROR ON STAGE {0} ##:{1}{2}", stage, vbCrLf, ex)
			' The logged event carries the stage name and the full exception text.
			DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Process Import", String.Format("Error importing information from {0}:{1}{2}", stage, vbCrLf, ex.ToString), Monitoring.EventCodes.Workflow_ProcessImportError, Nothing)
			' The caller gets only a generic error message, and the result is returned instead of
			' rethrown.
			retval.AddMessage(ImportResult.MessageType.Error, "Ocorreu um erro ao importar o processo !")
			Return retval
		Finally
			' Runs on both success and failure and deletes the extracted files recursively.
			If Not String.IsNullOrWhiteSpace(importDefs.TempImportFolder) AndAlso Directory.Exists(importDefs.TempImportFolder) Then
				Directory.Delete(importDefs.TempImportFolder, True)
			End If
		End Try
	End Function

	''' <summary>
	''' Prepares the imported process record for insertion as a new, inactive process owned by the
	''' current user, translating its access lists through the mapping, and stores the new id in the
	''' result.
	''' </summary>
	Private Sub CreateProcessInfo(ByVal processInfo As DrataVia.WFWorkflow.Objects.Processo, ByVal areaId As Integer, ByVal processName As String, ByVal mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
		With processInfo
			.Id = 0 ' garante que vai ser uma criação
			.Ativo = False
			.Criacao = Now()
			.UsuCriador = Settings.CurrentUser.Id
			.Alteracao = Now()
			.AreaId = areaId
			.Edicao = False
			.UsuAlterador = Settings.CurrentUser.Id

			' ajusta as permissões
			.Gestores = ReplaceAccessList(.Gestores, mappingInfo, String.Format("{0} {1}", MngGlossary.GetText("process"), MngGlossary.GetText("managers")), returnValue)
			' An empty manager list becomes "-1;" so the field is never left blank.
			If String.IsNullOrWhiteSpace(.Gestores) Then .Gestores = "-1;"
			.GPSSimplificado = ReplaceAccessList(.GPSSimplificado, mappingInfo, String.Format("{0} GPS", MngGlossary.GetText("process")), returnValue)
			.SemDetalhe = ReplaceAccessList(.SemDetalhe, mappingInfo, String.Format("{0} det", MngGlossary.GetText("process")), returnValue)
			.SemGPS = ReplaceAccessList(.SemGPS, mappingInfo, String.Format("{0} noGPS", MngGlossary.GetText("process")), returnValue)
			If String.IsNullOrWhiteSpace(.Descricao) Then .Descricao = String.Empty
			If String.IsNullOrWhiteSpace(.TituloItem) Then .TituloItem = String.Empty
			' ajusta nome e alias
			If Not String.IsNullOrWhiteSpace(processName) Then
				.Nome = processName
				' The alias is derived from the new name only when a name is given; otherwise the
				' package values are kept.
				.Alias = DrataVia.Library.Text.ClearString(.Nome)
			End If
			' Left at 0 here; UpdateStartStep sets the real start step after the steps exist.
			.EtaInicial = 0
		End With
		' The caller treats an id below 1 as a failed creation.
		returnValue.ProcessId = Processo.Create(processInfo)
	End Sub
	''' <summary>
	''' Overwrites the imported process info in place with the target's id, area and editor, then
	''' saves it over the existing process.
	''' </summary>
	Private Sub UpdateProcessInfo(ByRef importDefs As DrataVia.WFWorkflow.Objects.Execucao.Export.ImportParameters, ByVal mappingInfo As ImportMapping, ByRef returnValue As ImportResult)

		Dim OriginalInfo = Processo.GetInfo(importDefs.UpdateProcessId)
		' Ajusta o processInfo com os dados essenciais que não são passados via XML
		With importDefs.ImportedInfo.ProcessInfo
			.Id = OriginalInfo.Id
			.AreaId = importDefs.AreaId
			.Ativo = False
			.Alteracao = Now()
			.Edicao = False
			.UsuAlterador = Settings.CurrentUser.Id

			' ajusta as permissões
			.Gestores = ReplaceAccessList(.Gestores, mappingInfo, String.Format("{0} {1}", MngGlossary.GetText("process"), MngGlossary.GetText("managers")), returnValue)
			If String.IsNullOrWhiteSpace(.Gestores) Then .Gestores = "-1;"
			.GPSSimplificado = ReplaceAccessList(.GPSSimplificado, mappingInfo, String.Format("{0} GPS", MngGlossary.GetText("process")), returnValue)
			.SemDetalhe = ReplaceAccessList(.SemDetalhe, mappingInfo, String.Format("{0} det", MngGlossary.GetText("process")), returnValue)
			.SemGPS = ReplaceAccessList(.SemGPS, mappingInfo, String.Format("{0} noGPS", MngGlossary.GetText("process")), returnValue)
			If String.IsNullOrWhiteSpace(.Descricao) Then .Descricao = String.Empty
			If String.IsNullOrWhiteSpace(.TituloItem) Then .TituloItem = String.Empty
			' ajusta nome e alias
			If Not String.IsNullOrWhiteSpace(importDefs.ProcessName) Then
				.Nome = importDefs.ProcessName
			End If
			' Keeps the existing alias even when the name changes, unlike creation, which derives
			' it from the name.
			.Alias = OriginalInfo.Alias
			.Deleted = False
			.Edicao = False
			.EtaInicial = 0
		End With
		Processo.Update(importDefs.ImportedInfo.ProcessInfo)
		returnValue.ProcessId = importDefs.UpdateProcessId
	End Sub

	''' <summary>
	''' Sets the process start step: first from the mapped start step id, otherwise from a fallback
	''' search among the process's steps.
	''' </summary>
	Private Sub UpdateStartStep(ByRef importDefs As DrataVia.WFWorkflow.Objects.Execucao.Export.ImportParameters, ByVal mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
		Dim processInfo = Processo.GetInfo(returnValue.ProcessId)
		' Translates the package's start step id to the new step id through the Etapa mapping.
		Dim importedStepInfo = EtapaProcesso.GetInfo(mappingInfo.GetMappedValue(TipoMapeamento.Etapa, importDefs.ImportedStartStepId), Nothing)

		' The mapped step is rejected if it is missing, has id 0, or belongs to a different
		' process.
		If importedStepInfo Is Nothing OrElse importedStepInfo.Id = 0 OrElse importedStepInfo.ProcessoId <> returnValue.ProcessId Then
			' Não tem etapa de início . Tenta achar uma para a primeira etapa ou a primeira de processo
			Dim ExistingSteps = EtapaProcesso.List(returnValue.ProcessId, Nothing)
			' Looks for the node whose ModuleGuid matches the fixed GUID, ignoring case.
			Dim newProcessStartNode = (From n In Node.List(returnValue.ProcessId) Where n.ModuleGuid.Equals("36d24f1d-15de-47f8-9300-f85057d28737", StringComparison.InvariantCultureIgnoreCase) Select n).FirstOrDefault()

			If Not newProcessStartNode Is Nothing Then
				importedStepInfo = (From e In ExistingSteps Where e.PartId = newProcessStartNode.Id Select e).FirstOrDefault()
				If importedStepInfo Is Nothing Then
					' If no step is tied to that node, it falls back to a step with Id 1.
					importedStepInfo = (From e In ExistingSteps Where e.Id = 1 Select e).FirstOrDefault
				End If
			End If
			' With no usable step, only an error message is added and the process keeps EtaInicial
			' 0.
			If importedStepInfo Is Nothing Then
				returnValue.AddMessage(ImportResult.MessageType.Error, MngGlossary.GetText("errimpstart"))
				Exit Sub
			End If
		End If
		processInfo.EtaInicial = importedStepInfo.Id
		Processo.Update(processInfo)
		' The updated record is written back into importDefs, together with the resolved step id,
		' so they stay in step with the database.
		importDefs.ImportedInfo.ProcessInfo = processInfo
		importDefs.ImportedStartStepId = importedStepInfo.Id
		returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impstartupd"))
	End Sub


End Module
