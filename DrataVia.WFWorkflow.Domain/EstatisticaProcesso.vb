' Stores, lists and rebuilds process-level statistics records. Create fills in a default SLA
' before inserting. List filters by a set of process ids and an optional window on the Fim date.
' GetItemProcess looks up the record for one process item. ResetStats can empty both the process
' and the step statistics tables and then rebuild statistics for finished process items, or, in
' its keep mode, rebuild them only for items that have no process record yet.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

Imports DrataVia.Library.GeneralFunctions
Imports DrataVia.Library.ValidationFunctions
Imports DrataVia.Objects.BusinessFacade
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module EstatisticaProcesso
    ''' <summary>
    ''' ByRef, so the caller's object keeps the default SLA set here, and the Id read back after
    ''' AddItem is returned.
    ''' </summary>
    Public Function Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.EstatisticaProcesso) As Integer
        If itemInfo.SLA Is Nothing Then
            itemInfo.SLA = EtapaSla.GetDefault
        End If
        DBContext.AddItem(itemInfo)
        Return itemInfo.Id
    End Function

    Public Function List(ByVal processIds As List(Of Integer), ByVal startDate As Nullable(Of DateTime), ByVal endDate As Nullable(Of DateTime)) As IEnumerable(Of DrataVia.WFWorkflow.Objects.EstatisticaProcesso)
        Dim idList As New ArrayList
        idList.AddRange(processIds)
        Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateInFilter("Processo.Id", idList))
        ' With both dates, Fim must fall in their range. With only startDate, Fim must be on or
        ' after it. With only endDate, Fim must be on or before it. With neither date, only the
        ' process-id filter applies.
        If startDate.HasValue And endDate.HasValue Then
            ifilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateRangeFilter("Fim", startDate.Value, endDate.Value)))
        ElseIf startDate.HasValue Then
            ifilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreatherOrEqualsThan, startDate.Value)))
        ElseIf endDate.HasValue Then
            ifilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Fim", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.LessOrEqualsThan, endDate.Value)))
        End If
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.EstatisticaProcesso)(Sort.CreateSortList("Processo.Nome", True), ifilter)
    End Function

    ''' <summary>
    ''' With deleteExisting True, both statistics tables are emptied by raw SQL, and then every
    ''' listed finished item is rebuilt. With False, nothing is deleted, and items that already own
    ''' a process statistics row are skipped, so the call only fills gaps.
    ''' </summary>
    Public Sub ResetStats(Optional deleteExisting As Boolean = True)
        If deleteExisting Then
            Dim xcommand As DataAccess.Controls.DACommand
            xcommand = New DataAccess.Controls.DACommand
            xcommand.CommandText = "DELETE FROM WFESP_ESTATISTICA_PROCESSO"
            xcommand.CommandType = CommandType.Text
            DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", xcommand)
            xcommand = New DataAccess.Controls.DACommand
            xcommand.CommandText = "DELETE FROM WFESE_ESTATISTICA_ETAPA"
            xcommand.CommandType = CommandType.Text
            DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", xcommand)
        End If
        For Each item As Objects.ItemProcessoFinalizado In ItemProcessoFinalizado.List(0, -1, -1, "")
            If Not deleteExisting Then
                Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, item.Id))
                Dim stats = DBContext.ListItems(Of Objects.EstatisticaProcesso)(Nothing, ifilter)
                If stats.Any Then
                    Continue For
                End If
            End If
            ' Each finished item is handed to Estatistica.MontaEstatisticas, which produces its
            ' statistics.
            Estatistica.MontaEstatisticas(item, True)
        Next
    End Sub

    ''' <summary>
    ''' Returns the first row of the Id-sorted records for the process item, or Nothing when there
    ''' are none.
    ''' </summary>
    Public Function GetItemProcess(ByVal itemProcessoId As Integer) As DrataVia.WFWorkflow.Objects.EstatisticaProcesso
        Dim ifilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, itemProcessoId))
        Dim stats = DBContext.ListItems(Of Objects.EstatisticaProcesso)(Sort.CreateSortList("Id", False), ifilter)
        If Not stats Is Nothing AndAlso stats.Count > 0 Then
            Return stats(0)
        Else
            Return Nothing
        End If
    End Function

End Module
