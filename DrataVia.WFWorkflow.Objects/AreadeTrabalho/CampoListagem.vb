' Describes one configurable column of a listing: field name, title, tooltip, filter and
' visibility flags, display order and notes.
Imports System.ComponentModel.Composition

Namespace AreadeTrabalho
<Serializable()> _
Public Class CampoListagem
	Property NomeCampo As String
	Property TituloCampo As String
	Property Identificador As String
	Property Tooltip As String
	Property PodeFiltrar As Boolean
	Property PodePreFiltrar As Boolean
	Property Opcional As Boolean
	Property Filtrar As Boolean
	Property Mostrar As Boolean
	Property Ordem As Integer
	Property Observacao As String
	''' <summary>
	''' Two entries are equal when their Identificador strings match, and GetHashCode uses the same
	''' key, so hashed collections treat entries with one identifier as one.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		If Me.Identificador = CType(obj, CampoListagem).Identificador Then
			Return True
		Else
			Return False
		End If
	End Function
	Public Overrides Function GetHashCode() As Integer
		Return Me.Identificador.GetHashCode
	End Function
	Property FieldName As String
End Class
End Namespace
