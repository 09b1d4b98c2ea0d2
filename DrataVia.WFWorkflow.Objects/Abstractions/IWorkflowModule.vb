Imports DrataVia.WFWorkflow.Objects.Abstractions.Enums
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Abstractions

    Public Interface IExecutionContext
        ReadOnly Property Request As IWItemWorkflow
        ReadOnly Property RequestFlow As IWItemProcesso
        ReadOnly Property RequestSequence As IWSubprocess
        ReadOnly Property RequestSequenceId As Integer
        ReadOnly Property StepExecution As IStepExecution
        ReadOnly Property Activity As IActivity
        ReadOnly Property User As DrataVia.Objects.Interfaces.IUserInfo
    End Interface

    ''' <summary>
    ''' Attachments and exits are each managed through Clear, Save or Add, and Remove methods on the
    ''' activity itself.
    ''' </summary>
    Public Interface IActivity
        Property Id As Integer
        Property Identifier As String
        Property Title As String
        Property FlowId As Integer
        Property ComponentIdentifier As String
        Property ComponentConfiguration As String

        ReadOnly Property Dependencies As IEnumerable(Of String)

        Sub ClearAttachments()
        ReadOnly Property Attachments As IEnumerable(Of IActivityAttachmentDef)
        Sub SaveFileAttachmentDef(title As String, [alias] As String)
        ''' <summary>
        ''' The three SaveDataAttachmentDef overloads describe fields by one name and type, by a
        ''' .NET Type, or by a SchemaProperty list.
        ''' </summary>
        Sub SaveDataAttachmentDef(title As String, [alias] As String, fieldTitle As String, fieldName As String, fieldType As DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType)
        Sub SaveDataAttachmentDef(title As String, [alias] As String, attachmentType As Type)
        Sub SaveDataAttachmentDef(title As String, [alias] As String, fields As IEnumerable(Of DrataVia.WFWorkflow.Objects.Schema.SchemaProperty))
        ''' <summary>
        ''' Removal takes only the alias, so the alias is the handle for one attachment definition.
        ''' </summary>
        Sub RemoveAttachmentDef([alias] As String)

        Sub ClearExits()
        ReadOnly Property Exits As IEnumerable(Of IActivityExit)
        Sub AddExit(title As String, tooltip As String)
        ''' <summary>
        ''' Removal takes only the title, so the title is the only handle this interface gives for
        ''' one exit.
        ''' </summary>
        Sub RemoveExit(title As String)
    End Interface

    Public Interface IActivityStepExecution
        Property ActivityId As Integer
        Property StepExecution As IStepExecution
    End Interface

    Public Interface IActivityAttachmentDef
        Property Id As Integer
        Property Identifier As String
        Property FlowId As Integer
        Property Title As String
        Property [Alias] As String
        Property IsExternalFile As Boolean
        Property Properties As IEnumerable(Of DrataVia.WFWorkflow.Objects.Schema.SchemaProperty)
    End Interface

    Public Interface IActivityExit
        Property Id As Integer
        Property Identifier As String
        Property ActivityId As Integer
        Property Title As String
        Property Tooltip As String
    End Interface

    Public Interface IWorkflowModule
        'Função utilizada para ordenação dos modulos no designer
        ReadOnly Property Order As Integer

        'Identificador unico para o modulo que foi utilizado
        ReadOnly Property Identifier() As String

        'Titulo para o modulo sera apresentado ao usuario
        ReadOnly Property Title() As String

        'Icone que será exibido para o módulo no designer
        ReadOnly Property Icon() As String

        'Categoria do modulo
        ReadOnly Property Category() As String
        'Ordem da categoria
        ReadOnly Property CategoryOrder() As Integer

        'Opcional, descrição de modulo
        ReadOnly Property Description() As String

        'Tipo de ramificação que o modulo gera na execução
        ReadOnly Property OutputType() As OutputTypes

        'Verifica se suporta Link de entrada normal
        ReadOnly Property HasInboundConnection() As Boolean

        'Indica que o modulo está ativado (visivel) ou não
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property DesignEnabled() As Boolean

        'Caso tenha configuração indica a URL do módulo de configuração
        ReadOnly Property ConfigURL() As String

        'Caminho para o Modulo Visual do elemento
        ReadOnly Property ModuleControl() As String

        'Informa se o módulo acaso não finalize a execução , ficará em estado de agendado, 
        'necessitando geração de scheduler na execução
        ReadOnly Property ScheduleEnabled() As Boolean

        'Nível de apresentação do item junto ao timeline
        ReadOnly Property Level As TimelineLevels

        Sub Delete(activity As IActivity)
        ''' <summary>
        ''' Returns activity ids only; GetRelatedItems returns RelatedItemsInfo entries instead.
        ''' </summary>
        Function GetRelatedActivities(activity As IActivity) As IEnumerable(Of Integer)
        Function GetRelatedItems(activity As IActivity) As IEnumerable(Of RelatedItemsInfo)

        ''' <summary>
        ''' ByRef lets the module replace the caller's activity reference, not only change its
        ''' members. ImportFiles can do the same, while ExportFiles takes the activity by value and
        ''' cannot.
        ''' </summary>
        Sub UpdateConfiguration(ByRef activity As IActivity, ItemMapping As ImportMapping)

        Sub ExportFiles(activity As IActivity, filesPath As String)
        Sub ImportFiles(ByRef activity As IActivity, filesPath As String)

        'Executa a atividade gerando um retorno com status de atividade finalizada ou aguardando entrada do usuário, o item 
        'ExitId informa o link que será continuado (caso o módulo possua multiplos links ), com em caso de dados 
        'a ser completado , pode passar na variavel StepPlaceHolder qual propriedade esta aguardando, este processo 
        'muda o modo de como é apresentado
        Function Execute(context As IExecutionContext) As IModuleExecutionResult
    End Interface

    ''' <summary>
    ''' Only Status is on this base type. The extra data for each outcome lives on the derived
    ''' interfaces, so callers must cast to reach it.
    ''' </summary>
    Public Interface IModuleExecutionResult
        ReadOnly Property Status As ModuleReturnStatus
    End Interface

    Public Interface IModuleExecutionCompleted : Inherits IModuleExecutionResult
        ''' <summary>
        ''' These are sequences, so one completion can name several exits and several chained
        ''' activities.
        ''' </summary>
        Property ExitIds As IEnumerable(Of Integer)
        Property ChainedActivityIds As IEnumerable(Of Integer)
        Property Messages As IEnumerable(Of String)
        Property HistoryMessage As String
    End Interface

    Public Interface IModuleInteractionResult : Inherits IModuleExecutionResult
        ''' <summary>
        ''' Typed as Object, so this interface fixes no shape and the receiver must know the
        ''' concrete type.
        ''' </summary>
        ReadOnly Property InteractionConfig As Object
    End Interface
    Public Interface IModuleStartStepExecution : Inherits IModuleExecutionResult
        ''' <summary>
        ''' Each entry pairs an activity id with a step execution.
        ''' </summary>
        ReadOnly Property ExecutionItems As IEnumerable(Of IActivityStepExecution)
    End Interface
    ''' <summary>
    ''' Has the same single member as IModuleRequestClose, so only the interface type tells the two
    ''' apart.
    ''' </summary>
    Public Interface IModuleExecutionStop : Inherits IModuleExecutionResult
        ReadOnly Property HistoryMessage As String
    End Interface
    Public Interface IModuleRequestClose : Inherits IModuleExecutionResult
        ReadOnly Property HistoryMessage As String
    End Interface

    Public Interface IModuleExecutionError : Inherits IModuleExecutionResult
        ReadOnly Property ExecException As Exception
    End Interface

    ''' <summary>
    ''' Status is read-only here while the other members are writable, so status cannot be changed
    ''' through this interface.
    ''' </summary>
    Public Interface IStepExecution
        Property Id As Integer
        Property Identifier As String
        Property Creation As Date
        Property Creator As Integer
        Property RequestId As Integer
        Property FlowId As Integer
        Property StepId As Integer
        Property RequestSequenceId As Integer
        Property SequenceId As Integer
        Property AttachedUserId As Integer
        Property IsUserFlagged As Boolean
        Property IsStartStep As Boolean
        ''' <summary>
        ''' Assignees as text and AssigneeIds as a list are separate properties. Nothing in this
        ''' interface keeps them in agreement.
        ''' </summary>
        Property Assignees As String

        Property AssigneeIds As IEnumerable(Of Integer)

        ReadOnly Property Status As ExecutionStatus
    End Interface

End Namespace
