' Keeps per-item analytics rows for workflow processes and steps matched to the live workflow, and
' reads them back for reports and dashboards. Process rows are keyed by item-process id and step
' rows by step-item id. Each write path looks its row up without the cache, then inserts or
' updates it. Step rows also own child access rows that name the roles and users who may edit the
' step. Closing a step or process fills in the end date, wall-clock seconds and working seconds.
' Readers merge an active table with its closed counterpart, and dashboard queries go through a
' time-limited cache keyed by their arguments; every write method logs failures as error events
' instead of throwing.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Constants

Namespace Analytics

    ''' <summary>
    ''' Stateless helpers: all persistence goes through DBContext, and the only shared state is the
    ''' external cache used by the dashboard and cache regions.
    ''' </summary>
    Friend Module AnalyticsManager

#Region "Process Analytics"

        ''' <summary>
        ''' Inserts a process analytics row copied from the live item-process with no end date or
        ''' elapsed times; UpdateProcessAnalytics fills those in later. Any exception is logged as a
        ''' WorkflowAnalytics error event and swallowed, so the caller's workflow step continues
        ''' even if the analytics write fails.
        ''' </summary>
        Friend Sub CreateProcessAnalytics(itemInfo As Objects.Interfaces.IWItemProcesso)
            Try
                Dim newEntry = New Objects.Analytics.ProcessAnalytics()
                newEntry.ItemWorkflowId = itemInfo.Item.Id
                newEntry.ItemProcessId = itemInfo.Id
                newEntry.ProcessId = itemInfo.ProcessoId
                newEntry.SLAValue = itemInfo.SLAAtual
                newEntry.StartDate = itemInfo.DataInicio
                newEntry.LocationId = itemInfo.Localidade
                newEntry.DueDate = itemInfo.DataLimite
                ' Unlike UpdateProcessAnalytics, no lookup is done first, so calling this twice
                ' for the same item-process adds two rows.
                DBContext.AddItem(newEntry, Nothing)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.CreateProcessAnalytics", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Upsert keyed by ItemProcessId. An existing row is rewritten only when its SLA or due
        ''' date differs, or when the item-process has an end date. If no row exists, a full one is
        ''' inserted with the same fields as CreateProcessAnalytics. Exceptions are logged and
        ''' swallowed.
        ''' </summary>
        Friend Sub UpdateProcessAnalytics(itemInfo As Objects.Interfaces.IWItemProcesso)
            Try
                ' NoCache on the lookup keeps a recently inserted or updated row from being missed
                ' and added again.
                Dim criteria = DataMapper.Expressions.CreateFilter("ItemProcessId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemInfo.Id, True)
                Dim filters = DataMapper.Filter.CreateFilter(criteria)
                Dim existingEntries = DBContext.ListItems(Of Objects.Analytics.ProcessAnalytics)(Nothing, filters, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If existingEntries IsNot Nothing AndAlso existingEntries.Any Then
                    ' If several rows share the ItemProcessId, only the first one returned is
                    ' maintained.
                    Dim currentEntry = existingEntries.First
                    ' A finished item-process always forces a write, even with unchanged SLA and
                    ' due date, so elapsed times are recomputed from the latest end date.
                    If currentEntry.SLAValue <> itemInfo.SLAAtual OrElse (currentEntry.DueDate <> itemInfo.DataLimite) OrElse (itemInfo.DataFim IsNot Nothing AndAlso itemInfo.DataFim.HasValue) Then
                        currentEntry.DueDate = itemInfo.DataLimite
                        currentEntry.SLAValue = itemInfo.SLAAtual
                        If itemInfo.DataFim IsNot Nothing AndAlso itemInfo.DataFim.HasValue Then
                            currentEntry.EndDate = itemInfo.DataFim
                            ' Wall-clock seconds come from the stored start date, not the live
                            ' one, so a start date changed after insertion is not picked up here.
                            currentEntry.TotalSeconds = GetTotalElapsedTime(currentEntry.StartDate, currentEntry.EndDate)
                            ' Step id 0 asks the deadline calculator for process-level working
                            ' time rather than one step's calendar.
                            currentEntry.WorkSeconds = GetWorkElapsedTime(itemInfo.ProcessoId, 0, itemInfo.Localidade, currentEntry.StartDate, currentEntry.EndDate)
                        End If
                        DBContext.UpdateItem(currentEntry, Nothing)
                    End If
                Else
                    Dim newEntry = New Objects.Analytics.ProcessAnalytics()
                    newEntry.ItemWorkflowId = itemInfo.Item.Id
                    newEntry.ItemProcessId = itemInfo.Id
                    newEntry.ProcessId = itemInfo.ProcessoId
                    newEntry.SLAValue = itemInfo.SLAAtual
                    newEntry.StartDate = itemInfo.DataInicio
                    newEntry.LocationId = itemInfo.Localidade
                    newEntry.DueDate = itemInfo.DataLimite
                    ' Same end-date handling as the update branch, so an item-process first seen
                    ' already finished gets complete timings in one insert.
                    If itemInfo.DataFim IsNot Nothing AndAlso itemInfo.DataFim.HasValue Then
                        newEntry.EndDate = itemInfo.DataFim
                        newEntry.TotalSeconds = GetTotalElapsedTime(newEntry.StartDate, newEntry.EndDate)
                        newEntry.WorkSeconds = GetWorkElapsedTime(itemInfo.ProcessoId, 0, itemInfo.Localidade, newEntry.StartDate, newEntry.EndDate)
                    End If
                    DBContext.AddItem(newEntry, Nothing)
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.UpdateProcessAnalytics", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Merges the active ProcessAnalytics table and the archived ProcessAnalyticsClosed table,
        ''' both queried with the same filter and the standard cache, into one list of
        ''' ProcessAnalyticsList views. Passing False for both flags, or matching no rows, returns
        ''' Nothing rather than an empty sequence, so callers must check for Nothing.
        ''' </summary>
        Friend Function ListProcessAnalytics(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of ProcessAnalyticsList)
            Dim allResults As New List(Of ProcessAnalyticsList)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.ProcessAnalytics)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    ' Active rows come first in the result, then closed ones; no de-duplication or
                    ' sorting is done across the two tables.
                    allResults.AddRange(activeQuery.Select(Function(p) New ProcessAnalyticsList(p)))
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.ProcessAnalyticsClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery.Select(Function(p) New ProcessAnalyticsList(p)))
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Step Analytics"

        ''' <summary>
        ''' Inserts a step analytics row for a step item and then its access rows. Plain numeric ids
        ''' in ListaEdicao become role rows, and every editor from EtapaItemEditors becomes a user
        ''' row. Returns the new row, or Nothing after logging if anything throws; rows already
        ''' added before the failure stay in place.
        ''' </summary>
        Friend Function CreateStepAnalytics(itemInfo As Objects.Interfaces.IWItemProcesso, stepItemInfo As Objects.EtapaItem) As StepsAnalytics
            Try
                Dim newEntry = New Objects.Analytics.StepsAnalytics()
                newEntry.ItemWorkflowId = itemInfo.Item.Id
                newEntry.ItemProcessId = itemInfo.Id
                newEntry.ProcessId = itemInfo.ProcessoId
                ' For steps the SLA value is the id of the step's SLA record, not a duration, and
                ' it is compared the same way in UpdateStepAnalytics.
                newEntry.SLAValue = stepItemInfo.EtapaSla.Id
                newEntry.StartDate = stepItemInfo.DataInicio
                newEntry.StepId = stepItemInfo.EtapaId
                newEntry.StepItemId = stepItemInfo.Id
                newEntry.LocationId = itemInfo.Localidade
                newEntry.DueDate = stepItemInfo.Deadline
                ' The parent row is added before any access row, because each access row
                ' references newEntry.Id.
                DBContext.AddItem(newEntry, Nothing)
                If Not String.IsNullOrWhiteSpace(stepItemInfo.ListaEdicao) Then
                    ' Only purely numeric tokens pass the check below. "12" becomes role 12, while
                    ' prefixed tokens such as "p3" or "u7", and the empty token after a trailing
                    ' ";", are skipped here. UpdateEditors is what expands the prefixed forms.
                    Dim arr = stepItemInfo.ListaEdicao.Split(";")
                    For Each usr In arr
                        If Not String.IsNullOrWhiteSpace(usr) AndAlso IsNumeric(usr) Then
                            Dim accessObj = New StepsAnalyticsAccess()
                            accessObj.StepsAnalyticsId = newEntry.Id
                            accessObj.Type = RelationshipType.Role
                            accessObj.RelatedId = usr
                            DBContext.AddItem(accessObj, Nothing)
                        End If
                    Next
                End If
                ' Editors are added as users with no duplicate check, so a user listed twice
                ' yields two access rows until UpdateEditors reconciles them.
                Dim editors = EtapaItemEditors.List(stepItemInfo.Id)
                If editors IsNot Nothing AndAlso editors.Any Then
                    For Each editor In editors
                        Dim accessObj = New StepsAnalyticsAccess()
                        accessObj.StepsAnalyticsId = newEntry.Id
                        accessObj.Type = RelationshipType.User
                        accessObj.RelatedId = editor.UserId
                        DBContext.AddItem(accessObj, Nothing)
                    Next
                End If
                Return newEntry
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.CreateStepAnalytics", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Syncs the step analytics row for a step item. An existing row gets its SLA id and
        ''' deadline refreshed when either changed, and its access rows are always reconciled
        ''' through UpdateEditors. A missing row is created from the active item-process instead.
        ''' Exceptions are logged and swallowed.
        ''' </summary>
        Friend Sub UpdateStepAnalytics(stepItemInfo As Objects.EtapaItem)
            Try
                Dim criteria = DataMapper.Expressions.CreateFilter("StepItemId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, stepItemInfo.Id, True)
                Dim filters = DataMapper.Filter.CreateFilter(criteria)
                Dim existingEntry = DBContext.ListItems(Of StepsAnalytics)(Nothing, filters, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If existingEntry IsNot Nothing AndAlso existingEntry.Any Then
                    Dim currentEntry = existingEntry.First
                    If currentEntry.SLAValue <> stepItemInfo.EtapaSla.Id OrElse (currentEntry.DueDate <> stepItemInfo.Deadline) Then
                        currentEntry.SLAValue = stepItemInfo.EtapaSla.Id
                        currentEntry.DueDate = stepItemInfo.Deadline
                        DBContext.UpdateItem(currentEntry, Nothing)
                    End If
                    ' Runs even when SLA and deadline are unchanged, because editor or role
                    ' changes do not touch the row itself.
                    UpdateEditors(stepItemInfo, currentEntry)
                Else
                    ' The process info is loaded only on this branch. CreateStepAnalytics already
                    ' writes the access rows, so UpdateEditors is not needed afterwards.
                    CreateStepAnalytics(ItemProcessoAtivo.GetInfo(stepItemInfo.ItemProcessoId, Nothing), stepItemInfo)
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.UpdateStepAnalytics", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Finalises a step's analytics row, creating it first if absent. It sets the end date to
        ''' the current time, wall-clock and working seconds, execution seconds and the executor,
        ''' then saves the row in one update. If creation fails and returns Nothing, the resulting
        ''' exception is caught and logged like any other.
        ''' </summary>
        Friend Sub CloseStepAnalytics(stepItemInfo As Objects.EtapaItem)
            Try
                Dim criteria = DataMapper.Expressions.CreateFilter("StepItemId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, stepItemInfo.Id, True)
                Dim filters = DataMapper.Filter.CreateFilter(criteria)
                Dim existingEntries = DBContext.ListItems(Of StepsAnalytics)(Nothing, filters, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                ' Loaded before the branch because both paths need the process id and location for
                ' working-time calculation below.
                Dim processInfo = ItemProcessoAtivo.GetInfo(stepItemInfo.ItemProcessoId, Nothing)
                Dim currentEntry As StepsAnalytics
                If existingEntries Is Nothing OrElse Not existingEntries.Any Then
                    currentEntry = CreateStepAnalytics(processInfo, stepItemInfo)
                Else
                    currentEntry = existingEntries.First
                End If
                currentEntry.DueDate = stepItemInfo.Deadline
                ' Now is a local DateTime, converted implicitly to a DateTimeOffset with the local
                ' offset.
                currentEntry.EndDate = Now
                currentEntry.TotalSeconds = GetTotalElapsedTime(currentEntry.StartDate, currentEntry.EndDate)
                currentEntry.WorkSeconds = GetWorkElapsedTime(processInfo.ProcessoId, stepItemInfo.EtapaId, processInfo.Localidade, currentEntry.StartDate, currentEntry.EndDate)
                ' Execution time defaults to the whole step duration and is narrowed below when
                ' the step has item history.
                currentEntry.ExecSeconds = currentEntry.TotalSeconds
                Dim stpHist = HistoricoItem.List(currentEntry.ItemWorkflowId, -1, stepItemInfo.Id, -1, -1, False, HistoryLogLevel.All)
                If stpHist IsNot Nothing AndAlso stpHist.Any Then
                    ' Takes the newest item-type history entry for this step. Example: the step
                    ' starts 09:00, the last item entry is at 11:30 and the close is at 12:00,
                    ' giving TotalSeconds 10800 and ExecSeconds 1800.
                    Dim lastEntry = (From h In stpHist Where h.TipoAcao = ComponenteProcesso.Item Select h Order By h.Gravacao).LastOrDefault()
                    If lastEntry IsNot Nothing Then
                        currentEntry.ExecSeconds = GetTotalElapsedTime(lastEntry.Gravacao.Value, currentEntry.EndDate)
                    End If
                End If
                ' The linked user id is looked up as a string. With no match, the executor is
                ' recorded as id 0 and name "N/A" so the row still closes.
                Dim usu = AccessManagement.UserManager.GetUser(stepItemInfo.UsuVinculado.ToString, False)
                If usu IsNot Nothing Then
                    currentEntry.ExecutorId = usu.Id
                    currentEntry.ExecutorName = usu.FullName
                Else
                    currentEntry.ExecutorId = 0
                    currentEntry.ExecutorName = "N/A"
                End If
                DBContext.UpdateItem(currentEntry, Nothing)
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.CloseStepAnalytics", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Same active-plus-closed merge as ListProcessAnalytics, over StepsAnalytics and
        ''' StepsAnalyticsClosed, wrapped as StepsAnalyticsList. Returns Nothing when nothing
        ''' matched or both flags are False.
        ''' </summary>
        Friend Function ListStepAnalytics(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of StepsAnalyticsList)
            Dim allResults As New List(Of StepsAnalyticsList)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.StepsAnalytics)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery.Select(Function(p) New StepsAnalyticsList(p)))
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.StepsAnalyticsClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery.Select(Function(p) New StepsAnalyticsList(p)))
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Lists the step rows of one item and item-process, reading the active table or the closed
        ''' table, never both, and bypassing the cache. The result is a lazy projection; Nothing is
        ''' returned when no rows match.
        ''' </summary>
        Friend Function ListItemStepAnalytics(itemWorkflowId As Integer, itemProcessId As Integer, isActiveItem As Boolean) As IEnumerable(Of StepsAnalyticsList)
            ' Both ids must match: the second condition is attached as an AND filter to the first.
            Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId, True))
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemProcessId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemProcessId, True)))
            Dim allResults As New List(Of StepsAnalyticsList)
            If isActiveItem Then
                Dim activeEntries = DBContext.ListItems(Of Objects.Analytics.StepsAnalytics)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If activeEntries IsNot Nothing AndAlso activeEntries.Any Then
                    Return activeEntries.Select(Function(p) New StepsAnalyticsList(p))
                End If
            Else
                Dim closedEntries = DBContext.ListItems(Of Objects.Analytics.StepsAnalyticsClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If closedEntries IsNot Nothing AndAlso closedEntries.Any Then
                    Return closedEntries.Select(Function(p) New StepsAnalyticsList(p))
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Active-plus-closed merge for role analytics. The rows are returned as their base type
        ''' without wrapping; the result is Nothing when empty.
        ''' </summary>
        Friend Function ListRoleAnalytics(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsRolesBase)
            Dim allResults As New List(Of AnalyticsRolesBase)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsRoles)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery)
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsRolesClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Item/Detail Analytics"

        ''' <summary>
        ''' Active-plus-closed merge for step-item analytics, returned as the shared base type.
        ''' Nothing when no rows match or both flags are False.
        ''' </summary>
        Friend Function ListStepItemsAnalytics(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsStepItemsBase)
            Dim allResults As New List(Of AnalyticsStepItemsBase)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepItems)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery)
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepItemsClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Active-plus-closed merge for item detail analytics, same shape and Nothing-on-empty rule
        ''' as the other list methods.
        ''' </summary>
        Friend Function ListDetailItems(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsItemDetailsBase)
            Dim allResults As New List(Of AnalyticsItemDetailsBase)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsItemDetails)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery)
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsItemDetailsClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Access List"

        ''' <summary>
        ''' Lists the user-type access rows of one step across active and closed access tables.
        ''' Role-type rows are excluded by the Type filter. Returns Nothing when empty.
        ''' </summary>
        Friend Function ListStepUsersAnalytics(stepId As Integer, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsStepAccessBase)
            Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("StepId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, stepId, True))
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Type", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, RelationshipType.User, True)))
            Dim allResults As New List(Of AnalyticsStepAccessBase)
            If addActive Then
                Dim activeEntries = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepAccess)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeEntries IsNot Nothing AndAlso activeEntries.Any Then
                    allResults.AddRange(activeEntries)
                End If
            End If
            If addClosed Then
                Dim closedEntries = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepAccessClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedEntries IsNot Nothing AndAlso closedEntries.Any Then
                    allResults.AddRange(closedEntries)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Lists the users of one role from the active and closed role-user tables, filtered only
        ''' by RoleId. Returns Nothing when empty.
        ''' </summary>
        Friend Function ListRoleUsersAnalytics(roleId As Integer, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsRoleUsersBase)
            Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("RoleId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, roleId, True))
            Dim allResults As New List(Of AnalyticsRoleUsersBase)
            If addActive Then
                Dim activeEntries = DBContext.ListItems(Of Objects.Analytics.AnalyticsRoleUsers)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeEntries IsNot Nothing AndAlso activeEntries.Any Then
                    allResults.AddRange(activeEntries)
                End If
            End If
            If addClosed Then
                Dim closedEntries = DBContext.ListItems(Of Objects.Analytics.AnalyticsRoleUsersClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedEntries IsNot Nothing AndAlso closedEntries.Any Then
                    allResults.AddRange(closedEntries)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Generic form of ListStepUsersAnalytics: the caller supplies the whole filter, so role
        ''' rows are included unless the filter excludes them.
        ''' </summary>
        Friend Function ListStepAccessAnalytics(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsStepAccessBase)
            Dim allResults As New List(Of AnalyticsStepAccessBase)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepAccess)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery)
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsStepAccessClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Lists the user-type access rows attached to one step analytics row, from the active and
        ''' closed access tables. These are the same rows that CreateStepAnalytics and UpdateEditors
        ''' write. Returns Nothing when empty.
        ''' </summary>
        Friend Function ListDetailUsers(analyticsId As Integer, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of StepsAnalyticsAccessBase)
            Dim filter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("StepsAnalyticsId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, analyticsId, True))
            filter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Type", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, RelationshipType.User, True)))
            Dim allResults As New List(Of StepsAnalyticsAccessBase)
            If addActive Then
                Dim activeEntries = DBContext.ListItems(Of Objects.Analytics.StepsAnalyticsAccess)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeEntries IsNot Nothing AndAlso activeEntries.Any Then
                    allResults.AddRange(activeEntries)
                End If
            End If
            If addClosed Then
                Dim closedEntries = DBContext.ListItems(Of Objects.Analytics.StepsAnalyticsAccessClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedEntries IsNot Nothing AndAlso closedEntries.Any Then
                    allResults.AddRange(closedEntries)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Active-plus-closed merge for user analytics, returned as the base type; Nothing when
        ''' empty.
        ''' </summary>
        Friend Function ListAnalyticsUsers(filter As DMPAttributes.FilterItem, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of AnalyticsUsersBase)
            Dim allResults As New List(Of AnalyticsUsersBase)
            If addActive Then
                Dim activeQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsUsers)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If activeQuery IsNot Nothing AndAlso activeQuery.Any Then
                    allResults.AddRange(activeQuery)
                End If
            End If
            If addClosed Then
                Dim closedQuery = DBContext.ListItems(Of Objects.Analytics.AnalyticsUsersClosed)(Nothing, filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Standard)
                If closedQuery IsNot Nothing AndAlso closedQuery.Any Then
                    allResults.AddRange(closedQuery)
                End If
            End If
            If allResults IsNot Nothing AndAlso allResults.Any Then
                Return allResults
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Clean Stats"

        ''' <summary>
        ''' Removes the active process and step analytics rows of one workflow item. The closed
        ''' tables are not queried. Process rows are deleted first, so a failure there is logged and
        ''' the step rows stay.
        ''' </summary>
        Friend Sub DeleteStats(itemWorkflowId As Integer)
            Try
                ' Read with NoCache so the delete acts on the current rows rather than a cached
                ' list.
                Dim filterEntries = DBContext.ListItems(Of Objects.Analytics.ProcessAnalytics)(Nothing, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId, True)), Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If filterEntries IsNot Nothing AndAlso filterEntries.Any Then
                    DBContext.BulkDelete(filterEntries)
                End If
                Dim stepEntries = DBContext.ListItems(Of Objects.Analytics.StepsAnalytics)(Nothing, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId, True)), Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache)
                If stepEntries IsNot Nothing AndAlso stepEntries.Any Then
                    DBContext.BulkDelete(stepEntries)
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.DeleteStats", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Reconciles a step row's access rows with the step's current editors. Every access row is
        ''' loaded into a working list. Each wanted entry found there is removed from the list and
        ''' kept in the database, each wanted entry not found is inserted, and whatever is left at
        ''' the end is bulk-deleted. When the step has a linked user, that user is the only wanted
        ''' entry, so all role rows and other users are deleted.
        ''' </summary>
        Public Sub UpdateEditors(stepItemInfo As Objects.EtapaItem, analytics As StepsAnalytics)
            Try

                'Get all the associated users and roles -- remove them from the list as the algorithm progresses
                Dim existingEntries = DBContext.ListItems(Of StepsAnalyticsAccess)(Nothing, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("StepsAnalyticsId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, analytics.Id, True)), Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.NoCache).ToList
                If existingEntries Is Nothing Then existingEntries = New List(Of StepsAnalyticsAccess)
                If stepItemInfo.UsuVinculado <> 0 Then
                    'Search for users in this range -- if not found, add it -- for the remaining entries, remove them
                    Dim usrAccess = (From acc In existingEntries Where acc.RelatedId = stepItemInfo.UsuVinculado And acc.Type = RelationshipType.User Select acc).FirstOrDefault
                    If usrAccess IsNot Nothing Then
                        existingEntries.Remove(usrAccess)
                    Else
                        Dim usrAccessObj = New StepsAnalyticsAccess()
                        usrAccessObj.RelatedId = stepItemInfo.UsuVinculado
                        usrAccessObj.StepsAnalyticsId = analytics.Id
                        usrAccessObj.Type = RelationshipType.User
                        DBContext.AddItem(usrAccessObj, Nothing)
                    End If
                Else
                    'Loop through access groups -- if found, remove it from the list -- if not found, add it
                    If stepItemInfo.ListaEdicao Is Nothing Then
                        ' A null edit list falls back to the registered-users special role. This
                        ' also writes the default back onto the caller's step item.
                        stepItemInfo.ListaEdicao = String.Format("{0};", SpecialRoles.RegisteredUsers)
                    End If
                    ' Token forms: "p<n>" is role group n, expanded into its roles; "u<n>" is user
                    ' n; a bare number is a role id. Anything else, including the empty token
                    ' after a trailing ";", matches no branch and is ignored.
                    Dim arr = stepItemInfo.ListaEdicao.Split(";")
                    'First, the roles - we will add the users after this
                    Dim addedRoles As New List(Of Integer)
                    ' Ids already handled in this call, so a role reached through a group and also
                    ' listed directly, or a user listed twice, is matched or inserted only once.
                    ' If the database holds two identical rows, only one is taken off the list and
                    ' the duplicate is deleted at the end.
                    Dim addedUsers As New List(Of Integer)
                    For Each usr In arr
                        If usr.StartsWith("p") AndAlso IsNumeric(usr.Substring(1)) Then
                            ' Each role in the group is matched on its own. Example: "p3" for a
                            ' group holding roles 4 and 5 keeps or inserts role rows 4 and 5.
                            For Each r In AccessManagement.RoleManager.RoleGroupManagement.ListRolesinGroup(CInt(usr.Substring(1)))
                                If Not addedRoles.Contains(r.Id) Then
                                    Dim existingRole = (From acc In existingEntries Where acc.Type = RelationshipType.Role AndAlso acc.RelatedId = r.Id Select acc).FirstOrDefault
                                    If existingRole IsNot Nothing Then
                                        existingEntries.Remove(existingRole)
                                    Else
                                        Dim usrAccessObj = New StepsAnalyticsAccess()
                                        usrAccessObj.RelatedId = r.Id
                                        usrAccessObj.StepsAnalyticsId = analytics.Id
                                        usrAccessObj.Type = RelationshipType.Role
                                        DBContext.AddItem(usrAccessObj, Nothing)
                                    End If
                                    addedRoles.Add(r.Id)
                                End If
                            Next
                        ElseIf usr.StartsWith("u") AndAlso IsNumeric(usr.Substring(1)) Then
                            If Not addedUsers.Contains(CInt(usr.Substring(1))) Then
                                Dim existingUser = (From acc In existingEntries Where acc.Type = RelationshipType.User AndAlso acc.RelatedId = CInt(usr.Substring(1)) Select acc).FirstOrDefault
                                If existingUser IsNot Nothing Then
                                    existingEntries.Remove(existingUser)
                                Else
                                    Dim usrAccessObj = New StepsAnalyticsAccess()
                                    usrAccessObj.RelatedId = CInt(usr.Substring(1))
                                    usrAccessObj.StepsAnalyticsId = analytics.Id
                                    usrAccessObj.Type = RelationshipType.User
                                    DBContext.AddItem(usrAccessObj, Nothing)
                                End If
                                addedUsers.Add(CInt(usr.Substring(1)))
                            End If
                        ElseIf IsNumeric(usr) AndAlso Not addedRoles.Contains(CInt(usr)) Then
                            Dim existingRole = (From acc In existingEntries Where acc.Type = RelationshipType.Role AndAlso acc.RelatedId = CInt(usr) Select acc).FirstOrDefault
                            If existingRole IsNot Nothing Then
                                existingEntries.Remove(existingRole)
                            Else
                                Dim usrAccessObj = New StepsAnalyticsAccess()
                                usrAccessObj.RelatedId = CInt(usr)
                                usrAccessObj.StepsAnalyticsId = analytics.Id
                                usrAccessObj.Type = RelationshipType.Role
                                DBContext.AddItem(usrAccessObj, Nothing)
                            End If
                            addedRoles.Add(CInt(usr))
                        End If
                    Next
                    'Second, the individual users
                    Dim ed = EtapaItemEditors.List(stepItemInfo.Id)
                    If ed IsNot Nothing AndAlso ed.Any Then
                        For Each user In ed
                            If Not addedUsers.Contains(user.UserId) Then
                                Dim existingUser = (From acc In existingEntries Where acc.Type = RelationshipType.User AndAlso acc.RelatedId = user.UserId Select acc).FirstOrDefault
                                If existingUser IsNot Nothing Then
                                    existingEntries.Remove(existingUser)
                                Else
                                    Dim usrAccessObj = New StepsAnalyticsAccess()
                                    usrAccessObj.RelatedId = user.UserId
                                    usrAccessObj.StepsAnalyticsId = analytics.Id
                                    usrAccessObj.Type = RelationshipType.User
                                    DBContext.AddItem(usrAccessObj, Nothing)
                                End If
                                addedUsers.Add(user.UserId)
                            End If
                        Next
                    End If
                End If
                'Now for the algorithm to wrap up: if the remaining existing entries contains entries, we remove them
                If existingEntries.Any Then
                    ' Leftovers are rows whose role or user no longer appears in the edit list,
                    ' the editor list or the linked user.
                    DBContext.BulkDelete(existingEntries)
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Analytics.UpdateEditors", ex.ToString(), EventCodes.WorkflowAnalytics, Nothing)
            End Try
        End Sub
        ''' <summary>
        ''' Whole seconds from start to end, with both converted to local time before subtracting.
        ''' VB Int rounds down, so 90.7 seconds gives 90 and -0.5 gives -1. A null end date throws,
        ''' and a span above Integer.MaxValue seconds (about 68 years) fails in Integer.Parse;
        ''' callers catch both.
        ''' </summary>
        Public Function GetTotalElapsedTime(startDate As DateTimeOffset, enddate As DateTimeOffset?) As Integer
            Return Integer.Parse(Int((enddate.Value.LocalDateTime - startDate.LocalDateTime).TotalSeconds).ToString)
        End Function

        ''' <summary>
        ''' Working seconds between two instants as counted by CalcPrazo for the process, step and
        ''' location calendar, with the start set as its base date. Step 0 is used for whole-process
        ''' time. The result is rounded down like GetTotalElapsedTime, and a null end date throws.
        ''' </summary>
        Friend Function GetWorkElapsedTime(processId As Integer, stepId As Integer, locationId As Integer, startDate As DateTimeOffset, enddate As DateTimeOffset?) As Integer
            Return Integer.Parse(Int(New CalcPrazo(processId, stepId, locationId, Nothing) With {.BaseDate = startDate.LocalDateTime}.ElapsedTime(enddate.Value.LocalDateTime).Time.TotalSeconds).ToString)
        End Function

        ''' <summary>
        ''' Same calculator setup as GetWorkElapsedTime, but returns the whole TimePeriod instead of
        ''' reducing it to seconds.
        ''' </summary>
        Friend Function GetWorkElapsedData(processId As Integer, stepId As Integer, locationId As Integer, startDate As DateTimeOffset, enddate As DateTimeOffset?) As CalcPrazo.TimePeriod
            Dim processPeriodCalculator As New CalcPrazo(processId, stepId, locationId, Nothing) With {.BaseDate = startDate.LocalDateTime}
            Return processPeriodCalculator.ElapsedTime(enddate.Value.LocalDateTime)
        End Function

