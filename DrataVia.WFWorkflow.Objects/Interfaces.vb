''' <summary>
''' Groups the workflow's shared contracts as nested types of one class: data shapes for markers,
''' items, process instances, history, subprocesses, work-area rows, attachments and summaries, and
''' behavior contracts that pluggable modules implement. IWFLModule and the batch contract report
''' outcomes through ReturnItem and ReturnItems events, while blind and mobile execution return
''' results directly. IWItemWorkflow and IWItemProcesso reference each other: one holds its process
''' instances and each instance points back to its item. Two small structures carry mobile execution
''' input and its result.
''' </summary>
Public Class Interfaces
	''' <summary>
	''' One flat record joining a marker with its item, process, subprocess and step data, so a
	''' single row carries names, parameters, deadlines, SLA values and their text forms.
	''' </summary>
	Public Interface IWMarker
		Property Id As Integer
		Property ItemWorkflowId As Integer
		Property ItemProcessId As Integer
		Property SubProcessId As Integer
		Property ProcessId As Integer
		Property ExecUserId As Integer
		Property ExecDate As Nullable(Of DateTime)
		Property MarkerName As String
		Property MarkerValue As String
		Property Finished As Boolean
		Property FinishedText As String
		Property ItemStart As Nullable(Of DateTime)
		Property ItemFinish As Nullable(Of DateTime)
		Property ItemName As String
		Property ItemStatus As String
		Property ItemOwner As Integer
		Property ItemOwnerName As String
		Property ItemParam1 As String
		Property ItemParam2 As String
		Property ItemParam3 As String
		Property ItemParam4 As String
		Property ItemParam5 As String
		Property ItemParam6 As String
		Property ItemParam7 As String
		Property ItemParam8 As String
		Property ItemParam9 As String
		Property ItemParam10 As String
		Property ProcessName As String
		Property SubProcessName As String
		Property IsLoopSubProcess As Boolean
		Property ProcessDeadline As Nullable(Of DateTime)
		Property ProcessSLA As Integer
		Property ProcessSLAName As String
		Property ProcessSLAColor As String
		Property ProcessSLAOrder As Integer
		''' <summary>
		''' Durations are nullable Doubles with separate text versions (ProcessTimeText,
		''' StepTimeText); the contract does not tie each pair together.
		''' </summary>
		Property ProcessTime As Nullable(Of Double)
		Property StepId As Integer
		Property StepName As String
		Property StepDeadline As Nullable(Of DateTime)
		Property StepSLA As Integer
		Property StepTime As Nullable(Of Double)
		Property StepEnd As Nullable(Of DateTime)
		Property StepFinished As Boolean
		Property LocationId As Integer
		Property ProcessTimeText As String
		Property StepTimeText As String
		Property StepStart As Nullable(Of DateTime)
		Property StepSLAText As String
		Property StepSLAOrder As Integer
		Property StepFinishedText As String
		Property StepAttachedUserId As Integer
		Property StepAttachedUserName As String
		Property CacheCreationDate As DateTimeOffset
		Property ItemSteps As String
		Property MarkerCount As Integer
	End Interface

	''' <summary>
	''' A narrower record of one marker execution: the same ids as IWMarker plus MarkerId, without
	''' item, step or SLA details.
	''' </summary>
	Public Interface IWMarkerResult
		Property Id As Integer
		Property ItemWorkflowId As Integer
		Property ItemProcessId As Integer
		Property SubProcessId As Integer
		Property ProcessId As Integer
		Property MarkerName As String
		Property MarkerValue As String
		Property MarkerId As Integer
		''' <summary>
		''' ExecDate is a plain Date here but nullable in IWMarker, so copying from a marker into a
		''' result needs a value for the empty case.
		''' </summary>
		Property ExecDate As Date
		Property ExecUserId As Integer
	End Interface

	''' <summary>
	''' Pairs one user id with one item-process id, so associating a user with several instances
	''' takes one record each.
	''' </summary>
	Public Interface IWItemReaders
		Property Id As Integer
		Property UserId As Integer
		Property ItemProcessoId As Integer
	End Interface

	''' <summary>
	''' Item points to the owning workflow item, whose Processos lists its instances, so code that
	''' walks both properties recursively must stop on one side or it loops.
	''' </summary>
	Public Interface IWItemProcesso
		Property Id As Integer
		Property ProcessoId As Integer
		Property CounterId As Integer
		Property Prioridade As Integer
		Property Localidade As Integer
		Property DataInicio As Nullable(Of Date)
		Property StatusColor As String
		Property ListaAcesso As String
		Property Finalizado As Boolean
		Property SLAAtual As Integer
		Property DataLimite As Nullable(Of Date)
		ReadOnly Property IdCrypt As String
		Property DataFim As Nullable(Of Date)
		Property CompartilharAnexos As String
		Property Item As IWItemWorkflow
	End Interface

	''' <summary>
	''' Same item fields as DetailedItem plus the process instances and the read-only IdCrypt, so
	''' mapping between the two is field by field apart from those.
	''' </summary>
	Public Interface IWItemWorkflow
		Property Id As Integer
		Property Processos As IEnumerable(Of IWItemProcesso)
		Property Nome As String
		Property Status As String
		Property DataInicio As Nullable(Of Date)
		Property DataFim As Nullable(Of Date)
		Property [ReadOnly] As Boolean
		Property UsuOwner As Integer
		Property AreaOrigem As Integer
		Property ItemOrigem As Integer
		Property ProcessoOrigem As Integer
		Property Param1 As String
		Property Param2 As String
		Property Param3 As String
		Property Param4 As String
		Property Param5 As String
		Property Param6 As String
		Property Param7 As String
		Property Param8 As String
		Property Param9 As String
		Property Param10 As String
		ReadOnly Property IdCrypt As String
	End Interface

	''' <summary>
	''' Shares the event name with IWFLModule.ReturnItem but takes a single String instead of an
	''' enum and an exit list, so one handler cannot serve both.
	''' </summary>
	Public Interface IWFItemControl
		''' <summary>
		''' Retorno de execução
		''' </summary>
		''' <param name="Retorno">Mensagem de retorno-em Constantes.RetornoAtividade</param>
		Event ReturnItem(ByVal Retorno As String)
	End Interface

	Public Interface IWFItemLoadControl
		Sub LoadComplete()
	End Interface

	Public Interface IWFLImportActivityUpdate
		''' <summary>
		''' activityInfo is ByRef, so the implementation may assign a new Atividade and the caller's
		''' variable then refers to it.
		''' </summary>
		Sub UpdateActivity(ByRef activityInfo As Atividade, mappingInfo As Abstractions.ImportMapping, configName As String, configValue As String)
	End Interface

	Public Interface IActivityImport
		''' <summary>
		''' Import receives both the activity id stored with the exported files and the id the
		''' activity has now, letting an implementation relate the two; both calls report success as
		''' a Boolean and work from zipDirectoryPath.
		''' </summary>
		Function ImportFiles(processInfo As Processo, oldActivityId As Integer, newActivityId As Integer, zipDirectoryPath As String) As Boolean
		Function ExportFiles(processInfo As Processo, activityId As Integer, zipDirectoryPath As String) As Boolean

	End Interface

	''' <summary>
	''' Both calls take the same MobileExecInfo; GetDefinition returns an untyped Object, while
	''' Process returns a ModuleExecResult.
	''' </summary>
	Public Interface IWFLMobile
		Function GetDefinition(execInfo As MobileExecInfo) As Object
		Function Process(execInfo As MobileExecInfo) As ModuleExecResult
	End Interface

	''' <summary>
	''' Configuration, related items and deletion are keyed by activity id, and execution starts
	''' with Initialize, whose outcome arrives through ReturnItem as a status and the exit activity
	''' ids. A VB event raised with no handler attached is lost, so callers attach to ReturnItem
	''' before calling Initialize if the module may raise it during that call.
	''' </summary>
	Public Interface IWFLModule
		ReadOnly Property IsInteractive As Boolean
		ReadOnly Property ModuleGuid As String

		Function RecuperaConfig(ByVal atividadeId As Integer) As String

		Function RelatedItems(ByVal atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo)

		Sub GravaConfig(ByVal importIdentifier As String, processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, updateValue As Boolean)

		Function DeleteItem(ByVal AtividadeId As Integer) As Boolean

		''' <param name="Item">Item da Execução (ItemWorkflow)</param>
		''' <param name="ParamId">Atividade</param>
		Sub Initialize(ByVal Item As Objects.Execucao.ItemParametro, ParamId As Integer)

		''' <param name="Retorno">Status de retorno-em Constantes.RetornoAtividade</param>
		''' <param name="Saidas">Lista da IDs das atividades de saída</param>
		Event ReturnItem(ByVal Retorno As Constantes.RetornoAtividade, ByVal Saidas As List(Of Integer))
	End Interface
	''' <summary>
	''' Two-step execution: PrepareExec takes the item parameters ByRef, so it can replace them, and
	''' returns a String. ExecMethod is later called with activity, step item, process instance and
	''' user ids plus a String of parameters, and returns nothing.
	''' </summary>
	Public Interface IWFLDueExec
		'INICIO PREPARO DA EXECUÇÃO
		'Exibe controle de interface para parametrizar a execução
		'-Retorna uma string, que deve ser um arquivo ASCX com um controle de interface(herdar de IWItemControl)

		Function PrepareExec(ByRef itemParams As Objects.Execucao.ItemParametro) As String

		'-Roda rotina de finalziação do item, incluindo a execução do item.

		Sub ExecMethod(atividadeId As Integer, etapaItemId As Integer, itemProcessoId As Integer, userId As Integer, executeParams As String)

	End Interface

	''' <summary>
	''' ExecMethod returns the RetornoAtividade directly and takes its parameters ByRef, so it can
	''' both report a status and replace the parameter object.
	''' </summary>
	Public Interface IWFLBlindExec
		'Roda rotina de finalziação do item, incluindo a execução do item.
		Function ExecMethod(ByRef ExecParams As Objects.Execucao.ExecParametros) As Constantes.RetornoAtividade
		''' <summary>
		''' Runs from an activity id alone, with no item or parameters supplied, and reports success
		''' as a Boolean.
		''' </summary>
		Function BlindExecute(ByVal AtividadeId As Integer) As Boolean
	End Interface

	''' <summary>
	''' ProcessItems returns nothing, so outcomes come back through the ReturnItems event and
	''' through the items passed in.
	''' </summary>
	Public Interface IWFLLote
		Event ReturnItems(Retorno As List(Of Objects.Processamento.RetornoLote))

		''' <param name="Itens">
		'''   Lista de Item de Execução de workflow.<br></br> O status de cada item é avaliado após a execução, portanto os itens de saída devem ser setados na propriedade "itemId" dos
		'''   itens da lista de parâmetros. <br></br>Exemplo:Item1 assume como valor da propriedade "itemId" a Id do workflow que deve ser executado após o Item1.<br></br>O identificador da execução,
		'''   em uma futura exceção, é o "itemWorkflowId" de cada item da lista (exc: Item1 referenciando o item de piccid = ABC1234, onde ABC1234 representa o Id do item workflow que está sendo
		'''   processado)
		''' </param>
		Sub ProcessItems(Itens As List(Of Objects.Execucao.ItemParametro))

	End Interface

	Public Interface IWFLDocumentation
		Function GetDescription(itemId As Integer) As String
		Function GetComments(itemId As Integer) As String
		Function GetExternalDependencies(itemId As Integer) As List(Of String)
		Function GetInternalDependencies(itemId As Integer) As List(Of String)

	End Interface

	''' <summary>
	''' AcaoId is paired with TipoAcao, a Constantes.ComponenteProcesso value, and LogLevel uses
	''' Constantes.HistoryLogLevel; Gravacao may be empty.
	''' </summary>
	Public Interface IWHistorico
		Property Id As Integer
		Property ProcessoId As Integer

		Property UsrExecutor As Integer
		Property EtapaId As Integer
		Property EtapaItemId As Integer

		Property Status As String
		Property Gravacao As Nullable(Of Date)

		Property Descricao As String
		Property AcaoId As Integer
		Property TipoAcao As Constantes.ComponenteProcesso
		Property EventoId As Integer
		Property Ativo As Boolean
		Property SubProcessId As Integer
		Property LogLevel As Constantes.HistoryLogLevel

	End Interface
	''' <summary>
	''' ParentSubprocessId links a subprocess to its parent. GetTitle is a method alongside the
	''' Title property, so an implementation may compute the title instead of returning the stored
	''' value.
	''' </summary>
	Public Interface IWSubprocess
		Property Id As Integer
		Property ItemProcessId As Integer
		Property ParentSubprocessId As Integer
		Property ActivityId As Integer
		Property Identifier As String
		Property Title As String
		Property ItemName As String
		Property ItemStatus As String
		Property ItemColor As String
		Property Param1 As String
		Property Param2 As String
		Property Param3 As String
		Property Param4 As String
		Property Param5 As String
		Property Param6 As String
		Property Param7 As String
		Property Param8 As String
		Property Param9 As String
		Property Param10 As String
		Property IsLoopItem As Boolean
		Property Scope As String
		Function GetTitle() As String


	End Interface
	''' <summary>
	''' Work-area row mixing step, item, process, SLA and subprocess data. EtapaItemId is a String
	''' while the other ids are Integers. ListType, ItemId and the SubProcess item values have no
	''' setters, so implementations derive them.
	''' </summary>
	Public Interface IWWorkAreaList
		Property EtapaItemId As String
		Property UserPriority As Integer
		Property EtapaId As Integer
		Property NomeEtapa As String
		Property ItemColor As String
		Property StartDate As Date
		Property StepStart As Date?
		Property ItemProcessoId As Integer

		Property [ReadOnly] As Boolean
		Property NomeItem As String
		Property ItemStatus As String
		Property ItemWorkflowId As Integer
		Property CounterId As Integer
		Property NomeProcesso As String
		Property IdProcesso As Integer
		Property UseCounter As Boolean
		Property PrioridadeInt As Integer
		Property GeradorId As Integer
		Property ResponsavelId As Integer
		Property UserId As Integer
		Property ItemOrigem As Integer
		Property GestoresProcesso As String
		Property GestoresEtapa As String

		Property Param1 As String
		Property Param2 As String
		Property Param3 As String
		Property Param4 As String
		Property Param5 As String
		Property Param6 As String
		Property Param7 As String
		Property Param8 As String
		Property Param9 As String
		Property Param10 As String

		Property SLAIdEtapa As Integer
		Property DeadlineEtapa As Date?
		Property SLAIdProcesso As Integer
		Property DeadlineProcesso As Date?
		Property Finalizado As Boolean

		ReadOnly Property ListType As Constantes.ListType
		ReadOnly Property ItemId As Integer
		Property SubProcessId As Integer
		Property MacroEtapa As String


		Property SubProcessTitle As String
		Property ListaAcesso As String

		ReadOnly Property SubProcessItemName As String
		ReadOnly Property SubProcessItemStatus As String
		ReadOnly Property SubProcessParam1 As String
		ReadOnly Property SubProcessParam2 As String
		ReadOnly Property SubProcessParam3 As String
		ReadOnly Property SubProcessParam4 As String
		ReadOnly Property SubProcessParam5 As String
		ReadOnly Property SubProcessParam6 As String
		ReadOnly Property SubProcessParam7 As String
		ReadOnly Property SubProcessParam8 As String
		ReadOnly Property SubProcessParam9 As String
		ReadOnly Property SubProcessParam10 As String
	End Interface

	''' <summary>
	''' The attachment type appears both as Constantes.TipoAnexo and as a raw Integer; the contract
	''' does not link the two, so each implementation decides how they stay in step.
	''' </summary>
	Public Interface IWAnexo

		Property Id As Integer
		Property ProcessoId As Integer
		Property TipoAnexo As Constantes.TipoAnexo
		Property TipoAnexoInt As Integer
		Property AtividadeId As Integer
		Property Nome As String
		Property Descricao As String
		Property NomeArquivo As String
		Property UserId As Integer
		Property ListaAcesso As String
		Property Inclusao As Nullable(Of Date)
		Property Content As String
		Property Ativo As Boolean
		Property AliasAtiv As String
		Property Modulo As String
		Property ItemWorkflowId As Integer
		Property SubProcessId As Integer
		Property Oculto As Boolean
		Property EtapaId As Integer
	End Interface

	''' <summary>
	''' Item de contexto que o editor de regras oferece para inserção.
	''' </summary>
	Public Interface IContextInformation
		Property Value As String
		Property RuleText As String
		Property DropDownText As String
		Property ItemType As String
		Property ImageURL As String
		Property ModuleName As String
	End Interface

	Public Interface IWMessage
		ReadOnly Property MessageConfigurationControl() As String
		ReadOnly Property MessagePresentationControl() As String
	End Interface

	Public Interface IWResumos
		Property EtapaId As Integer
		Property NomeEtapa As String
		Property ItemCount As Integer
		Property NomeProcesso() As String
		Property ProcessoId() As Integer
		Property UserId() As Integer

		'Pode ser Implementado
		ReadOnly Property Origem As String
	End Interface

	''' <summary>
	''' As a structure it is copied on assignment, but ExecData is a JObject reference, so copies
	''' share and can change the same JSON data.
	''' </summary>
	Public Structure MobileExecInfo
		Public ItemWorkflowId As Integer
		Public StepItemId As Integer
		Public ActivityId As Integer
		Public ExecIdentifier As String

		Public ExecData As Newtonsoft.Json.Linq.JObject
	End Structure

	''' <summary>
	''' A default ModuleExecResult has Success False and ActivityExits Nothing, so readers must
	''' allow for a missing exit list.
	''' </summary>
	Public Structure ModuleExecResult
		Public Success As Boolean
		Public ActivityExits As IEnumerable(Of Integer)
	End Structure
End Class
