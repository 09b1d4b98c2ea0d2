' Adds, deletes and lists OfflineFormUser records through DBContext, with listing filtered by
' offline form and user; there is no read by id or update here.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

Namespace Management
	Public Class OfflineFormUser

		''' <summary>
		''' Remove a OfflineFormUser
		''' </summary>
		Public Shared Sub Delete(Id As Integer)
			DBContext.DeleteItem(Of Objects.OfflineFormUser)(CStr(Id), String.Empty, False)
		End Sub

		''' <summary>
		''' Adiciona um novo item
		''' </summary>
		Public Shared Sub Create(itemInfo As Objects.OfflineFormUser)
			DBContext.AddItem(Of Objects.OfflineFormUser)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Lista de elementos
		''' </summary>
		Public Shared Function List(Optional formId As Integer = 0, Optional userId As Integer = 0) As IEnumerable(Of Objects.OfflineFormUser)
			' Starts with no filter and adds conditions only for nonzero arguments. The formId
			' parameter is matched against OfflineFormId.
			Dim filters As FilterItem = Nothing
			If formId <> 0 Then
				filters = Filter.CreateFilter(Expressions.CreateFilter("OfflineFormId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, formId, True))
			End If

			If userId <> 0 Then
				' The first argument that is set creates the root filter, and a second one is
				' ANDed onto it. For example, formId 5 and userId 8 give OfflineFormId = 5 AND
				' UserId = 8, while both at zero pass Nothing to ListItems.
				If filters Is Nothing Then
					filters = Filter.CreateFilter(Expressions.CreateFilter("UserId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, userId, True))
				Else
					filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, userId, True)))
				End If
			End If

			Return DBContext.ListItems(Of Objects.OfflineFormUser)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)
		End Function
	End Class
End Namespace
