' Wraps the data mapper's DBContext for FormItemWorkflow records. It reads single records by id,
' by form GUID, or by workflow item with an optional form key and alias, and it also creates,
' updates, deletes and lists records by workflow item. Every read passes CacheType.NoCache, so
' each call queries the store and sees writes made just before. Filters start from one required
' condition and add AND conditions only for parameters that are set.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

Namespace Management
	Public Class FormItemWorkflow

		''' <summary>
		''' Recupera a FormItemWorkflow
		''' </summary>
		Public Shared Function GetInfo(id As Integer) As Objects.FormItemWorkflow
			Return DBContext.GetItem(Of Objects.FormItemWorkflow)(id, Nothing, Nothing, CacheType.NoCache)
		End Function

		''' <summary>
		''' Returns the record only when exactly one row has this FormGuid. Zero or several matches
		''' both give Nothing, so a duplicated GUID looks the same as a missing one.
		''' </summary>
		Public Shared Function GetInfo(FormGuid As String) As Objects.FormItemWorkflow
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormGuid", DMPAttributes.Interfaces.IListFilter.CompareType.equal, FormGuid, True))
			Dim lista As IEnumerable(Of Objects.FormItemWorkflow) = DBContext.ListItems(Of Objects.FormItemWorkflow)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
			If lista IsNot Nothing AndAlso lista.Count = 1 Then
				Return lista.FirstOrDefault
			End If
			Return Nothing
		End Function


		''' <summary>
		''' ItemWorkflowId is always filtered. FormPkId joins the filter only when it is above zero,
		''' and FormAlias only when it is not blank. The alias uses a like comparison rather than
		''' equality.
		''' </summary>
		Public Shared Function GetInfo(ItemWorkflowId As Integer, FormPkId As Integer, FormAlias As String) As Objects.FormItemWorkflow

			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, ItemWorkflowId, True))

			If FormPkId > 0 Then
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormPkId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, FormPkId, True)))
			End If

			If Not String.IsNullOrWhiteSpace(FormAlias) Then
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormAlias", DMPAttributes.Interfaces.IListFilter.CompareType.like, FormAlias, True)))
			End If

			Dim lista As IEnumerable(Of Objects.FormItemWorkflow) = DBContext.ListItems(Of Objects.FormItemWorkflow)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
			' As in the GUID lookup, only a single match is returned. For example, item 12 with no
			' key and no alias matches every form of that item, so two forms give Nothing.
			If lista IsNot Nothing AndAlso lista.Count = 1 Then
				Return lista.FirstOrDefault
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Remove a FormItemWorkflow
		''' </summary>
		Public Shared Sub Delete(id As Integer)
			' The id is converted to text for the mapper's delete call.
			DBContext.DeleteItem(Of Objects.FormItemWorkflow)(CStr(id), String.Empty, False)
		End Sub

		''' <summary>
		''' Adiciona um novo item
		''' </summary>
		Public Shared Sub Create(itemInfo As Objects.FormItemWorkflow)
			DBContext.AddItem(Of Objects.FormItemWorkflow)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Atualiza o item
		''' </summary>
		Public Shared Sub Update(itemInfo As Objects.FormItemWorkflow)
			DBContext.UpdateItem(Of Objects.FormItemWorkflow)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Lista de elementos
		''' </summary>
		Public Shared Function List(ItemWorkflowId As Integer) As IEnumerable(Of Objects.FormItemWorkflow)
			' Returns every form record of the item, with no single-match check.
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, ItemWorkflowId, True))
			Return DBContext.ListItems(Of Objects.FormItemWorkflow)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
		End Function

		''' <summary>
		''' Works like the single-argument List, narrowed by a like match on FormAlias when the
		''' alias is not blank. A blank alias lists every form of the item.
		''' </summary>
		Public Shared Function List(ItemWorkflowId As Integer, FormAlias As String) As IEnumerable(Of Objects.FormItemWorkflow)
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, ItemWorkflowId, True))

			If Not String.IsNullOrWhiteSpace(FormAlias) Then
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormAlias", DMPAttributes.Interfaces.IListFilter.CompareType.like, FormAlias, True)))
			End If

			Return DBContext.ListItems(Of Objects.FormItemWorkflow)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
		End Function
	End Class
End Namespace
