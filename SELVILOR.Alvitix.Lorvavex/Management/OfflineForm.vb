' Manages saved offline form records through DBContext. Create first lists and deletes earlier
' records for the same form and workflow item, then adds the new one, so it depends on List and
' Delete. List builds its filter from whichever optional arguments are nonzero or not blank. All
' reads skip the cache.
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports System.Collections.Generic
Imports DrataVia.DataMapper.DMPAttributes

Namespace Management
	Public Class OfflineForm

		''' <summary>
		''' Recupera a OfflineForm
		''' </summary>
		Public Shared Function GetInfo(Id As Integer) As Objects.OfflineForm
			Return DBContext.GetItem(Of Objects.OfflineForm)(Id, Nothing, Nothing, CacheType.NoCache)
		End Function

		''' <summary>
		''' Remove a OfflineForm
		''' </summary>
		Public Shared Sub Delete(Id As Integer)
			DBContext.DeleteItem(Of Objects.OfflineForm)(CStr(Id), String.Empty, False)
		End Sub

		''' <summary>
		''' Adiciona um novo item
		''' </summary>
		Public Shared Sub Create(itemInfo As Objects.OfflineForm)
			' só pode ter uma forma offline salva de cada item
			Dim forms = List(0, Nothing, itemInfo.FormId, itemInfo.ItemWorkflowId)

			' Deletes each earlier record before adding, keeping one saved copy per form and item.
			' Because List ignores zero arguments, a FormId of 0 with ItemWorkflowId 12 removes
			' every offline form of item 12, and both at zero removes all of them.
			If forms IsNot Nothing Then
				For Each frm In forms
					Delete(frm.Id)
				Next
			End If

			DBContext.AddItem(Of Objects.OfflineForm)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Atualiza o item
		''' </summary>
		Public Shared Sub Update(itemInfo As Objects.OfflineForm)
			DBContext.UpdateItem(Of Objects.OfflineForm)(itemInfo, Nothing)
		End Sub

		''' <summary>
		''' Lista de elementos
		''' </summary>
		Public Shared Function List(Optional userId As Integer = 0, Optional formAlias As String = Nothing, Optional formId As Integer = 0, Optional itemWorkflowId As Integer = 0) As IEnumerable(Of Objects.OfflineForm)

			' Id not equal to 0 is an always-present root condition, so the optional conditions
			' below can be ANDed onto it. With every argument left at its default, the list covers
			' all records.
			Dim filters As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Id", DMPAttributes.Interfaces.IListFilter.CompareType.not_equal, 0, True))

			If userId <> 0 Then
				' Matches the user through the Users(0).UserId path on the record.
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Users(0).UserId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, userId, True)))
			End If

			If Not String.IsNullOrWhiteSpace(formAlias) Then
				' Alias matching here is exact equality, unlike the like match in
				' FormItemWorkflow.
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormAlias", DMPAttributes.Interfaces.IListFilter.CompareType.equal, formAlias, True)))
			End If
			If formId <> 0 Then
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("FormId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, formId, True)))

			End If
			If itemWorkflowId <> 0 Then
				filters.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.equal, itemWorkflowId, True)))

			End If


			Return DBContext.ListItems(Of Objects.OfflineForm)(Nothing, filters, Nothing, 0, 0, Nothing, True, CacheType.NoCache)

		End Function
	End Class
End Namespace
