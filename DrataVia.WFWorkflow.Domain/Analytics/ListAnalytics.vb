' Builds the analytics list views for processes, steps, roles, users and single requests as sorted
' sequences of item objects. Each List method checks a cache entry keyed on all its arguments,
' else turns them into a filter tree, fetches rows through AnalyticsManager, either groups them
' into counted items with SLA buckets or converts each row with ToReqDetailItem, then sorts with a
' Dynamic LINQ order string and caches the result. AddEmptySLAS pads and balances the buckets,
' ToReqDetailItem derives due-date and elapsed figures through GetDateDiff, and the user helpers
' resolve ids to users. Empty results come back as Nothing and are not cached.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Linq.Dynamic.Core
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Analytics.List
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace Analytics
''' <summary>
''' Holds only Shared members and no fields, so each call works from its arguments, the
''' AnalyticsManager cache and the lookups it makes; the class itself keeps nothing between calls.
''' </summary>
Public Class ListAnalytics

    ''' <summary>
    ''' Returns one ProcessItem per process with analytics rows passing the filters, carrying active
    ''' and closed counts, the owners and the SLA split; Nothing when a name matches no managed
    ''' process or when no rows come back.
    ''' </summary>
    Public Shared Function ListProcesses(name As String, createDateStart As Date?, createDateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ProcessItem)

        ' Every argument, currentUserId included, goes into the key, so different users or sort
        ' orders never share an entry; the id and paging slots this method lacks are filled with
        ' 0. The key is built before the sort string is changed below, so it holds the caller's
        ' raw value.
        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListProcesses", 0, 0,
                            name, createDateStart, createDateEnd,
                            closeDateStart, closeDateEnd, includeActive, includeClosed,
                            orderbyPropertyName, orderbyAscending, 0, 0, currentUserId)

        ' A hit returns the sorted sequence saved at the end of an earlier call and nothing below
        ' runs, so newer rows are not seen while that entry is still returned.
        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ProcessItem))
        End If

        ' The sort string goes to Dynamic LINQ OrderBy at the end, so it must name a property of
        ' ProcessItem; Nothing falls back to the process name.
        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "ProcessName"
        End If

        ' Descending order is written into the string itself, e.g. "ClosedItemsCount" becomes
        ' "ClosedItemsCount DESC", which Dynamic LINQ parses.
        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' Id > 0 is the root node; each optional condition below is added to its AndFilter, so all
        ' of them must hold together.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("Id", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThan, 0, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            ' The name match runs in memory over the whole process list, case-insensitively, and
            ' also keeps only processes the current user manages; IsManager lets user id 0 see
            ' all. With no name given, this step and its manager check are skipped.
            Dim procIds = Processo.List(0, False).Where(Function(p) p.Nome.ToLower.Contains(name.ToLower) AndAlso IsManager(currentUserId, p.Gestores)).Select(Function(p) p.Id)

            If procIds IsNot Nothing AndAlso procIds.Any Then
                ' The In expression takes an ArrayList, so the matching ids are copied into one.
                Dim listaIds As New ArrayList
                listaIds.AddRange(procIds.ToArray)
                fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", listaIds, False)))
            Else
                ' No matching process means no row could pass, so the method stops here; this
                ' result is not cached.
                Return Nothing
            End If
        End If

        ' Creation dates bound StartDate inclusively; New DateTimeOffset(Date) takes the offset
        ' from the Date's Kind, using the local offset for Local or Unspecified values.
        If createDateStart.HasValue AndAlso createDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(createDateStart.Value), True)))
        End If

        If createDateEnd.HasValue AndAlso createDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(createDateEnd.Value), True)))
        End If

        ' Close-date bounds are added only when includeClosed is set; otherwise the close-date
        ' arguments leave the filter unchanged, though they still form part of the cache key.
        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        ' The filter and both include flags are passed on together; each returned row carries the
        ' ProcessId, Closed and SLAValue read below.
        Dim pS = AnalyticsManager.ListProcessAnalytics(fi, includeActive, includeClosed)

        If pS IsNot Nothing AndAlso pS.Any Then

            Dim processList As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.ProcessItem)

            ' Groups are keyed by process id; Count is that process's row count and becomes the
            ' base of its SLA percentages.
            For Each grp In From s In pS Group s By processId = s.ProcessId Into Group Select processId, Count = Group.Count()

                ' Keeps one entry per process id.
                If Not processList.Any(Function(p) p.ProcessId = grp.processId) Then

                    ' Active and closed counts split the group's rows on the Closed flag, so
                    ' together they equal the group count.
                    Dim activeCount = Aggregate r In pS Where r.ProcessId = grp.processId AndAlso Not r.Closed Into Count

                    Dim closedCount = Aggregate r In pS Where r.ProcessId = grp.processId AndAlso r.Closed Into Count

                    Dim totalItens As Integer = grp.Count()

                    ' An Id of 0 from GetInfo is treated as a missing process, and that process is
                    ' left out of the list without any alert.
                    Dim processInfo = Processo.GetInfo(grp.processId)

                    If processInfo.Id <> 0 Then

                        Dim pI As New DrataVia.WFWorkflow.Objects.Analytics.List.ProcessItem With
                    {.ProcessId = grp.processId, .ProcessName = processInfo.Nome, .ActiveItemsCount = activeCount,
                    .ClosedItemsCount = closedCount, .ProcessOwners = GetUsers(processInfo.Gestores)}

                        Dim sls = New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

                        ' Rows of this process are bucketed by SLAValue. Example: 10 rows, 3 with
                        ' value 2 and 7 with value 5, give buckets of 30 and 70 percent.
                        For Each grpSla In From r In pS Where r.ProcessId = grp.processId Group r By slavalue = r.SLAValue Into Group Select slavalue, Count = Group.Count()


                            ' A zero SLAValue converts to False in the If, so such rows take the
                            ' default SLA's name and colour while the bucket's Value stays 0.
                            Dim slaInfo As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetDefault()
                            If grpSla.slavalue Then
                                slaInfo = EtapaSla.GetInfo(grpSla.slavalue)
                            End If

                            sls.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With
                            {.Color = slaInfo.Cor, .Count = grpSla.Count, .Name = slaInfo.Nome, .Value = grpSla.slavalue, .Percentage = CDbl(grpSla.Count) / CDbl(totalItens) * 100})

                        Next

                        ' AddEmptySLAS needs a non-empty list; every group has at least one row,
                        ' so sls holds at least one bucket here.
                        pI.SLAValues = AddEmptySLAS(sls)

                        processList.Add(pI)

                    End If

                End If

            Next

            ' The list is wrapped as a queryable so the string sort can be applied; the sort runs
            ' each time the result is enumerated, also when it is read back from the cache. A sort
            ' name that is not a ProcessItem property makes Dynamic LINQ throw before anything is
            ' cached.
            Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ProcessItem) = processList.AsQueryable().OrderBy(orderbyPropertyName)
            AnalyticsManager.SaveToCache(cacheKey, orderedList)
            Return orderedList
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Completes a bucket list with a zero entry for each defined SLA that has no rows, and
    ''' rewrites the last bucket's percentage so the rounded figures total 100; it changes and
    ''' returns the list it receives.
    ''' </summary>
    Private Shared Function AddEmptySLAS(baseSLA As List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)) As List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

        ' The last bucket in group order takes the remainder; Last throws on an empty list.
        Dim lastSLA As DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult = baseSLA.Select(Function(s) s).Last()

        ' completed holds what is left of 100 after the other buckets' rounded percentages are
        ' taken off.
        Dim completed As Integer = 100

        ' Each SLA from List is matched to a bucket by Value; buckets whose Value matches no SLA
        ' from List are neither padded nor subtracted from completed.
        For Each sl As DrataVia.WFWorkflow.Objects.EtapaSla In EtapaSla.List()
            Dim s1 As DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult = (From s In baseSLA Where s.Value = sl.Id Select s).FirstOrDefault()
            If s1 Is Nothing Then
                baseSLA.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {.Color = sl.Cor, .Count = 0, .Percentage = 0, .Name = sl.Nome, .Value = sl.Id})
            Else
                If s1.Value <> lastSLA.Value Then
                    ' CInt rounds to the nearest whole number, halves to even. Example: three
                    ' buckets of 33.33 give 100 - 33 - 33 = 34 for the last one, so the shown
                    ' figures add up to 100.
                    completed = completed - CInt(s1.Percentage)
                    ' When rounding pushes the sum past 100, the remainder is held at 0 instead of
                    ' going negative.
                    If completed < 1 Then

                        completed = 0

                    End If
                End If
            End If
        Next

        ' Removing and re-adding moves the last bucket behind the zero entries appended in the
        ' loop, and its Percentage becomes the whole-number remainder.
        baseSLA.Remove(lastSLA)

        lastSLA.Percentage = completed

        baseSLA.Add(lastSLA)

        Return baseSLA

    End Function

    ''' <summary>
    ''' Returns one StepItem per step with execution count, distinct item count, assigned users,
    ''' owners and SLA split, optionally limited to one process; Nothing when no rows come back.
    ''' </summary>
    Public Shared Function ListSteps(processId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.StepItem)

        ' The process id fills the first id slot of the key, keeping results for different
        ' processes apart.
        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListSteps", processId, 0,
                            name, execDateStart, execdateEnd,
                            closeDateStart, closeDateEnd, includeActive, includeClosed,
                            orderbyPropertyName, orderbyAscending, 0, 0, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of StepItem))
        End If

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "StepName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If


        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("Id", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThan, 0, True))

        ' A non-zero processId converts to True. With 0 the rows span all processes and the name
        ' is not applied at all, since step names are only looked up within one process.
        If processId Then

            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processId, True)))

            If Not String.IsNullOrWhiteSpace(name) Then
                ' Step names are matched in memory, case-insensitively, against the steps of that
                ' process; the matching ids become an In condition on StepId.
                Dim stepIds = EtapaProcesso.List(processId, Nothing).Where(Function(p) p.Nome.ToLower.Contains(name.ToLower)).Select(Function(p) p.Id)

                ' If no step name matches, the method returns Nothing, as ListProcesses does in
                ' that case.
                If stepIds IsNot Nothing AndAlso stepIds.Any Then
                    Dim listaIds As New ArrayList
                    listaIds.AddRange(stepIds.ToArray)
                    fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("StepId", listaIds, False)))
                Else
                    Return Nothing
                End If
            End If
        End If

        ' Execution dates bound each row's StartDate, the same way creation dates do for
        ' processes.
        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        ' Rows here are step executions; one item can pass a step several times, which is why two
        ' separate counts are kept below.
        Dim pS = AnalyticsManager.ListStepAnalytics(fi, includeActive, includeClosed)

        If pS IsNot Nothing AndAlso pS.Any Then

            Dim processList As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.StepItem)

            For Each grp In From s In pS Group s By stepId = s.StepId Into Group Select stepId, Count = Group.Count()


                If Not processList.Any(Function(p) p.StepId = grp.stepId) Then

                    ' Distinct ItemWorkflowId values within the step give ItemsCount, while
                    ' totalItens counts every execution. Example: item A passing twice and item B
                    ' once give ItemsCount 2 and ExecutionCount 3.
                    Dim distinctItems As Integer = (From s In pS Where s.StepId = grp.stepId Group s By itemId = s.ItemWorkflowId Into Group Select itemId).Count()

                    Dim totalItens As Integer = grp.Count()

                    Dim stepInfo = EtapaProcesso.GetInfo(grp.stepId, Nothing)

                    If stepInfo IsNot Nothing Then

                        ' Assigned users are fetched with the same active and closed flags as the
                        ' list, but per step id only, so the name and date filters do not narrow
                        ' them.
                        Dim pI As New DrataVia.WFWorkflow.Objects.Analytics.List.StepItem With
                    {.ExecutionCount = totalItens, .ItemsCount = distinctItems, .ProcessId = stepInfo.ProcessoId, .StepId = grp.stepId,
                    .StepAssignedUsers = GetStepUsers(stepInfo.Id, includeActive, includeClosed), .StepOwners = GetUsers(stepInfo.Gestores), .StepName = stepInfo.Nome}

                        Dim sls = New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

                        ' Percentages here use all executions of the step as the base, not the
                        ' distinct item count.
                        For Each grpSla In From r In pS Where r.StepId = grp.stepId Group r By slavalue = r.SLAValue Into Group Select slavalue, Count = Group.Count()


                            Dim slaInfo As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetDefault()
                            If grpSla.slavalue Then
                                slaInfo = EtapaSla.GetInfo(grpSla.slavalue)
                            End If

                            sls.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {.Color = slaInfo.Cor, .Count = grpSla.Count, .Name = slaInfo.Nome, .Value = grpSla.slavalue, .Percentage = CDbl(grpSla.Count) / CDbl(totalItens) * 100})

                        Next

                        pI.SLAValues = AddEmptySLAS(sls)

                        processList.Add(pI)
                    Else
                        ' A step id present in the rows but with no step definition is raised as a
                        ' monitoring alert and left out; the other steps are still listed.
                        Monitoring.Events.Raise(Monitoring.EventTypes.Alert, "Analytics.ListSteps", String.Format("Step {0} not found !", grp.stepId), Monitoring.EventCodes.wfAlertaItem0, Nothing)
                    End If
                End If

            Next

            ' StepItem properties are the valid sort names here, with StepName when none is given.
            Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.StepItem) = processList.AsQueryable().OrderBy(orderbyPropertyName)
            AnalyticsManager.SaveToCache(cacheKey, orderedList)
            Return orderedList
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one detail row per analytics row of a single step, each built by ToReqDetailItem;
    ''' Nothing when nothing matches.
    ''' </summary>
    Public Shared Function ListRequestsbyStep(stepId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?,
                    includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String,
                    orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem)


        ' The step id and both paging values are part of this key along with the filters and sort.
        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListRequestsbyStep", stepId, 0, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem))
        End If


        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "ItemName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' The step id is the root condition, so every other condition narrows that step's rows.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("StepId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, stepId, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            ' The name is sent to the data layer as a Like pattern wrapped in %, giving a contains
            ' match on ItemName.
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If


        ' Rows come back typed as AnalyticsItemDetailsBase and are handed to ToReqDetailItem as
        ' IAnalyticDetails.
        Dim items As IEnumerable(Of AnalyticsItemDetailsBase) = AnalyticsManager.ListDetailItems(fi, includeActive, includeClosed)

        If items IsNot Nothing AndAlso items.Any Then


            ' Conversion runs row by row and each call makes several lookups (SLAs, owner,
            ' settings, working-time spans, assigned users), so the cost grows with the row count.
            Dim sr As DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem() = (From r In items Select ToReqDetailItem(r)).ToArray()

            If Not sr Is Nothing AndAlso sr.Any Then


                ' The whole array is sorted, by ItemName when no sort name is given.
                Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
                AnalyticsManager.SaveToCache(cacheKey, orderedList)
                Return orderedList

            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one RoleItem per role found in the role analytics rows, with attached and unattached
    ''' counts, the role's users and the SLA split; Nothing when no rows come back.
    ''' </summary>
    Public Shared Function ListRoles(name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.RoleItem)


        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListRoles", 0, 0, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, 0, 0, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.RoleItem))
        End If

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "RoleName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' StatId > 0 is the root condition here; the name narrows on RoleName as a contains
        ' pattern.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("StatId", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThan, 0, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("RoleName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        Dim items = AnalyticsManager.ListRoleAnalytics(fi, includeActive, includeClosed)

        If items IsNot Nothing AndAlso items.Any Then

            Dim sr As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.RoleItem)

            ' Rows are grouped by RoleId; the group count is both the total split into attached
            ' and unattached and the base of the SLA percentages.
            For Each grp In From s In items Group s By rolId = s.RoleId Into Group Select rolId, Count = Group.Count()

                If Not sr.Any(Function(p) p.RoleId = grp.rolId) Then

                    ' A row counts as attached when its AttachedUserId is above 0, and the rest of
                    ' the group is unattached. Example: 8 rows with 5 attached give 5 and 3.
                    Dim attachedCount As Integer = Aggregate r In items Where r.RoleId = grp.rolId And r.AttachedUserId > 0 Into Count

                    Dim unattachedCount = grp.Count - attachedCount

                    ' Only the first row's RoleName is used for the whole role.
                    Dim roleInfo = (From r In items Where r.RoleId = grp.rolId Select r).First()

                    Dim rI As New DrataVia.WFWorkflow.Objects.Analytics.List.RoleItem With
                {.RoleId = grp.rolId, .RoleName = roleInfo.RoleName, .AttachedItemCount = attachedCount,
                .UnattachedItemCount = unattachedCount}

                    ' Users come from a separate per-role query that takes just the role id and
                    ' the two flags, so the name and date filters do not narrow this list.
                    Dim users = AnalyticsManager.ListRoleUsersAnalytics(grp.rolId, includeActive, includeClosed)

                    If users IsNot Nothing AndAlso users.Any Then
                        ' Users stays unset when that query is empty, and GetUsers itself returns
                        ' Nothing when no id resolves to a user.
                        rI.Users = GetUsers((From u In users Select u.UserId).ToArray)
                    End If

                    Dim sl = New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

                    For Each grpSla In From r In items Where r.RoleId = grp.rolId Group r By slavalue = r.SLAValue Into Group Select slavalue, Count = Group.Count()


                        Dim slaInfo As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetDefault()
                        If grpSla.slavalue Then
                            slaInfo = EtapaSla.GetInfo(grpSla.slavalue)
                        End If

                        sl.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {.Color = slaInfo.Cor, .Count = grpSla.Count, .Name = slaInfo.Nome, .Value = grpSla.slavalue, .Percentage = CDbl(grpSla.Count) / CDbl(grp.Count) * 100})

                    Next

                    rI.SLAValues = AddEmptySLAS(sl)

                    sr.Add(rI)

                End If

            Next

            Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.RoleItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
            AnalyticsManager.SaveToCache(cacheKey, orderedList)
            Return orderedList
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one UserItem per user with rows in one role, keeping only users IsUserInRoles still
    ''' places in the role and whose first row has an attached id or an active flag.
    ''' </summary>
    Public Shared Function ListRoleUsers(roleId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem)

        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListRoleUsers", roleId, 0, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, 0, 0, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem))
        End If


        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "UserName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' The role id is the root condition; the name narrows on UserName as a contains pattern.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("RoleId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, roleId, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        Dim users1 = AnalyticsManager.ListAnalyticsUsers(fi, includeActive, includeClosed)

        If users1 IsNot Nothing AndAlso users1.Any Then

            RoleManager.RoleManagement.GetRole(roleId)

            Dim sr As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem)

            ' Grouped by UserId; totalItens is the user's row count within the role and the base
            ' of the SLA percentages.
            For Each grp In From s In users1 Group s By usrId = s.UserId Into Group Select usrId, Count = Group.Count()

                If Not sr.Any(Function(p) p.UserId = grp.usrId) Then

                    Dim totalItens As Integer = grp.Count()

                    ' Rows with a non-zero AttachedUserId count as attached, and unattached is the
                    ' remainder of totalItens.
                    Dim attachedCount As Integer = Aggregate r In users1 Where r.UserId = grp.usrId And r.AttachedUserId <> 0 Into Count

                    Dim unattachedCount = totalItens - attachedCount


                    ' The first row of the user's group supplies UserId, UserName and the flags
                    ' tested below.
                    Dim userInfo = (From r In users1 Where r.UserId = grp.usrId Select r).First()

                    ' Membership is checked against the role at call time, using the id read back
                    ' through UserInfoManager, so a user no longer in the role is left out even
                    ' though rows exist.
                    If AccessManagement.Security.IsUserInRoles(AdvancedManagement.UserInfoManager.GetUser(grp.usrId).Id.ToString, roleId.ToString()) Then
                        ' A non-zero AttachedUserId converts to True, so the user is kept when the
                        ' first row has an attached user or the user is active, and dropped
                        ' otherwise.
                        If userInfo.AttachedUserId OrElse userInfo.UserActive Then

                            Dim rI As New DrataVia.WFWorkflow.Objects.Analytics.List.UserItem With
                        {.UserId = userInfo.UserId, .UserName = userInfo.UserName, .AttachedItemCount = attachedCount,
                        .UnattachedItemCount = unattachedCount}

                            Dim sl = New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

                            For Each grpSla In From r In users1 Where r.UserId = grp.usrId Group r By slavalue = r.SLAValue Into Group Select slavalue, Count = Group.Count()

                                Dim slaInfo As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetDefault()
                                If grpSla.slavalue Then
                                    slaInfo = EtapaSla.GetInfo(grpSla.slavalue)
                                End If

                                sl.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult() With {.Color = slaInfo.Cor, .Count = grpSla.Count, .Name = slaInfo.Nome, .Value = grpSla.slavalue, .Percentage = CDbl(grpSla.Count) / CDbl(totalItens) * 100})

                            Next

                            rI.SLAValues = AddEmptySLAS(sl)

                            sr.Add(rI)


                        End If
                    End If
                End If

            Next

            Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
            AnalyticsManager.SaveToCache(cacheKey, orderedList)
            Return orderedList

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same per-user counting as ListRoleUsers but over all roles and without the membership or
    ''' activity check; Nothing when no rows come back.
    ''' </summary>
    Public Shared Function ListUsers(name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem)


        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListUsers", 0, 0, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, 0, 0, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem))
        End If

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "UserName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' StatId > 0 is the root condition; the name narrows on UserName.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("StatId", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThan, 0, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        Dim users1 = AnalyticsManager.ListAnalyticsUsers(fi, includeActive, includeClosed)

        If users1 IsNot Nothing AndAlso users1.Any Then

            Dim sr As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem)

            ' A user's rows from every role fall into one group, so counts and percentages cover
            ' all of that user's rows.
            For Each grp In From s In users1 Group s By usrId = s.UserId Into Group Select usrId, Count = Group.Count()

                If Not sr.Any(Function(p) p.UserId = grp.usrId) Then

                    Dim totalItens As Integer = grp.Count()

                    Dim attachedCount As Integer = Aggregate r In users1 Where r.UserId = grp.usrId And r.AttachedUserId <> 0 Into Count

                    Dim unattachedCount = totalItens - attachedCount


                    Dim userInfo = (From r In users1 Where r.UserId = grp.usrId Select r).First()

                    Dim rI As New DrataVia.WFWorkflow.Objects.Analytics.List.UserItem With
                {.UserId = userInfo.UserId, .UserName = userInfo.UserName, .AttachedItemCount = attachedCount,
                .UnattachedItemCount = unattachedCount}

                    Dim sl = New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

                    ' Example: 4 rows, 1 with SLA 3 and 3 with SLA 4, give 25 and 75 percent
                    ' before AddEmptySLAS adds zero entries for the other SLAs.
                    For Each grpSla In From r In users1 Where r.UserId = grp.usrId Group r By slavalue = r.SLAValue Into Group Select slavalue, Count = Group.Count()

                        Dim slaInfo As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetDefault()
                        If grpSla.slavalue Then
                            slaInfo = EtapaSla.GetInfo(grpSla.slavalue)
                        End If

                        sl.Add(New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {.Color = slaInfo.Cor, .Count = grpSla.Count, .Name = slaInfo.Nome, .Value = grpSla.slavalue, .Percentage = CDbl(grpSla.Count) / CDbl(totalItens) * 100})

                    Next

                    rI.SLAValues = AddEmptySLAS(sl)

                    sr.Add(rI)

                End If

            Next

            Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.UserItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
            AnalyticsManager.SaveToCache(cacheKey, orderedList)
            Return orderedList


        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns detail rows for one user within one role, each built by ToReqDetailItem; both ids go
    ''' into the key and into the filter.
    ''' </summary>
    Public Shared Function ListRequestsbyRoleUsers(roleId As Integer, userId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem)

        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListRequestsbyRoleUsers", roleId, userId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem))
        End If

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "ItemName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("RoleId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, roleId, True))

        ' Role and user conditions must both hold, so the user's rows under other roles are
        ' excluded.
        fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, userId, True)))

        If Not String.IsNullOrWhiteSpace(name) Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        ' User analytics rows are converted by the same ToReqDetailItem used for step detail rows,
        ' through the IAnalyticDetails interface.
        Dim items As IEnumerable(Of AnalyticsUsersBase) = AnalyticsManager.ListAnalyticsUsers(fi, includeActive, includeClosed)

        If items IsNot Nothing AndAlso items.Any Then

            Dim sr As DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem() = (From r In items Select ToReqDetailItem(r)).ToArray()

            If Not sr Is Nothing AndAlso sr.Any Then

                Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
                AnalyticsManager.SaveToCache(cacheKey, orderedList)
                Return orderedList

            End If

        End If

        Return Nothing


    End Function

    ''' <summary>
    ''' Works like ListRequestsbyRoleUsers across all roles: the only fixed condition is the user
    ''' id, which sits in the key's second id slot.
    ''' </summary>
    Public Shared Function ListRequestsbyUser(userId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem)

        Dim cacheKey As String = AnalyticsManager.GetCacheKey("ListRequestsbyUser", 0, userId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)

        Dim result = AnalyticsManager.GetFromCache(cacheKey)

        If result IsNot Nothing Then
            Return CType(result, IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem))
        End If

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "ItemName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        ' The user id is the root condition, and the name narrows on ItemName.
        Dim fi = Filter.CreateFilter(Expressions.CreateFilter("UserId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, userId, True))

        If Not String.IsNullOrWhiteSpace(name) Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ItemName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True)))
        End If

        If execDateStart.HasValue AndAlso execDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(execDateStart.Value), True)))
        End If

        If execdateEnd.HasValue AndAlso execdateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("StartDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(execdateEnd.Value), True)))
        End If

        If includeClosed AndAlso closeDateStart.HasValue AndAlso closeDateStart.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, New DateTimeOffset(closeDateStart.Value), True)))
        End If

        If includeClosed AndAlso closeDateEnd.HasValue AndAlso closeDateEnd.HasValue Then
            fi.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EndDate", DMPAttributes.Interfaces.IListFilter.CompareType.LessThanEqual, New DateTimeOffset(closeDateEnd.Value), True)))
        End If

        Dim items As IEnumerable(Of AnalyticsUsersBase) = AnalyticsManager.ListAnalyticsUsers(fi, includeActive, includeClosed)

        If items IsNot Nothing AndAlso items.Any Then

            Dim sr As DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem() = (From r In items Select ToReqDetailItem(r)).ToArray()

            If Not sr Is Nothing AndAlso sr.Any Then

                Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
                AnalyticsManager.SaveToCache(cacheKey, orderedList)
                Return orderedList

            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds detail rows either by workflow item id or by item name, without reading or writing the
    ''' cache, so each call queries and converts afresh.
    ''' </summary>
    Public Shared Function FindItems(itemWorkflowId As Integer, name As String, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem)

        If orderbyPropertyName Is Nothing Then
            orderbyPropertyName = "ItemName"
        End If

        If Not orderbyAscending Then
            orderbyPropertyName = String.Format("{0} DESC", orderbyPropertyName)
        End If

        Dim fi As DMPAttributes.FilterItem
        ' A non-zero id converts to True and wins, and the name is then ignored; with id 0 the
        ' name is matched as a contains pattern on ItemName.
        If itemWorkflowId Then
            fi = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemWorkflowId, True))
        Else
            fi = Filter.CreateFilter(Expressions.CreateFilter("ItemName", DMPAttributes.Interfaces.IListFilter.CompareType.Like, String.Format("%{0}%", name), True))
        End If

        ' No date conditions apply here; only the two include flags go along with the filter.
        Dim items As IEnumerable(Of AnalyticsItemDetailsBase) = AnalyticsManager.ListDetailItems(fi, includeActive, includeClosed)

        If items IsNot Nothing AndAlso items.Any Then

            Dim sr As DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem() = (From r In items Select ToReqDetailItem(r)).ToArray()

            If Not sr Is Nothing AndAlso sr.Any Then

                Dim orderedList As IOrderedQueryable(Of DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem) = sr.AsQueryable().OrderBy(orderbyPropertyName)
                Return orderedList

            End If


        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' User id 0 is allowed everything; otherwise the access list is passed as the role list to
    ''' isUserInRoles with the user id as text.
    ''' </summary>
    Public Shared Function IsManager(userId As Integer, accessList As String) As Boolean
        If userId = 0 Then
            Return True
        Else
            Return AccessManagement.Security.isUserInRoles(userID.ToString(), accessList)
        End If
    End Function

    ''' <summary>
    ''' Resolves an access list to user ids through GetUserIds, then to user objects through the
    ''' overload below.
    ''' </summary>
    Public Shared Function GetUsers(accessList As String) As IEnumerable(Of DrataVia.Objects.User)
        Return GetUsers(AccessManagement.Security.GetUserIds(accessList))
    End Function

    ''' <summary>
    ''' Ids of 0 are skipped, and lookups that return Nothing or an Id of 0 or below are dropped;
    ''' when nothing resolves the result is Nothing rather than an empty list, so callers test for
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetUsers(userIds As IEnumerable(Of Integer)) As IEnumerable(Of DrataVia.Objects.User)
        If userIds IsNot Nothing AndAlso userIds.Any Then
            Dim us As New List(Of DrataVia.Objects.User)
            For Each uid In userIds
                ' A zero id converts to False and is skipped.
                If uid Then
                    Dim u = UserManager.GetUser(uid.ToString, False)
                    If u IsNot Nothing AndAlso u.Id > 0 Then
                        us.Add(u)
                    End If
                End If
            Next

            If us.Any() Then
                Return us
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the users recorded against a step; unlike GetUsers it returns an empty list when
    ''' none are found and adds each GetUser result as returned.
    ''' </summary>
    Public Shared Function GetStepUsers(stepId As Integer, addActive As Boolean, addClosed As Boolean) As IEnumerable(Of DrataVia.Objects.User)

        Dim ret As New List(Of DrataVia.Objects.User)

        Dim usrs = AnalyticsManager.ListStepUsersAnalytics(stepId, addActive, addClosed)

        If usrs IsNot Nothing AndAlso usrs.Any Then
            For Each uid In usrs
                ret.Add(UserManager.GetUser(uid.ToString, False))
            Next

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Case-insensitive contains match on the user's full name; an unknown user gives False. name
    ''' must not be Nothing, since ToLower is called on it.
    ''' </summary>
    Public Shared Function IsSearchUser(userId As Integer, name As String) As Boolean
        Dim user = UserManager.GetUser(userID.ToString(), False)

        If user Is Nothing Then
            Return False
        Else
            Return user.FullName.ToLower.Contains(name.ToLower)
        End If
    End Function

    ''' <summary>
    ''' Builds a detail item from one analytics row: copies ids and names, resolves both SLAs and
    ''' the owner, then works out time to or past the process and step due dates, time spent in the
    ''' step, and the step's assigned users.
    ''' </summary>
    Public Shared Function ToReqDetailItem(itemInfo As IAnalyticDetails) As DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem


        ' Both SLA values are looked up directly, without the default SLA fallback used by the
        ' grouped lists.
        Dim stepSLA As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetInfo(itemInfo.SLAValue)
        Dim processSLA As DrataVia.WFWorkflow.Objects.EtapaSla = EtapaSla.GetInfo(itemInfo.ProcessSLAValue)


        ' ElapsedTime is first set from WorkTime and then replaced below by a computed span.
        Dim rItem As New DrataVia.WFWorkflow.Objects.Analytics.List.ReqDetailItem With
        {.ElapsedTime = itemInfo.WorkTime,
        .IsActive = Not itemInfo.Closed,
        .ItemName = itemInfo.ItemName,
        .ItemOwner = UserManager.GetUser(itemInfo.ItemOwner.ToString, False),
        .ItemWorkflowId = itemInfo.ItemWorkflowId,
        .ProcessId = itemInfo.ProcessId,
        .ProcessName = itemInfo.ProcessName,
        .ProcessSLAColor = processSLA.Cor,
        .ProcessSLAName = processSLA.Nome,
        .ProcessSLAValue = processSLA.Id,
        .StepId = itemInfo.StepId,
        .StepItemId = itemInfo.StepItemId,
        .StepName = itemInfo.StepName,
        .StepSLAColor = stepSLA.Cor,
        .StepSLAName = stepSLA.Nome,
        .StepSLAValue = stepSLA.Id,
        .IsReadOnly = itemInfo.IsReadOnly}

        With rItem

            ' IsStepActive follows EndDate, while IsActive above follows the Closed flag, so the
            ' two are set from different fields.
            .IsStepActive = Not itemInfo.EndDate.HasValue

            Dim dd As CalcPrazo.TimePeriod
            ' Due-date spans count working hours only when this setting is on; it defaults to
            ' False.
            Dim useWorkingHours As Boolean = DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Analytics.UseWorkingHours", False)

            ' The process due date is compared with the process end date when there is one, else
            ' with the current time; the earlier date is always passed first so the span is not
            ' negative, and delayed records which side of the due date the end falls on.
            If itemInfo.ProcessDueDate.HasValue AndAlso itemInfo.ProcessDueDate.HasValue Then

                Dim delayed As Boolean

                If itemInfo.ProcessEndDate.HasValue AndAlso itemInfo.ProcessEndDate.HasValue Then

                    ' An end date equal to the due date takes the delayed branch with a zero span.
                    If itemInfo.ProcessEndDate.Value < itemInfo.ProcessDueDate.Value Then

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.ProcessEndDate, itemInfo.ProcessDueDate, useWorkingHours)

                        delayed = False
                    Else

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.ProcessDueDate, itemInfo.ProcessEndDate, useWorkingHours)
                        delayed = True

                    End If
                Else

                    ' Example without working hours: a due date 3 days and 4 hours from now gives
                    ' ItemDaysToDueDate 3 and ItemTimeToDueDate 3.04:00.
                    If itemInfo.ProcessDueDate.Value > Now Then

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, Now, itemInfo.ProcessDueDate, useWorkingHours)
                        delayed = False
                    Else

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.ProcessDueDate, Now, useWorkingHours)
                        delayed = True

                    End If
                End If

                If delayed Then
                    .ItemDelayedTime = dd.Time
                    .ItemDelayedDays = dd.Days
                Else
                    .ItemTimeToDueDate = dd.Time
                    .ItemDaysToDueDate = dd.Days
                End If
            Else
                ' Without a process due date, minus one second and 0 days mark the time-to-due
                ' fields, and the delayed fields stay unset.
                .ItemTimeToDueDate = New TimeSpan(0, 0, -1)
                .ItemDaysToDueDate = 0
            End If


            ' The same comparison is made for the step's own due and end dates, filling the Step
            ' fields instead of the Item ones.
            If itemInfo.DueDate.HasValue AndAlso itemInfo.DueDate.HasValue Then

                Dim delayed As Boolean

                If itemInfo.EndDate.HasValue AndAlso itemInfo.EndDate.HasValue Then

                    If itemInfo.EndDate.Value < itemInfo.DueDate.Value Then

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.EndDate.Value, itemInfo.DueDate.Value, useWorkingHours)

                        delayed = False
                    Else

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.DueDate.Value, itemInfo.EndDate.Value, useWorkingHours)
                        delayed = True

                    End If
                Else

                    If itemInfo.DueDate.Value > Now Then

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, Now, itemInfo.DueDate.Value, useWorkingHours)
                        delayed = False
                    Else

                        dd = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.DueDate.Value, Now, useWorkingHours)
                        delayed = True

                    End If
                End If

                If delayed Then
                    .StepDelayedTime = dd.Time
                    .StepDelayedDays = dd.Days
                Else
                    .StepTimeToDueDate = dd.Time
                    .StepDaysToDueDate = dd.Days

                End If

            Else
                ' Minus one second again marks a step with no due date.
                .StepTimeToDueDate = New TimeSpan(0, 0, -1)
                .StepDaysToDueDate = 0
            End If

            ' Time in the step uses a separate setting that defaults to True; an active step runs
            ' from StartDate to now, a finished one from StartDate to EndDate.
            If .IsStepActive Then
                useWorkingHours = DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Analytics.UseWorkingHoursforElapsedTime", True)

                Dim ddX As CalcPrazo.TimePeriod = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.StartDate, Now, useWorkingHours)
                .ElapsedTime = ddX.Time
                .ElapsedDays = ddX.Days
            Else
                useWorkingHours = DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Analytics.UseWorkingHoursforElapsedTime", True)

                Dim ddX As CalcPrazo.TimePeriod = GetDateDiff(itemInfo.ProcessId, itemInfo.StepId, itemInfo.LocationId, itemInfo.StartDate, itemInfo.EndDate, useWorkingHours)
                .ElapsedTime = ddX.Time
                .ElapsedDays = ddX.Days
            End If

            If itemInfo.DueDate.HasValue Then
                ' The due date is given in the server's local time.
                .StepSLADueDate = itemInfo.DueDate.Value.LocalDateTime
            End If

            ' Closed rows list users from closed assignments and open rows those from active ones,
            ' read by StatId; RelatedId holds the user id passed to GetUsers.
            If itemInfo.Closed Then
                Dim usrs = AnalyticsManager.ListDetailUsers(itemInfo.StatId, False, True)
                If usrs IsNot Nothing AndAlso usrs.Any Then
                    .StepAssignedUsers = GetUsers((From u In usrs Select u.RelatedId).ToArray)
                End If
            Else
                Dim usrs = AnalyticsManager.ListDetailUsers(itemInfo.StatId, True, False)
                If usrs IsNot Nothing AndAlso usrs.Any Then
                    .StepAssignedUsers = GetUsers((From u In usrs Select u.RelatedId).ToArray)
                End If
            End If

        End With

        Return rItem


    End Function

    ''' <summary>
    ''' Returns the span between two dates, either from AnalyticsManager's working-time data for the
    ''' process, step and location, or as plain elapsed time; callers pass the earlier date first.
    ''' startDate needs a value in both branches and enddate in the plain one, or .Value throws.
    ''' </summary>
    Private Shared Function GetDateDiff(processId As Integer, stepId As Integer, locationId As Integer, startDate As DateTimeOffset?, enddate As DateTimeOffset?, useWorkingHours As Boolean) As CalcPrazo.TimePeriod

        If useWorkingHours Then

            Return AnalyticsManager.GetWorkElapsedData(processId, stepId, locationId, startDate.Value, enddate)

        Else

            Dim time As New CalcPrazo.TimePeriod
            Dim tspan = enddate.Value - startDate.Value
            ' Days is the whole-day part of the span while Time keeps the full span. Example: 2
            ' days 5 hours gives Days 2 and Time 2.05:00.
            time.Days = tspan.Days
            time.Time = tspan
            Return time

        End If

    End Function

End Class
End Namespace
