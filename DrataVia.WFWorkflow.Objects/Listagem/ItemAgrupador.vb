' Grouping tile holding a category, display name, id, count and color. Categoria and Field return
' the same Category value under other names.
Namespace Listagem
<Serializable()>
Public Class ItemAgrupador

	Public Property Category As String
	Public Property Nome As String
	Public Property Id As String
	Public Property Total As Integer
	Public Property Color As String
	' Outros nomes lidos pelos painéis (Analytics, área de trabalho) para a categoria.
	Public ReadOnly Property Categoria As String
		Get
			Return Category
		End Get
	End Property
	Public ReadOnly Property Field As String
		Get
			Return Category
		End Get
	End Property
	Sub New(ByVal catTile As String, ByVal nomeItem As String, ByVal idItem As String, ByVal totalItem As Integer, ByVal corItem As String)
		Category = catTile
		Nome = nomeItem
		Id = idItem
		Total = totalItem
		Color = corItem
	End Sub
	''' <summary>
	''' Two items are equal when Category and Id match; Nome, Total and Color are ignored.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		Return CType(obj, ItemAgrupador).Category = Category AndAlso CType(obj, ItemAgrupador).Id = Id
	End Function
	Public Overrides Function GetHashCode() As Integer
		' Only Category reaches the formatted string, so items that differ only by Id share a hash
		' and Equals tells them apart.
		Dim hashCode = String.Format("{0}_1", Category, Id)
		Return hashCode.GetHashCode
	End Function

End Class

End Namespace
