' Exposes finished workflow history records through DataMapper: single-record get, add, update and
' delete by id, plus filtered and sorted listing. List builds one filter that always matches the
' workflow item and adds AND conditions for each other argument that is not -1, then a minimum log
' level. MigraHistorico runs a stored procedure on the "WFWorkflow" connection instead of going
' through DataMapper. EtapasUsuario reads distinct EtapaId values from this history and loads each
' step through EtapaProcesso.GetInfo.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Public Module HistoricoFinalizado

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.HistoricoFinalizado
        Return DataMapper.GetItem(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)(itemId, Nothing, Nothing, CacheType.Default)
    End Function

    Public Sub Delete(itemId As Integer)
        ' The id is passed to DeleteItem as its string form.
        DataMapper.DeleteItem(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)(itemId.ToString)
    End Sub

    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.HistoricoFinalizado) As Integer
        ' itemInfo is ByRef, and the value returned is whatever Id the object holds after AddItem
        ' has run.
        DataMapper.AddItem(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)(itemInfo)
        Return itemInfo.Id
    End Function
    Public Sub Update(itemInfo As DrataVia.WFWorkflow.Objects.HistoricoFinalizado)
        DataMapper.UpdateItem(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)(itemInfo)
    End Sub

    ''' <summary>
    ''' A -1 argument skips that filter. nivel is a minimum, so the default Information drops lower
    ''' levels unless a lower level is passed.
    ''' </summary>
    Public Function List(itemWorkflowId As Integer, Optional ByVal etapaId As Integer = -1, Optional etapaItemId As Integer = -1, Optional ByVal eventoId As Integer = -1, Optional ByVal processoId As Integer = -1, Optional ByVal nivel As Constantes.HistoryLogLevel = Constantes.HistoryLogLevel.Information) As IEnumerable(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)
        Dim sortList As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList("Gravacao")
        ' Id breaks ties between entries with the same Gravacao.
        sortList.Add(DataMapper.Sort.CreateSortCriteria("Id"))
        ' Every condition is joined with AND. For example, List(10, etapaId:=3) gives
        ' ItemWorkflowId = 10 AND EtapaId = 3 AND LogLevelInt >= CInt(Information).
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId))
        ' Only -1 means "no filter". A 0 argument still adds an equality condition.
        If etapaId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaId)))
        End If
        If etapaItemId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaItemId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, etapaItemId)))
        End If
        If eventoId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EventoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, eventoId)))
        End If
        If processoId <> -1 Then
            filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId)))
        End If
        ' The level is compared as an integer, so the enum order defines which entries pass.
        filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("LogLevelInt", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterOrEqual, CInt(nivel))))
        ' Results come back ordered by Gravacao, then by Id.
        Return DataMapper.ListItems(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)(sortList, filterItem)
    End Function

    Public Sub MigraHistorico(itemWorkflowId As Integer)
        ' A single numeric @ITEMID parameter carries the workflow item id. No result is read back.
        Dim daCommand As New DACommand
        daCommand.CommandText = "wpr_MoveHistorico"
        daCommand.CommandType = System.Data.CommandType.StoredProcedure
        daCommand.Parameters.Add(New DAParameter("@ITEMID", DATypes.DANumber))
        ' The value is set through the parameter name, so this name must match the one added
        ' above.
        daCommand.Parameters("@ITEMID").Value = itemWorkflowId
        DAContext.ExecuteNonQuery("WFWorkflow", daCommand)
    End Sub

    ''' <summary>
    ''' Returns the distinct steps in which this executor has finished history for the item.
    ''' </summary>
    Public Function EtapasUsuario(ItemWorkflowId As Integer, UsrExecutor As Integer) As List(Of DrataVia.WFWorkflow.Objects.EtapaProcesso)
        Dim filterItem As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ItemWorkflowId))
        filterItem.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("UsrExecutor", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, UsrExecutor)))
        ' The distinct EtapaId values are limited to rows that match both the item and the
        ' executor.
        Dim distinctList = DataMapper.ListDistinctValues(Of DrataVia.WFWorkflow.Objects.HistoricoFinalizado)("EtapaId", True, filterItem)
        Dim returnList As New List(Of DrataVia.WFWorkflow.Objects.EtapaProcesso)
        ' Each distinct value is converted to Integer here.
        For Each etapaId As Integer In distinctList
            ' There is one step lookup for each distinct id.
            Dim etapa = EtapaProcesso.GetInfo(etapaId, Nothing)
            ' Ids whose step cannot be loaded are skipped, so the result can be shorter than the
            ' distinct list.
            If Not etapa Is Nothing Then
                returnList.Add(etapa)
            End If
        Next
        ' When nothing matches, the result is an empty list rather than Nothing.
        Return returnList
    End Function

End Module