#End Region

#Region "Dashboard"

        ''' <summary>
        ''' Dashboard reader using cache-aside. The key is built from the root name and the
        ''' arguments; on a miss, the stored procedure result is fetched and saved. When caching is
        ''' disabled, every call goes to the database. The cached Object is converted back to the
        ''' declared sequence type on return.
        ''' </summary>
        Friend Function ListStepsTime(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StepsExec)
            Dim ck = GetCacheKey("DashListStepsTime", startDate, endDate, processIds)
            Dim result = GetFromCache(ck)
            If result Is Nothing Then
                result = DBContext.ListProcedure(Of StepsExec)(GetParameters(startDate, endDate, processIds), Library.CacheManagement.CacheType.Application)
                ' A Nothing result is saved too, but reads as a miss, so an empty procedure result
                ' is fetched again on every call.
                SaveToCache(ck, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same cache-aside pattern as ListStepsTime, using its own key root so results of
        ''' different queries never share an entry.
        ''' </summary>
        Friend Function ListStepsReexec(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StepsReexec)
            Dim ck = GetCacheKey("DashListStepsReexec", startDate, endDate, processIds)
            Dim result = GetFromCache(ck)
            If result Is Nothing Then
                result = DBContext.ListProcedure(Of StepsReexec)(GetParameters(startDate, endDate, processIds), Library.CacheManagement.CacheType.Application)
                SaveToCache(ck, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same cache-aside pattern for started-item counts, with its own key root.
        ''' </summary>
        Friend Function ListStartedItems(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of StartedItems)
            Dim ck = GetCacheKey("DashListStartedItems", startDate, endDate, processIds)
            Dim result = GetFromCache(ck)
            If result Is Nothing Then
                result = DBContext.ListProcedure(Of StartedItems)(GetParameters(startDate, endDate, processIds), Library.CacheManagement.CacheType.Application)
                SaveToCache(ck, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same cache-aside pattern for closed-item counts, with its own key root.
        ''' </summary>
        Friend Function ListClosedItems(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ClosedItems)
            Dim ck = GetCacheKey("DashListClosedItems", startDate, endDate, processIds)
            Dim result = GetFromCache(ck)
            If result Is Nothing Then
                result = DBContext.ListProcedure(Of ClosedItems)(GetParameters(startDate, endDate, processIds), Library.CacheManagement.CacheType.Application)
                SaveToCache(ck, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds the procedure parameters. A missing start becomes 1900-01-01 and a missing end
        ''' becomes 3000-01-01, so open ranges cover everything. Process ids are sent as one
        ''' comma-separated string, for example {3, 5, 8} becomes "3,5,8", and "0" is sent when none
        ''' are given.
        ''' </summary>
        Private Function GetParameters(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional processIds As IEnumerable(Of Integer) = Nothing) As Dictionary(Of String, Object)
            If Not startDate.HasValue OrElse Not startDate.HasValue Then startDate = New DateTime(1900, 1, 1)
            If Not endDate.HasValue OrElse Not endDate.HasValue Then endDate = New DateTime(3000, 1, 1)
            Dim processList = "0"
            If processIds IsNot Nothing AndAlso processIds.Any Then : processList = String.Join(",", processIds) : End If
            Return New Dictionary(Of String, Object) From {{"@STARTDATE", startDate}, {"@ENDDATE", endDate}, {"@PROCESSIDS", processList}}
        End Function

#End Region

#Region "Cache"

        ''' <summary>
        ''' Cache lifetime comes from a configured timespan and defaults to one minute when the
        ''' setting is absent. A configured zero turns caching off through HasCache.
        ''' </summary>
        Friend Function GetCacheTimespan() As TimeSpan
            Dim configValue = Tools.Dados.GetTimespanFromConfig("Lorvavex.Analytics.CacheTime")
            If configValue.HasValue Then
                Return configValue.Value
            Else
                Return New TimeSpan(0, 1, 0)
            End If
        End Function

        ''' <summary>
        ''' Reads the configuration on every call, so a change to the setting takes effect without
        ''' restarting.
        ''' </summary>
        Private Function HasCache() As Boolean
            Return GetCacheTimespan().TotalSeconds > 0
        End Function

        ''' <summary>
        ''' Key for the dashboard readers. It applies the same date and process-list defaults as
        ''' GetParameters, so a call with Nothing and one with the explicit defaults share an entry.
        ''' Example: root "DashListStepsTime" with ids {3, 5} gives
        ''' "AnalyticsCache.DashListStepsTime.&lt;start&gt;.&lt;end&gt;.3,5", with dates in
        ''' DateTime.ToString form.
        ''' </summary>
        Friend Function GetCacheKey(rootValue As String, startDate As DateTime?, endDate As DateTime?, processIds As IEnumerable(Of Integer)) As String
            If Not startDate.HasValue OrElse Not startDate.HasValue Then startDate = New DateTime(1900, 1, 1)
            If Not endDate.HasValue OrElse Not endDate.HasValue Then endDate = New DateTime(3000, 1, 1)
            Dim processList = "0"
            If processIds IsNot Nothing AndAlso processIds.Any Then : processList = String.Join(",", processIds) : End If
            Return String.Format("AnalyticsCache.{0}.{1}.{2}.{3}", rootValue, startDate, endDate, processList)
        End Function

        ''' <summary>
        ''' Key for paged, filtered list queries. It is built in two parts: filter values first,
        ''' then paging, ordering and current-user values. Including the user id keeps one user's
        ''' cached page from being served to another.
        ''' </summary>
        Friend Function GetCacheKey(rootValue As String, filterId As Integer, filterId2 As Integer, name As String, filterDateStart As Date?, filterDateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As String
            'Adjust null end and close dates to initial/final values
            If Not filterDateEnd.HasValue OrElse Not filterDateEnd.HasValue Then
                ' filterDateStart gets no default, so a missing start appears as "-" through
                ' GetDateKey, while a missing end or close date appears as the fixed bound date.
                filterDateEnd = New Date(3000, 1, 1)
            End If
            If Not closeDateStart.HasValue OrElse Not closeDateStart.HasValue Then
                closeDateStart = New Date(1900, 1, 1)
            End If
            If Not closeDateEnd.HasValue OrElse Not closeDateEnd.HasValue Then
                closeDateEnd = New Date(3000, 1, 1)
            End If
            Dim filterKeyValue As String = String.Format("AnalyticsCache.{0}.{1}.{2}.{3}.{4}.{5}.{6}.{7}", rootValue, filterId, filterId2, name, GetDateKey(filterDateStart), GetDateKey(filterDateEnd), GetDateKey(closeDateStart), GetDateKey(closeDateEnd))
            Return String.Format("{0}.{1}.{2}.{3}.{4}.{5}.{6}.{7}", filterKeyValue, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)
        End Function

        ''' <summary>
        ''' Missing dates become "-" so that absent and present values produce distinct key
        ''' segments.
        ''' </summary>
        Private Function GetDateKey(dateInfo As Date?) As String
            If Not dateInfo.HasValue OrElse Not dateInfo.HasValue Then
                Return "-"
            Else
                Return dateInfo.ToString
            End If
        End Function

        ''' <summary>
        ''' Expiry is the configured lifetime rounded to whole seconds with CInt, for example 90
        ''' seconds for a 1.5-minute setting. Nothing is stored while caching is disabled.
        ''' </summary>
        Friend Sub SaveToCache(cacheKey As String, cacheContent As Object)
            If HasCache() Then
                Library.CacheManagement.SaveToCache(cacheKey, cacheContent, CInt(GetCacheTimespan().TotalSeconds), Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when caching is disabled, which callers treat as a miss.
        ''' </summary>
        Friend Function GetFromCache(cacheKey As String) As Object
            If Not HasCache() Then
                Return Nothing
            Else
                Return Library.CacheManagement.GetFromCache(cacheKey)
            End If
        End Function

#End Region

    End Module

End Namespace
