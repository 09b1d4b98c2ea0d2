' Stores and reads FormProcessConfig records through DBContext, keyed by activity id, with a
' listing by form id; every read bypasses the cache.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

Namespace Management
	Public Class FormProcessConfig

		''' <summary>
		''' Recupera a FormProcessConfig
		''' </summary>
		Public Shared Function GetInfo(activityId As Integer) As Objects.FormProcessConfig
			' GetInfo and Delete address a configuration by its activity id, which is passed as
			' the record key.
			Return DBContext.GetItem(Of Objects.FormProcessConfig)(activityId, Nothing, Nothing, CacheType.NoCache)
		End Function

		''' <summary>
		''' Remove a FormProcessConfig
		''' </summary>
		Public Shared Sub Delete(activityId As Integer)
			' Converts the activity id to text for the mapper's delete call.
			DBContext.DeleteItem(Of Objects.FormProcessConfig)(CStr(activityId), String.Empty, False)
		End Sub

		''' <summary>
		''' Adiciona um novo item
		''' </summary>
		Public Shared Sub Create(itemInfo As Objects.FormProcessConfig)
			DBContext.AddItem(Of Objects.FormProcessConfig)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Atualiza o item
		''' </summary>
		Public Shared Sub Update(itemInfo As Objects.FormProcessConfig)
			DBContext.UpdateItem(Of Objects.FormProcessConfig)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Lista de elementos
		''' </summary>
		Public Shared Function List(formId As Integer) As IEnumerable(Of Objects.FormProcessConfig)
			' Lists by FormId instead, returning the configuration of every activity that uses the
			' given form.
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, formId, True))
			Return DBContext.ListItems(Of Objects.FormProcessConfig)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
		End Function
	End Class
End Namespace
