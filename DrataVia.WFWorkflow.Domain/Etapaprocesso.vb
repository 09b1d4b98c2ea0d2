' Manages workflow process steps, reading them through DBContext and writing them after cleaning
' their names with ClearNameValues. GetInfo and FindInfo read through the system cache. Create,
' Update and Delete end by removing the cached chained-steps entry for the step's process, so
' readers of that key rebuild it. Delete refuses steps that still have items, and first moves any
' decisions on the step to step 1. Two stored procedures remove a workflow item's stored
' attachments and its history on a step. ListOnScope narrows a process's steps to those whose node
' shares the activity's scope.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Public Module EtapaProcesso

    Public Function [GetInfo](ItemId As Integer, Optional preloadProperties As List(Of String) = Nothing) As WFWorkflow.Objects.EtapaProcesso
        Return DBContext.GetItem(Of WFWorkflow.Objects.EtapaProcesso)(ItemId, preloadProperties:=preloadProperties, Cache:=CacheType.System)
    End Function

    Public Function FindInfo(PropertyName As String, PropertyValue As String) As WFWorkflow.Objects.EtapaProcesso
        Return DBContext.FindItem(Of WFWorkflow.Objects.EtapaProcesso)(PropertyName, PropertyValue, Cache:=CacheType.System)
    End Function

    Public Sub [Delete](ItemId As Integer)

        'NAO PODERÁ SER EXCLUÍDA CASO EXISTA ALGUM ITEM COM TAL ETAPA DO PROCESSO
        Dim items = EtapaItem.List(-1, ItemId, False, 0, False)

        ' Any attached item blocks the delete with InUseError, whose message carries the step id
        ' and the item count.
        If items IsNot Nothing AndAlso items.Any() Then
            Throw New InUseError(String.Format("The step {0} cannot be deleted. It has {1} items attached!", ItemId, items.Count))
        End If

        'Deve-se re-atribuir para Inicial as etapas da Decisao que esta sendo excluida
        Dim dec = Decisao.List(ItemId)
        If dec IsNot Nothing AndAlso dec.Count > 0 Then
            ' The step with id 1 is loaded once and assigned to every decision, each saved one by
            ' one before the step row is removed.
            Dim intEtapaInicial = GetInfo(ItemId:=1)
            For i = 0 To dec.Count - 1
                dec(i).Etapa = intEtapaInicial
                Call Decisao.Update(dec(i))
            Next
        End If

        ' The process id is read before the delete because the row is gone afterwards; a missing
        ' step yields 0, so the key for process 0 is cleared.
        Dim processId As Integer = If(GetInfo(ItemId)?.ProcessoId, 0)
        DBContext.DeleteItem(Of WFWorkflow.Objects.EtapaProcesso)(ItemId.ToString(), String.Empty)

        ' The cache is cleared only after the delete succeeds; the key is built from the step's
        ' process id.
        ClearChainedCache(processId)

    End Sub

    ''' <remarks>Deletes a item from step. Only files stored. Task is performed by external apps and it is an workaround to keep stored together</remarks>
    Public Sub DeleteItemAttachments(itemWorkflowId As Integer, stepId As Integer)

        ' Runs wpr_DeleteStepAttachments on the WFWorkflow connection with the workflow item id
        ' and step id as integer parameters; nothing is returned.
        Dim cmd As New DACommand With {
            .CommandText = "wpr_DeleteStepAttachments",
            .CommandType = CommandType.StoredProcedure
        }

        cmd.Parameters.Add(New DAParameter("@IN_ITEMWORKFLOWID", DATypes.Int))
        cmd.Parameters("@IN_ITEMWORKFLOWID").Value = itemWorkflowId

        cmd.Parameters.Add(New DAParameter("@IN_STEPID", DATypes.Int))
        cmd.Parameters("@IN_STEPID").Value = stepId

        DAContext.ExecuteNonQuery("WFWorkflow", cmd)

    End Sub

    ''' <remarks>Removes item history on step. Used to allow backward motion on flow</remarks>
    Public Sub DeleteItemHistory(itemWorkflowId As Integer, stepId As Integer)

        ' Same parameter layout as DeleteItemAttachments, but runs wpr_DeleteStepHistory.
        Dim cmd As New DACommand With {
            .CommandText = "wpr_DeleteStepHistory",
            .CommandType = CommandType.StoredProcedure
        }

        cmd.Parameters.Add(New DAParameter("@IN_ITEMWORKFLOWID", DATypes.Int))
        cmd.Parameters("@IN_ITEMWORKFLOWID").Value = itemWorkflowId

        cmd.Parameters.Add(New DAParameter("@IN_STEPID", DATypes.Int))
        cmd.Parameters("@IN_STEPID").Value = stepId

        DAContext.ExecuteNonQuery("WFWorkflow", cmd)

    End Sub

    Public Function Create(ByRef ItemInfo As WFWorkflow.Objects.EtapaProcesso) As Integer

        'Limpando dados vindos de Planilhas e outras fontes
        ClearNames(ItemInfo)

        ' Names are cleaned before AddItem so the stored value is the cleaned one; the cache key
        ' then uses the saved step's ProcessoId.
        DBContext.AddItem(Of WFWorkflow.Objects.EtapaProcesso)(ItemInfo)

        ClearChainedCache(ItemInfo.ProcessoId)

        Return ItemInfo.Id

    End Function

    Public Sub Update(ItemInfo As WFWorkflow.Objects.EtapaProcesso)

        ClearNames(ItemInfo)

        DBContext.UpdateItem(Of WFWorkflow.Objects.EtapaProcesso)(ItemInfo)

        ClearChainedCache(ItemInfo.ProcessoId)

    End Sub

    ''' <summary>
    ''' Nome is replaced on the caller's object, so Create and Update persist the cleaned value.
    ''' </summary>
    Private Sub ClearNames(ByRef ItemInfo As WFWorkflow.Objects.EtapaProcesso)

        ItemInfo.Nome = ClearNameValues(ItemInfo.Nome)

    End Sub

    Public Function List(processoId As Integer, Optional preloadProperties As List(Of String) = Nothing) As IEnumerable(Of WFWorkflow.Objects.EtapaProcesso)

        ' Only steps of the given process, sorted by Nome.
        Dim s = Sort.CreateSortList("Nome")
        Dim f = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equals, processoId))

        Return DBContext.ListItems(Of WFWorkflow.Objects.EtapaProcesso)(SortFields:=s, ListFilter:=f, preloadProperties:=preloadProperties)

    End Function

    Public Function ListOnScope(activityId As Integer) As IEnumerable(Of WFWorkflow.Objects.EtapaProcesso)

        ' Returns Nothing, not an empty sequence, when the activity, its step list, its node or
        ' its process cannot be found.
        Dim activityInfo = Atividade.GetInfo(activityId)
        If activityInfo Is Nothing Then
            Return Nothing

        End If

        Dim stepsList = List(processoId:=activityInfo.ProcessoId)
        If stepsList Is Nothing Then
            Return Nothing

        End If

        Dim currentInfo As WFWorkflow.Objects.Node
        Dim stepId As Integer = 0
        Dim partId = activityInfo.PartId
        ' An activity with part 0 takes its part from the step of its first deadline, and that
        ' step's id is excluded from the result; otherwise stepId stays 0 and no extra step is
        ' excluded.
        If partId = 0 Then
            Dim prazoInfo = Prazo.List(0, activityId).FirstOrDefault()
            partId = prazoInfo.Etapa.PartId
            stepId = prazoInfo.Etapa.Id
        End If
        currentInfo = Node.GetInfo(itemId:=partId)
        If currentInfo Is Nothing Then
            Return Nothing

        End If

        Dim processInfo = Processo.GetInfo(ItemId:=activityInfo.ProcessoId)
        If processInfo Is Nothing Then
            Return Nothing

        End If

        ' Selects steps on same scope removing the first step
        Dim l As IEnumerable(Of WFWorkflow.Objects.EtapaProcesso) = (From f In stepsList Where IsOnScope(f, currentInfo.Scope) AndAlso Not f.Id = processInfo.EtaInicial AndAlso Not f.Id = stepId).Select(Function(f) f)

        ' The query is lazy: IsOnScope, which loads one node per step, runs again each time the
        ' caller enumerates the result.
        Return l

    End Function

    Private Function IsOnScope(stepInfo As WFWorkflow.Objects.EtapaProcesso, currentScope As String) As Boolean

        Dim nodeInfo = Node.GetInfo(itemId:=stepInfo.PartId)
        ' Steps whose node is missing or has a blank scope are never on scope; the match ignores
        ' case, so "Main" matches "MAIN".
        If nodeInfo Is Nothing OrElse String.IsNullOrWhiteSpace(nodeInfo.Scope) Then
            Return False
        End If

        Return nodeInfo.Scope.Equals(currentScope, StringComparison.InvariantCultureIgnoreCase)

    End Function

    Public Function List() As IEnumerable(Of WFWorkflow.Objects.EtapaProcesso)

        ' Every step of every process, sorted by Nome.
        Return DBContext.ListItems(Of WFWorkflow.Objects.EtapaProcesso)(SortFields:=Sort.CreateSortList("Nome"))

    End Function

    Private Sub ClearChainedCache(processId As Integer)
        ' For id 12 the key is "LORVAVEX.PROCESS.CHAINEDSTEPS.12".
        RemoveFromCache(String.Format("LORVAVEX.PROCESS.CHAINEDSTEPS.{0}", processId))
    End Sub

End Module
