' Builds the filter objects defined in Filters and returns Nothing instead of an object whenever a
' required argument is missing, empty or only white space, so callers must check the result. A
' second CreateInFilter overload splits a delimited string into the value list. The Filter module
' wraps any IFilter in a FilterItem.
Imports DrataVia.DataMapper.Adapter
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

<Serializable>
Public Module Expressions
	''' <summary>
	''' The comparison callers name here for CreateFilter; it stands for IListFilter.CompareType.
	''' </summary>
	Public Enum CompareType As Short
		''' <summary>
		''' Only Equal is declared, and it takes the same numeric value as
		''' IListFilter.CompareType.Equal.
		''' </summary>
		Equal = IListFilter.CompareType.Equal
	End Enum

	Public Function CreateRangeFilter(PropertyName As String, LowValue As Object, HighValue As Object) As IListRangeFilter
		If String.IsNullOrWhiteSpace(PropertyName) Then
			Return Nothing
		Else
			Return New Filters.RangeFilter(PropertyName, LowValue, HighValue)
		End If
	End Function
	Public Function CreateCompare(PropertyName As String, CompareToPropertyName As String, Type As IListCompareFilter.CompareType) As IListCompareFilter
		' This factory requires both names, while the other factories check only PropertyName.
		If String.IsNullOrWhiteSpace(PropertyName) OrElse String.IsNullOrWhiteSpace(CompareToPropertyName) Then
			Return Nothing
		Else
			Return New Filters.CompareFilter(PropertyName, CompareToPropertyName, Type)
		End If
	End Function
	''' <summary>
	''' IgnoreCase defaults to True when the caller omits it.
	''' </summary>
	Public Function CreateFilter(PropertyName As String, Type As IListFilter.CompareType, Value As Object, Optional IgnoreCase As Boolean = True) As IListFilter
		If String.IsNullOrWhiteSpace(PropertyName) Then
			Return Nothing
		Else
			Return New Filters.ListFilter(PropertyName, Type, IgnoreCase, Value)
		End If
	End Function
	''' <summary>
	''' Values is passed on unchecked, so Nothing or an empty list still yields a filter.
	''' </summary>
	Public Function CreateInFilter(PropertyName As String, Values As ArrayList, Optional NotIn As Boolean = False) As IListInFilter
		If String.IsNullOrWhiteSpace(PropertyName) Then
			Return Nothing
		Else
			Return New Filters.InFilter(PropertyName, Values, NotIn)
		End If
	End Function
	Public Function CreateInFilter(PropertyName As String, ValuesString As String, Optional Delimiter As String = ";", Optional NotIn As Boolean = False) As IListInFilter
		' A blank ValuesString or Delimiter also yields Nothing.
		If String.IsNullOrWhiteSpace(PropertyName) OrElse String.IsNullOrWhiteSpace(ValuesString) OrElse String.IsNullOrWhiteSpace(Delimiter) Then
			Return Nothing
		Else
			Dim sourceList As New ArrayList
			' CChar keeps only the first character of Delimiter, so "||" splits on "|". Empty
			' pieces are kept, so "a;;b" gives "a", "" and "b", all as strings.
			Dim Items = ValuesString.Split(CChar(Delimiter))
			For i = 0 To UBound(Items)
				sourceList.Add(Items(i))
			Next
			Return New Filters.InFilter(PropertyName, sourceList, NotIn)
		End If
	End Function
End Module
Public Module Filter
	''' <summary>
	''' Passes the argument straight to FilterItem with no check for Nothing.
	''' </summary>
	Public Function CreateFilter(Filter As IFilter) As DMPAttributes.FilterItem
		Return New DMPAttributes.FilterItem(Filter)
	End Function
End Module
