' Stores and reads OfflineFormConfig records through DBContext, keyed by activity id, with a
' listing by form id; reads skip the cache.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

Namespace Management
	Public Class OfflineFormConfig

		''' <summary>
		''' Recupera a OfflineFormConfig
		''' </summary>
		Public Shared Function GetInfo(activityId As Integer) As Objects.OfflineFormConfig
			' The activity id is the record key for GetInfo and Delete.
			Return DBContext.GetItem(Of Objects.OfflineFormConfig)(activityId, Nothing, Nothing, CacheType.NoCache)
		End Function

		''' <summary>
		''' Remove a OfflineFormConfig
		''' </summary>
		Public Shared Sub Delete(activityId As Integer)
			' Converts the activity id to text for the mapper's delete call.
			DBContext.DeleteItem(Of Objects.OfflineFormConfig)(CStr(activityId), String.Empty, False)
		End Sub

		''' <summary>
		''' Adiciona um novo item
		''' </summary>
		Public Shared Sub Create(itemInfo As Objects.OfflineFormConfig)
			DBContext.AddItem(Of Objects.OfflineFormConfig)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Atualiza o item
		''' </summary>
		Public Shared Sub Update(itemInfo As Objects.OfflineFormConfig)
			DBContext.UpdateItem(Of Objects.OfflineFormConfig)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Lista de elementos
		''' </summary>
		Public Shared Function List(formId As Integer) As IEnumerable(Of Objects.OfflineFormConfig)
			' Lists every configuration whose FormId matches, which can span several activities.
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, formId, True))
			Return DBContext.ListItems(Of Objects.OfflineFormConfig)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
		End Function
	End Class
End Namespace
