' Serializable read model of a workflow item built as a tree. DetailedItem holds the item fields
' plus Historico entries and ProcessDetail children. Each ProcessDetail holds GPS views,
' StepDetail steps and Attachment entries. The collections are typed IEnumerable, so callers can
' assign either lists or lazily evaluated queries.
Imports DrataVia.WFWorkflow.Objects.Listagem

<Serializable()>
Public Class DetailedItem
	Public Property Id As Integer
	''' <summary>
	''' Most members are Overridable so a subclass can change their accessors; Id, Historico and
	''' Processos are not.
	''' </summary>
	Public Overridable Property Nome As String
	Public Overridable Property Status As String
	Public Overridable Property DataInicio As Nullable(Of Date)
	Public Overridable Property DataFim As Nullable(Of Date)
	Public Overridable Property [ReadOnly] As Boolean
	Public Overridable Property UsuOwner As Integer
	Public Overridable Property AreaOrigem As Integer
	Public Overridable Property ItemOrigem As Integer
	Public Overridable Property ProcessoOrigem As Integer
	Public Overridable Property Param1 As String
	Public Overridable Property Param2 As String
	Public Overridable Property Param3 As String
	Public Overridable Property Param4 As String
	Public Overridable Property Param5 As String
	Public Overridable Property Param6 As String
	Public Overridable Property Param7 As String
	Public Overridable Property Param8 As String
	Public Overridable Property Param9 As String
	Public Overridable Property Param10 As String
	Public Property Historico As IEnumerable(Of Historico)
	Public Property Processos As IEnumerable(Of ProcessDetail)
End Class

Public Class ProcessDetail
	Public Property Id As Integer
	Public Property Nome As String
	''' <summary>
	''' SLA values are typed Object, so any shape can be stored and consumers must cast them.
	''' </summary>
	Public Property ItemSLA As Object
	Public Property Gps As IEnumerable(Of ViewModels.GPSView)
	Public Property Etapas As IEnumerable(Of StepDetail)
	Public Property Anexos As IEnumerable(Of Attachment)
End Class

Public Class StepDetail
	Public Property Id As Integer
	Public Property Nome As String
	Public Property StepSLA As Object


End Class

Public Class Attachment
	Private newPropertyValue As String
	Public Property Nome As String

End Class
