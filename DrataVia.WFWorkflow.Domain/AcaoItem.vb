' Provides data access for scheduled actions (AcaoItem). Single lookups, filtered lists, create,
' update and delete go through DataMapper.DBContext, while the queue helpers call stored
' procedures through DataAccess.DAContext. Filtered lists build a FilterItem from the first
' condition, chain further conditions through AndFilter, and sort by Execucao. ListPending and
' GetNext are the two paths for picking up due actions. The first marks a whole batch as selected
' under a module-wide lock. The second gets one action id per call from a stored procedure and
' then loads that action through GetInfo.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Public Module AcaoItem
  
  ''' <summary>
  ''' Shared by every caller of the module; ListPending locks on it so that concurrent threads in
  ''' this process cannot read the same due rows before the first thread has marked them selected.
  ''' </summary>
  Private syncObj As New Object
  ''' <summary>
  ''' Obtem uma Ação dado o seu número de identificação
  ''' </summary>
  ''' <param name="ItemId">Campo Chave de AcaoItem</param>
  ''' <returns>Objeto AcaoItem</returns>
  Public Function GetInfo(ByVal ItemId As Integer) As DrataVia.WFWorkflow.Objects.AcaoItem
    Return DataMapper.DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.AcaoItem)(ItemId)
  End Function

  ''' <summary>
  ''' Obtem a ação dado o subprocesso
  ''' </summary>
  Public Function GetInfo(ByVal itemProcessoId As Integer, ByVal prazoId As Integer) As DrataVia.WFWorkflow.Objects.AcaoItem
    ' The first condition becomes the filter root, and later conditions are appended to its
    ' AndFilter, so all of them must match.
    Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, itemProcessoId))
    cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("PrazoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, prazoId)))
    Dim retorno As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem) = DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(CreateSortList("Execucao"), cf)
    ' When several actions share the item and deadline, the one that comes first in the Execucao
    ' ordering is returned; an empty or missing result gives Nothing rather than an exception.
    If (retorno Is Nothing OrElse retorno.Count = 0) Then
      Return Nothing
    Else
      Return retorno(0)
    End If
  End Function

  ''' <summary>
  ''' Exclui itens Acao
  ''' </summary>
  ''' <param name="ItemId">int</param>
  Public Sub Delete(ByVal ItemId As Integer)
    DataMapper.DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.AcaoItem)(ItemId.ToString, String.Empty)
  End Sub

