' Provides create, read, update, delete and filtered listing of W.ItemExclusao records, passing
' each call straight to DBContext. The module keeps no state of its own, and List builds a filter
' tree for DBContext.ListItems to evaluate.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports W = DrataVia.WFWorkflow.Objects

Namespace Global.DrataVia.WFWorkflow.Domain

    Public Module ItemExclusao

        Public Function GetInfo(itemId As Integer) As W.ItemExclusao
            Dim x = DBContext.GetItem(Of W.ItemExclusao)(itemId)

            Return x
        End Function

        Public Sub Delete(itemId As Integer)
            ' DeleteItem is given the id as a string, so the integer is converted first.
            DBContext.DeleteItem(Of W.ItemExclusao)(itemId.ToString)
        End Sub

        Public Function Create(ByRef ItemInfo As W.ItemExclusao) As Integer
            DBContext.AddItem(Of W.ItemExclusao)(ItemInfo)
            ' The value returned is whatever Id ItemInfo holds once AddItem has returned.
            Return ItemInfo.Id
        End Function

        Public Sub Update(ItemInfo As W.ItemExclusao)
            DBContext.UpdateItem(Of W.ItemExclusao)(ItemInfo)

        End Sub

        Public Function List(itemProcessoId As Integer, etapaId As Integer, subProcessId As Integer) As IEnumerable(Of W.ItemExclusao)
            Dim f = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", IListFilter.CompareType.EqualTo, itemProcessoId))
            f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaId", IListFilter.CompareType.EqualTo, etapaId)))
            ' Only a positive subProcessId adds a third condition, so for example 0 or -1 lists
            ' matching items of every sub-process.
            If subProcessId > 0 Then
                f.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", IListFilter.CompareType.EqualTo, subProcessId)))
            End If
            Return DBContext.ListItems(Of W.ItemExclusao)(Nothing, f)
        End Function
    End Module

End Namespace
