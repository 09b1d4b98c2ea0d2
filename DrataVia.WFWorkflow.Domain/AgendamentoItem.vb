' Reads and writes schedules (AgendamentoItem) through DataMapper.DBContext. List always filters
' by process item and adds optional conditions for subprocess, type, deadline and SLA. When a
' subprocess has no schedules of its own, List falls back to the main item's schedules. Create
' relies on that list to delete the subprocess's existing schedules for the same deadline before
' inserting the new one, so a create replaces rather than adds.
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Public Module AgendamentoItem

  Public Function GetInfo(ByVal ItemId As Integer) As DrataVia.WFWorkflow.Objects.AgendamentoItem
    Return DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.AgendamentoItem)(ItemId)
  End Function


  Public Sub Delete(ByVal ItemId As Integer)
    DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.AgendamentoItem)(ItemId.ToString, [String].Empty)
  End Sub

  Friend Function List(itemProcessoId As Int32, subprocessId As Int32, origemListagem As String, Optional prazoId As Int32 = 0, Optional SLAId As String = "") As IEnumerable(Of DrataVia.WFWorkflow.Objects.AgendamentoItem)
    Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, itemProcessoId))
    ' A zero or negative subprocessId, an empty type, prazoId 0 and a blank SLAId each leave their
    ' condition out.
    If subprocessId > 0 Then
      cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("SubprocessId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, subprocessId)))
    End If
    If Not String.IsNullOrWhiteSpace(origemListagem) Then
      cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("Tipo", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, origemListagem)))
    End If
    If prazoId <> 0 Then
      cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("PrazoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, prazoId)))
    End If
    If Not String.IsNullOrWhiteSpace(SLAId) Then
      cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("SLAId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, SLAId)))
    End If
    Dim retorno As IEnumerable(Of DrataVia.WFWorkflow.Objects.AgendamentoItem) = DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AgendamentoItem)(CreateSortList("Execucao"), cf)
    ' Results are returned as they are when no subprocess was asked for or something matched.
    ' Otherwise the call repeats with -1, which drops the subprocess filter and, being below 1,
    ' cannot recurse again; for example, List(10, 5, "A") with no rows becomes List(10, -1, "A").
    If (subprocessId < 1 OrElse (retorno IsNot Nothing AndAlso retorno.Any())) Then
      Return retorno
    End If

    Return List(itemProcessoId, -1, origemListagem, prazoId, SLAId) 'Caso seja pedido em um subprocesso e não haja agendamento, então retorna o agendamento do principal para ser clonado para o  subprocesso.
  End Function

  Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.AgendamentoItem) As Integer


    Dim lista = List(ItemInfo.ItemProcessoId, ItemInfo.SubprocessId, "", ItemInfo.PrazoId)
    ' A local copy is needed because Visual Basic does not allow a ByRef parameter inside a
    ' lambda.
    Dim info As DrataVia.WFWorkflow.Objects.AgendamentoItem = ItemInfo
    If (lista IsNot Nothing) Then
      ' The Where is needed because List may have fallen back to the main item's rows, which must
      ' not be deleted when a subprocess schedule is created.
      For Each item In lista.Where(Function(a) a.SubprocessId = info.SubprocessId)
        DataMapper.DBContext.DeleteItem(item)
      Next
    End If

    DataMapper.DBContext.AddItem(ItemInfo)
    Return ItemInfo.Id
  End Function

  Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.AgendamentoItem)
    DataMapper.DBContext.UpdateItem(ItemInfo)
  End Sub


End Module