#Region " public Methods "

  ''' <summary>
  ''' Lista os subprocessos ligados aos SLAs
  ''' </summary>
  ''' <param name="itemProcessId">int</param>
  ''' <param name="stepId">int</param>
  ''' <returns>Generic List </returns>
  Public Function ListSLAs(itemProcessId As Integer, stepId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem)
    Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, itemProcessId))
    cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, stepId)))
    ' On top of the item and step, the list is restricted to rows whose TipoInt is 8.
    cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("TipoInt", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, 8)))
    Return DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(CreateSortList("Execucao"), cf)
  End Function

  Public Function List(Optional etapaItemId As Int32 = 0) As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem)
    Dim cf As DataMapper.DMPAttributes.FilterItem = Nothing

    ' With etapaItemId zero or negative, no filter is built and Nothing is passed to ListItems as
    ' the filter.
    If etapaItemId > 0 Then
      If cf Is Nothing Then
        cf = DataMapper.Filter.CreateFilter(CreateFilter("EtapaItemId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, etapaItemId))
      Else
        cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("EtapaItemId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, etapaItemId)))
      End If
    End If
    
    Return DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(CreateSortList("Execucao"), cf)
  End Function

  ''' <summary>
  ''' Busca os eventos que estão aguardando na fila
  ''' </summary>
  ''' <returns>Garante que cada ação será processada apenas uma vez utiliza um lock</returns>
  Public Function ListPending() As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem)
    SyncLock syncObj
      ' An action is due when its status value is 0 and its Execucao is not later than the current
      ' clock.
      Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("StatusInt", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, 0))
      cf.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateFilter("Execucao", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LessThanOrEqualTo, Now)))
      Dim sort = CreateSortList("Execucao")
      ' Id breaks ties between actions with the same Execucao, so the batch order stays stable.
      sort.Add(CreateSortCriteria("Id"))
      Dim retorno As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem) = DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(sort, cf)

      ' If(..., False) covers a Nothing result. Only a non-empty batch is set to Selecionada and
      ' written back in one BulkUpdate, still inside the lock, so the next call no longer matches
      ' these rows.
      If (If(retorno?.Any(), False)) Then
        For Each item In retorno
          item.Status = Constantes.StatusAcao.Selecionada
        Next
        DataMapper.DBContext.BulkUpdate(retorno)
      End If

      Return retorno
    End SyncLock
  End Function

  Public Function ListReexecute() As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem)
    ' Unlike ListPending, this neither locks nor changes status: it only reads actions marked
    ' FalhaTentarNovamente, with no condition on Execucao.
    Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("StatusInt", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, CInt(Constantes.StatusAcao.FalhaTentarNovamente)))
    Dim sort = CreateSortList("Execucao")
    sort.Add(CreateSortCriteria("Id"))
    Dim retorno As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem) = DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(sort, cf)
    Return retorno
  End Function

  ''' <summary>
  ''' Obtém lista de ações agendadas para um determinado Item
  ''' </summary>
  ''' <param name="itemProcessId"></param>
  Public Function ListbyItem(ByVal itemProcessId As Int32) As IEnumerable(Of DrataVia.WFWorkflow.Objects.AcaoItem)
    Dim cf As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.EqualTo, itemProcessId))
    Return DataMapper.DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.AcaoItem)(CreateSortList("Execucao"), cf)
  End Function

  ''' <summary>
  ''' Cria um novo Item AcaoItem
  ''' </summary>
  ''' <param name="ItemInfo">AcaoItem</param>
  ''' <returns>Integer, o novo ID para AcaoItem</returns>
  Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.AcaoItem) As Integer
    ' The returned value is the Id held by ItemInfo after AddItem, so it reflects whatever AddItem
    ' assigned to the object.
    DataMapper.DBContext.AddItem(ItemInfo)
    Return ItemInfo.Id
  End Function

  ''' <summary>
  ''' Atualiza um Item Acao
  ''' </summary>
  ''' <param name="ItemInfo">Acao</param>
  Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.AcaoItem)
    DataMapper.DBContext.UpdateItem(ItemInfo)
  End Sub

  Friend Function ListProcessesWithPendingSchedules() As IEnumerable(Of Int32)
    Dim cmd As New DataAccess.Controls.DACommand
    ' Passes the current time as due date and 0 for @EXECUTING; each result row supplies one
    ' process id from its first column.
    cmd.CommandText = "wpr_ListProcessesWithPendingScheduledActions"
    cmd.CommandType = CommandType.StoredProcedure
    cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@DUE_DATE", Date.Now, DataAccess.Controls.DATypes.DADateTime))
    cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@EXECUTING", 0, DataAccess.Controls.DATypes.DAInteger))
    Dim dt = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", cmd)
    Dim ret As IList(Of Int32) = Nothing

    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      ret = New List(Of Int32)
      For Each row As DataRow In dt.Rows
        ret.Add(CInt(row(0)))
      Next
    End If

    ' Returns Nothing, not an empty list, when the procedure yields no rows, so callers must check
    ' for Nothing.
    Return ret
  End Function

  Friend Function GetNextByProcess(processId As Int32) As DrataVia.WFWorkflow.Objects.AcaoItem
    ' Asks for the next action of this process that is due now, with the default Nova state.
    Return GetNext(Date.Now, processId)
  End Function

  Friend Function GetNextReexecution(due As Date) As DrataVia.WFWorkflow.Objects.AcaoItem
    ' Passes 0 as process id and FalhaTentarNovamente as state, so the same procedure serves
    ' retries due by the given date.
    Return GetNext(due, 0, Constantes.StatusAcao.FalhaTentarNovamente)
  End Function

  Private Function GetNext(due As Date, processId As Int32, Optional state As Int32 = Constantes.StatusAcao.Nova) As DrataVia.WFWorkflow.Objects.AcaoItem
    Dim ret As DrataVia.WFWorkflow.Objects.AcaoItem = Nothing
    Dim cmd As New DataAccess.Controls.DACommand()
    cmd.CommandText = "wpr_GetNextScheduledAction"
    cmd.CommandType = CommandType.StoredProcedure
    cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@DUE_DATE", due, DataAccess.Controls.DATypes.DADateTime))
    cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@EXECUTING", state, DataAccess.Controls.DATypes.DAInteger))
    cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@PROCESSID", processId, DataAccess.Controls.DATypes.DAInteger))
    ' The procedure returns only an id; the full object is loaded separately through GetInfo.
    Dim r = DataAccess.DAContext.ExecuteScalar("WFWorkflow", cmd)
    Dim i As Int32 = 0
    ' Only a positive numeric scalar leads to a lookup. For example, 42 loads GetInfo(42), while
    ' Nothing, DBNull, text or 0 all give Nothing.
    If r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso IsNumeric(r) Then
      i = CInt(r)
      If i > 0 Then
        ret = GetInfo(i)
      End If
    End If
    Return ret
  End Function
#End Region

End Module
