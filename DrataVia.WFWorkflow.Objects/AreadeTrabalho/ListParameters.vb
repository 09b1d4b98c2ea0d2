Namespace AreadeTrabalho
Public Class ListParameters
	Public ProcessId As Integer = 0

	''' <summary>
	''' Atividade
	''' </summary>
	Public StepId As Integer = 0

	''' <summary>
	''' Nome do Objeto de listagem
	''' </summary>
	Public ItemName As String

	''' <summary>
	''' Id do item associado
	''' </summary>
	Public ItemId As Integer = 0

	''' <summary>
	''' Data de início
	''' </summary>
	Public StartDate As Date = New Date()

	''' <summary>
	''' Data de final
	''' </summary>
	Public EndDate As Date = New Date()

	''' <summary>
	''' Data Fim da Etapa
	''' </summary>
	Public StepEndDate As Date = New Date()

	''' <summary>
	''' Data do prazo (Início)
	''' </summary>
	Public DueStartDate As Date = New Date()

	''' <summary>
	''' Data do Prazo (Fim)
	''' </summary>
	Public DueEndDate As Date = New Date()

	''' <summary>
	''' Nothing is a third state, separate from True and False.
	''' </summary>
	Public Attached As Nullable(Of Boolean)
	Public SearchText As String
	Public ItemOwner As Integer
	Public ItemParam1 As String
	Public ItemParam2 As String
	Public ItemParam3 As String
	Public ItemParam4 As String
	Public ItemParam5 As String
	Public ItemParam6 As String
	Public ItemParam7 As String
	Public ItemParam8 As String
	Public ItemParam9 As String
	Public ItemParam10 As String
	Public CurrentUser As Integer
	Public AddFinished As Boolean = False
	Public GroupItems As Boolean

	''' <summary>
	''' Tipo de Lista
	''' </summary>
	Public ListType As Constantes.ListType
	''' <summary>
	''' Both start at zero, like the other numeric fields, until a caller sets them.
	''' </summary>
	Public MaximumRows As Integer = 0
	Public StartRowIndex As Integer = 0
	Public ExecuteBatch As Boolean = False
	Public SortFields As List(Of String)
	Public LoadMarkerValues As String
	Public FilterFields As Dictionary(Of String, String)
	Public FilterSubProcess As Boolean
	Public FilterProcessStep As FilterProcessSteps
	Public FiltrarCampo As String
	Public ProcessIds As IEnumerable(Of Integer)
	Public TamanhodaPagina As Integer

End Class
End Namespace
