' Carries the data and state of a process import. PrepareReturn reports a preparation outcome with
' related items, roles and users. ImportData groups the imported process definition by component
' kind. ImportExecution records one import operation for one component. ImportParameters bundles
' the target process, the imported data, the execution list and a running message summary whose
' error entries mark the whole run as failed.
Imports DrataVia.Objects.Servicos.Model
Imports DrataVia.Objects.WorkFlow.Cognition
Imports DrataVia.WFWorkflow.Objects.Execucao.Export

Namespace Execucao.Export
	<Serializable()> _
	Public Class PrepareReturn
		''' <summary>
		''' A preparation starts as OK with an empty name and identifier and empty lists, so callers
		''' can add related items, roles and users without null checks.
		''' </summary>
		Public Result As PrepareResult = PrepareResult.OK
		Public Name As String = String.Empty
		Public Identifier As String = String.Empty
		Public RelatedItems As New List(Of RelatedItemsInfo)
		Public Roles As New List(Of DrataVia.Objects.Interfaces.IRole)
		Public Users As New List(Of DrataVia.Objects.Interfaces.IUserInfo)
	End Class
	<Serializable()> _
	Public Class GPSViewInfo
		Public Property Identifier As String
		Public Property Name As String
		Public Property Access As String
		Public Property Provider As String
		Public Property Priority As Integer
		Public Property Config As String
	End Class
	<Serializable()> _
	Public Class ImportData
		Public Property ProcessInfo As Processo
		Public Property ImpNodes As IEnumerable(Of Node)
		Public Property ImpLinks As IEnumerable(Of Atalho)
		Public Property ImpActivities As IEnumerable(Of Atividade)
		Public Property ImpModuleConfigs As IEnumerable(Of ModuleConfig)
		Public Property ImpObservers As IEnumerable(Of Observador)
		Public Property ImpSteps As IEnumerable(Of EtapaProcesso)
		Public Property ImpEmails As IEnumerable(Of Email)
		Public Property ImpEntryPoints As IEnumerable(Of PontoEntrada)
		Public Property ImpDependencies As IEnumerable(Of ProcessoDependencias)
		Public Property ImpEvents As IEnumerable(Of Evento)
		Public Property ImpCondensers As IEnumerable(Of EtapaCondensador)
		Public Property ImpMarkers As IEnumerable(Of Marker)
		Public Property ImpGPS As IEnumerable(Of GPSViewInfo)
		Public Property ExecutionInfo As IEnumerable(Of ImportExecution)
	End Class
	<Serializable()> _
	Public Class ImportExecution
		Public Property Type As ImportComponent
		Public Property Operation As OperationType
		Public Property Source As SourceType
		Public Property Id As Integer
		Public Property OrphansCount As Integer
		Public Property Identifier As String
		Public Property Name As String
		Public Property Executed As Boolean
		Public Property MappedId As Integer
		Public Property ExportedNodeId As Integer
		Public Property RelatedId As Integer
		''' <summary>
		''' Nós de origem e de destino de um evento ou ligação, usados para casar eventos na
		''' atualização de um processo (Domain.Import.UpdateEvents).
		''' </summary>
		Public Property FlowNodesSourceId As Integer
		Public Property FlowNodesTargetId As Integer
		Public ReadOnly Property UniqueIdentifier As String
			Get
				' Composite key built from Id, Identifier and the numeric values of Type and
				' Source; for example, Id 12, Identifier "abc", Type 3 and Source 1 give
				' "12.abc.3.1". Name, Operation, Executed and the mapping fields play no part.
				Return $"{Me.Id}.{Me.Identifier}.{CInt(Me.Type)}.{CInt(Me.Source)}"
			End Get
		End Property
		''' <summary>
		''' Equality and hashing both rest on UniqueIdentifier, so two entries for the same
		''' component and source compare equal even when their Operation, Executed or MappedId
		''' differ.
		''' </summary>
		Public Overrides Function Equals(obj As Object) As Boolean
			Dim casteditem As ImportExecution = TryCast(obj, ImportExecution)
			If casteditem Is Nothing Then Return False
			If casteditem.UniqueIdentifier = Me.UniqueIdentifier Then Return True
			Return False
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return Me.UniqueIdentifier.GetHashCode
		End Function

	End Class
	<Serializable()> _
	Public Class ImportParameters
		Public Property ProcessName As String
		Public Property AreaId As Integer
		Public Property UpdateProcessId As Integer
		Public Property ImportedInfo As ImportData
		Public Property RelatedMapping As IEnumerable(Of RelatedItemsInfo)
		Public Property ExecutionData As IEnumerable(Of ImportExecution)
		Public Property FileName As String
		Public Property TempImportFolder As String
		Public Property BackupFileName As String
		Public Property ActionSummary As List(Of ImportResult.ImportMessage)
		Public Property HasExecutionError As Boolean
		Public Property ImportedStartStepId As Integer
		Public ReadOnly Property ProcessId As Integer
			Get
				' A positive UpdateProcessId means an existing process is being updated, and it
				' takes precedence. For example, with 0 the id comes from
				' ImportedInfo.ProcessInfo, which must then be set.
				If Me.UpdateProcessId > 0 Then
					Return Me.UpdateProcessId
				Else
					Return Me.ImportedInfo.ProcessInfo.Id
				End If
			End Get
		End Property

		''' <summary>
		''' Appends a message to ActionSummary and creates the list on first use. Any Error message
		''' sets HasExecutionError, and later messages never clear it.
		''' </summary>
		Public Sub AddSummary(type As ImportResult.MessageType, content As String)
			If type = ImportResult.MessageType.Error Then
				Me.HasExecutionError = True
			End If
			If Me.ActionSummary Is Nothing Then Me.ActionSummary = New List(Of ImportResult.ImportMessage)
			Me.ActionSummary.Add(New ImportResult.ImportMessage With {.Type = type, .Message = content})
		End Sub
	End Class

End Namespace
