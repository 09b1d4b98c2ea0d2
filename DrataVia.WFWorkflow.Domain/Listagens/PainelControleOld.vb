' Builds the data behind a workflow control panel: item counts per process, per step and per user,
' SLA summaries, and a paged, searchable list of items. Most reads check CacheManagement first
' and, on a miss, load rows through DBContext and save the result back. Rows are kept only when
' the current user is in the process-manager or step-manager roles they carry, checked by
' CheckAccess or by TestAccess with a per-call buffer. The detail list and CountItems share
' GetListFilters, which limits queries to the processes returned by
' PainelControle.ListUserManagedProcesses, and ClearCache drops every key prefix the module
' writes.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace Listagens

    Public Module PainelControleOld

        ''' <summary>
        ''' Returns one row per process with its summed ItemCount, counting only rows the current
        ''' user may access, and caches the result per user. Grouping happens twice: first by
        ''' process plus both manager strings, so CheckAccess runs once per distinct pair; then by
        ''' process alone, to merge the pairs. For example, process 5 with rows (R1, S1, 3 items)
        ''' and (R1, S2, 4 items), for a user in R1, gives two rows of 3 and 4, then one row of 7.
        ''' </summary>
        Public Function ListProcessosUser() As IEnumerable(Of Objects.Listagem.PainelControle)
            Dim result As IEnumerable(Of Objects.Listagem.PainelControle) = Nothing
            ' The user id is part of the key because the access filter below makes the result
            ' different for each user.
            Dim cacheKey As String = String.Format("WFControlPanel.ListProcessosUser.{0}", ValdaRex.Management.Settings.CurrentUser.Id)

            result = CacheManagement.GetFromCache(cacheKey)

            If result IsNot Nothing Then
                Return result
            End If

            ' Rows come sorted by ProcessName, and LINQ grouping keeps first-seen order, so the
            ' grouped processes stay in name order.
            result = DrataVia.DataMapper.DBContext.ListItems(Of Objects.Listagem.PainelControle)(CreateSortList("ProcessName"))

            ' An empty load returns Nothing before the cache save, so the next call queries the
            ' database again.
            If result Is Nothing OrElse Not result.Any() Then
                Return Nothing
            End If

            result = From p In result
                     Group p By p.ProcessId, p.ProcessName, p.ProcessManagers, p.StepManagers Into Group
                     Where CheckAccess(ProcessManagers, StepManagers)
                     Select New Objects.Listagem.PainelControle With {.ProcessId = ProcessId, .ProcessName = ProcessName, .ItemCount = Group.Sum(Function(p) p.ItemCount)}

            ' ToArray stores computed rows in the cache rather than a deferred query, which would
            ' rerun CheckAccess for whoever enumerated it later.
            result = (From p In result
                      Group p By p.ProcessId, p.ProcessName Into Group
                      Select New Objects.Listagem.PainelControle With {.ProcessId = ProcessId, .ProcessName = ProcessName, .ItemCount = Group.Sum(Function(p) p.ItemCount)}).ToArray()

            ' When the setting is true the entry is saved with no extra argument; otherwise 30 is
            ' passed along with it. Every cache save in this module follows the same pattern.
            If Settings.GetSetting("WFWorkflow.UseControlPanelCache", False) Then
                CacheManagement.SaveToCache(cacheKey, result)
            Else
                CacheManagement.SaveToCache(cacheKey, result, 30)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns per-user totals from the shared raw list, with 0 for processId or stepId meaning
        ''' no filter on that field. Rows are access-checked, grouped by UserId and summed, then
        ''' sorted by display name. For example, user 12 with rows of (ItemCount 2,
        ''' AttachedUserCount 1) and (5, 0) becomes ItemCount 7 and AttachedCount 1.
        ''' </summary>
        Public Function ListItensUser(Optional processId As Integer = 0, Optional stepId As Integer = 0) As IEnumerable(Of PainelUsers)
            ' This list is cached under one key for all users, so the access check has to be
            ' applied here on every call.
            Dim result As IEnumerable(Of PainelUsers) = GetFullList()

            If result Is Nothing Then
                Return Nothing
            End If

            If processId <> 0 Then
                result = From i In result Where i.ProcessId = processId Select i
            End If

            If stepId <> 0 Then
                result = From i In result Where i.StepId = stepId Select i
            End If

            result = From p In result Where CheckAccess(p.ProcessManagers, p.StepManagers) Select p Order By p.UserId, p.ProcessId, p.AttachedUser

            ' GetUserName and GetUserImage each look up the user once per distinct UserId, not
            ' once per row.
            Dim userList As PainelUsers() = (From p In result
                                             Where CheckAccess(p.ProcessManagers, p.StepManagers)
                                             Group By UserId = p.UserId Into Group
                                             Select New PainelUsers With {.UserId = UserId,
                                                                          .UserName = GetUserName(UserId),
                                                                          .UserImage = GetUserImage(UserId),
                                                                          .ItemCount = Group.Sum(Function(p) p.ItemCount),
                                                                          .AttachedCount = Group.Sum(Function(p) p.AttachedUserCount)}).ToArray()

            ' Users with no name sort under "N/A", which GetUserName returns for them.
            Return (From u In userList Select u Order By u.UserName).ToArray()

        End Function

        ''' <summary>
        ''' Loads every PainelUsers row with no sort or filter. The key has no user id, so all users
        ''' share this copy and callers must filter by access themselves.
        ''' </summary>
        Private Function GetFullList() As IEnumerable(Of PainelUsers)
            Dim cacheKey As String = "WFControlPanel.ListItensUser"

            Dim result As IEnumerable(Of PainelUsers) = CacheManagement.GetFromCache(cacheKey)

            If result IsNot Nothing Then
                Return result
            End If

            result = DrataVia.DataMapper.DBContext.ListItems(Of PainelUsers)(Nothing)

            If Settings.GetSetting("WFWorkflow.UseControlPanelCache", False) Then
                CacheManagement.SaveToCache(cacheKey, result)
            Else
                CacheManagement.SaveToCache(cacheKey, result, 30)
            End If

            Return result

        End Function

        ''' <summary>
        ''' Totals item counts by process-level SLA (id, name, color) over the rows the user may
        ''' access, for all steps. It returns Nothing when there are no rows, whereas GetSLAEtapas
        ''' returns an empty list.
        ''' </summary>
        Public Function GetSLAProcesso(processList As IEnumerable(Of Integer)) As IEnumerable(Of PainelSLASummary)

            Dim result As IEnumerable(Of PainelSLAEtapa) = GetItensList(processList, 0)

            If (result IsNot Nothing AndAlso result.Any()) Then
                Return (From p In result
                        Where CheckAccess(p.GestoresProcesso, p.GestoresEtapa)
                        Group p By p.ItemSLAId, p.ItemSLAName, p.ItemSLAColor Into TotalItems = Sum(p.ItemCount)
                        Select New PainelSLASummary(ItemSLAId.ToString(), ItemSLAName, TotalItems, ItemSLAColor)).ToArray()
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Same as GetSLAProcesso but grouped by the step-level SLA fields; an etapaId of 0 means
        ''' no step filter.
        ''' </summary>
        Public Function GetSLAEtapas(processList As IEnumerable(Of Integer), etapaId As Integer) As IEnumerable(Of PainelSLASummary)

            Dim result As IEnumerable(Of PainelSLAEtapa) = GetItensList(processList, etapaId)

            If (result Is Nothing OrElse Not result.Any()) Then
                Return New List(Of PainelSLASummary)
            End If

            Return (From p In result
                    Where CheckAccess(p.GestoresProcesso, p.GestoresEtapa)
                    Group p By p.EtapaItemSLAId, p.EtapaItemSLAName, p.EtapaItemSLAColor Into TotalItems = Sum(p.ItemCount)
                    Select New PainelSLASummary(EtapaItemSLAId.ToString(), EtapaItemSLAName, TotalItems, EtapaItemSLAColor)).ToArray()

        End Function

        ''' <summary>
        ''' Loads uncached SLA rows for the given process ids, optionally narrowed to one step. A
        ''' Nothing or empty list falls back to the user's visible processes from ListProcessosUser;
        ''' if that is empty too, it returns Nothing.
        ''' </summary>
        Private Function GetItensList(processList As IEnumerable(Of Integer), etapaId As Integer) As IEnumerable(Of PainelSLAEtapa)

            If processList Is Nothing OrElse processList.Count() = 0 Then
                processList = GetProcessosUser()
            End If

            If processList Is Nothing OrElse processList.Count() = 0 Then
                Return Nothing
            End If

            ' The ids are joined with ";" for the IN filter, so {3, 7} becomes "3;7".
            Dim itemFilter As FilterItem = DataMapper.Filter.CreateFilter(CreateInFilter("ProcessoId", String.Join(Of Integer)(";", processList), ";"))

            If etapaId <> 0 Then
                itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaId", IListFilter.CompareType.Equal, etapaId)))
            End If

            Return DrataVia.DataMapper.DBContext.ListItems(Of PainelSLAEtapa)(Nothing, itemFilter)

        End Function

        ''' <summary>
        ''' Returns one row per step of a process, each with its summed item count and step-level
        ''' SLA summaries, cached per user and process. Grouping by step plus both manager strings
        ''' lets CheckAccess run once per pair. It also means a step can appear in several groups,
        ''' which the merge below collapses.
        ''' </summary>
        Public Function ListEtapasUser(processId As Integer) As IEnumerable(Of Objects.Listagem.PainelControle)
            Dim result As IEnumerable(Of Objects.Listagem.PainelControle) = Nothing
            Dim cacheKey As String = String.Format("WFControlPanel.ListEtapasUser.{0}.{1}", ValdaRex.Management.Settings.CurrentUser.Id, processId)

            result = CacheManagement.GetFromCache(cacheKey)

            If result IsNot Nothing Then
                Return result
            End If

            result = DrataVia.DataMapper.DBContext.ListItems(Of Objects.Listagem.PainelControle)(Nothing, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId)))

            ' GetSLAItems runs its own database query for each group here, and ToArray makes sure
            ' that happens once, before caching.
            result = (From p In result
                      Group p By p.StepId, p.StepName, p.ProcessManagers, p.StepManagers Into Group
                      Where CheckAccess(ProcessManagers, StepManagers)
                      Select New Objects.Listagem.PainelControle With {.StepId = StepId, .StepName = StepName,
                                                                       .ItemCount = Group.Sum(Function(p) p.ItemCount),
                                                                       .SLAItems = GetSLAItems(processId, StepId)}).ToArray()

            ' If there are fewer distinct step ids than groups, at least one step came back split
            ' across several manager pairs.
            Dim ckeckCombine As IEnumerable(Of Integer) = (From s In result
                                                           Select s.StepId).Distinct()

            If ckeckCombine.Count() <> result.Count() Then

                Dim firstList As New List(Of Objects.Listagem.PainelControle)

                ' For each step id, the first group is kept and its ItemCount is replaced with the
                ' sum over all of that step's groups. Its SLAItems already cover the whole step,
                ' because GetSLAItems queries by process and step. For example, step 9 with groups
                ' of 4 and 6 becomes one row of 10.
                For Each stepId In ckeckCombine


                    Dim stepList As IEnumerable(Of Objects.Listagem.PainelControle) = From s In result
                                                                                      Where s.StepId.Equals(stepId)
                                                                                      Select s

                    Dim tableGroup As Objects.Listagem.PainelControle = stepList.First()

                    tableGroup.ItemCount = stepList.Sum(Function(s) s.ItemCount)

                    firstList.Add(tableGroup)

                Next

                result = firstList

            End If

            If Settings.GetSetting("WFWorkflow.UseControlPanelCache", False) Then
                CacheManagement.SaveToCache(cacheKey, result)
            Else
                CacheManagement.SaveToCache(cacheKey, result, 30)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gives the step-level SLA totals for one process and step, with ids formatted as
        ''' "stepId|slaId". Step 9 with SLA 2 gives "9|2", so the id names both the step and the
        ''' SLA.
        ''' </summary>
        Private Function GetSLAItems(processId As Integer, stepId As Integer) As IEnumerable(Of PainelSLASummary)

            ' A one-item list is never empty, so GetItensList never falls back to the user's
            ' processes here.
            Dim result As IEnumerable(Of PainelSLAEtapa) = GetItensList(New List(Of Integer) From {processId}, stepId)

            If (result Is Nothing OrElse Not result.Any()) Then
                Return New List(Of PainelSLASummary)
            End If

            Return (From p In result
                    Where CheckAccess(p.GestoresProcesso, p.GestoresEtapa)
                    Group p By p.EtapaItemSLAId, p.EtapaItemSLAName, p.EtapaItemSLAColor Into TotalItems = Sum(p.ItemCount)
                    Select New PainelSLASummary(String.Format("{0}|{1}", stepId, EtapaItemSLAId), EtapaItemSLAName, TotalItems, EtapaItemSLAColor)).ToArray()

        End Function


        ''' <summary>
        ''' Returns a page of accessible items with owner and attached-user names filled in. Without
        ''' a search string, paging is passed to the query. With one, the row limit and start index
        ''' sent to the query are zeroed, the rows are searched in memory, and then paged. For
        ''' example, search "abc" with startRowIndex 40 and maximumRows 20 gets the unpaged rows,
        ''' filters them, then skips 40 and takes 20.
        ''' </summary>
        Public Function ListItens(searchString As String, processId As Integer, stepId As Integer, stepSLAId As Integer, processSLAId As Integer, userId As Integer, itemId As Integer, maximumRows As Integer, startRowIndex As Integer, Optional sortFields As List(Of String) = Nothing) As IEnumerable(Of PainelListagem)
            Dim result As IEnumerable(Of PainelListagem)
            Dim limitRows = maximumRows
            Dim limitIndex = startRowIndex

            If Not String.IsNullOrEmpty(searchString) Then
                limitRows = 0
                limitIndex = 0
            End If

            ' Holds the IsInRoles result for each role string during this call only, so a manager
            ' string repeated across many rows is checked once.
            Dim accBuffer As New Dictionary(Of String, Boolean)

            result = GetFullList(processId, stepId, stepSLAId, processSLAId, userId, itemId, limitRows, limitIndex, sortFields)

            If result Is Nothing Then
                Return Nothing
            End If

            ' GetCompleteItem sets the name fields on the row objects themselves, which may be the
            ' instances held in the cache. ToArray runs it once per row, before FilterList, which
            ' searches those names.
            result = (From p In result
                      Where TestAccess(p, accBuffer)
                      Select GetCompleteItem(p)).ToArray()

            If Not String.IsNullOrEmpty(searchString) Then
                ' A maximumRows of 0 means no paging, so every match is returned.
                If maximumRows <> 0 Then
                    result = FilterList(searchString, result).Skip(startRowIndex).Take(maximumRows).ToArray()
                Else
                    result = FilterList(searchString, result).ToArray()
                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Step managers are checked only when the process-manager check fails; both checks share
        ''' the caller's buffer.
        ''' </summary>
        Private Function TestAccess(listItem As PainelListagem, ByRef accBuffer As Dictionary(Of String, Boolean)) As Boolean

            If CheckItemAccess(listItem.ProcessManagers, accBuffer) Then Return True
            Return CheckItemAccess(listItem.StepManagers, accBuffer)

        End Function

        ''' <summary>
        ''' A blank role string becomes "-1", so every blank value shares one buffer entry and no
        ''' Nothing key reaches the Dictionary, which would throw ArgumentNullException on it.
        ''' </summary>
        Private Function CheckItemAccess(accValue As String, ByRef accBuffer As Dictionary(Of String, Boolean)) As Boolean

            If String.IsNullOrWhiteSpace(accValue) Then
                accValue = "-1"
            End If

            If Not accBuffer.ContainsKey(accValue) Then
                accBuffer.Add(accValue, AccessManagement.Security.IsInRoles(accValue))
            End If

            Return accBuffer(accValue)

        End Function

        ''' <summary>
        ''' A row matches when any of its 21 text fields contains the search string, as decided by
        ''' CheckContains. UserOwnerName and AttachedUserName are set only by GetCompleteItem, so
        ''' this filter must run after it.
        ''' </summary>
        Private Function FilterList(searchString As String, baseList As IEnumerable(Of PainelListagem)) As IEnumerable(Of PainelListagem)
            Return From p In baseList
                   Where CheckContains(p.ItemId.ToString(), searchString) OrElse
                            CheckContains(p.ItemName, searchString) OrElse
                            CheckContains(p.ItemStatus, searchString) OrElse
                            CheckContains(p.Param1, searchString) OrElse
                            CheckContains(p.Param2, searchString) OrElse
                            CheckContains(p.Param3, searchString) OrElse
                            CheckContains(p.Param4, searchString) OrElse
                            CheckContains(p.Param5, searchString) OrElse
                            CheckContains(p.Param6, searchString) OrElse
                            CheckContains(p.Param7, searchString) OrElse
                            CheckContains(p.Param8, searchString) OrElse
                            CheckContains(p.Param9, searchString) OrElse
                            CheckContains(p.Param10, searchString) OrElse
                            CheckContains(p.ProcessName, searchString) OrElse
                            CheckContains(p.ProcessManagers, searchString) OrElse
                            CheckContains(p.StepName, searchString) OrElse
                            CheckContains(p.StepManagers, searchString) OrElse
                            CheckContains(p.EtapaItemSLAName, searchString) OrElse
                            CheckContains(p.ItemSLAName, searchString) OrElse
                            CheckContains(p.UserOwnerName, searchString) OrElse
                            CheckContains(p.AttachedUserName, searchString)
                   Select p

        End Function

        ''' <summary>
        ''' Counts items with the same filters as the detail list, leaving out the item-id filter.
        ''' If GetListFilters returns Nothing because the process is outside the user's processes,
        ''' the count is 0. With a user, it counts PainelListagemUser rows, but returns 0 for a
        ''' negative processId. Without a user, a negative processId counts PainelListagemStopped
        ''' rows; for example, -5 counts stopped items of process 5.
        ''' </summary>
        Public Function CountItems(processId As Integer, stepId As Integer, stepSLAId As Integer, processSLAId As Integer, userId As Integer) As Integer

            Dim itemFilter As FilterItem = GetListFilters(processId, stepId, stepSLAId, processSLAId, 0)
            If itemFilter Is Nothing Then
                Return 0

            ElseIf userId > 0 Then
                itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("UserId", IListFilter.CompareType.Equal, userId)))
                If processId >= 0 Then
                    Return DrataVia.DataMapper.DBContext.CountItems(Of PainelListagemUser)(itemFilter)
                Else
                    Return 0
                End If
            Else
                If processId >= 0 Then
                    Return DrataVia.DataMapper.DBContext.CountItems(Of PainelListagemBase)(itemFilter)
                Else
                    Return DrataVia.DataMapper.DBContext.CountItems(Of PainelListagemStopped)(itemFilter)
                End If
            End If

        End Function

        ''' <summary>
        ''' A blank field never matches. When both values are numeric, only an exact match counts,
        ''' so "12" finds ItemId 12 but not 112. Otherwise the match is a case-insensitive
        ''' substring, so "ab" finds "CAB".
        ''' </summary>
        Private Function CheckContains(baseText As String, searchString As String) As Boolean

            If String.IsNullOrWhiteSpace(baseText) Then
                Return False
            End If


            If IsNumeric(searchString) AndAlso IsNumeric(baseText) Then
                Return baseText.Equals(searchString)
            Else
                Return baseText.ToLower().Contains(searchString.ToLower())
            End If

        End Function

        ''' <summary>
        ''' Resolves names through Tools.Dados.GetUserName, not this module's GetUserName, and
        ''' returns the same instance it was given.
        ''' </summary>
        Private Function GetCompleteItem(baseItemInfo As PainelListagem) As PainelListagem
            baseItemInfo.UserOwnerName = Tools.Dados.GetUserName(baseItemInfo.UserOwner)
            baseItemInfo.AttachedUserName = Tools.Dados.GetUserName(baseItemInfo.AttachedUserId)

            Return baseItemInfo
        End Function

        ''' <summary>
        ''' Each call removes entries under one of the five key prefixes that the module's cache
        ''' reads and writes use.
        ''' </summary>
        Public Sub ClearCache()
            CacheManagement.ClearAllCache("WFControlPanel.ListProcessosUser")
            CacheManagement.ClearAllCache("WFControlPanel.ListItensUser")
            CacheManagement.ClearAllCache("WFControlPanel.ListEtapasUser")
            CacheManagement.ClearAllCache("WFWorkflow.ControlPanel.ListDetItems")
            CacheManagement.ClearAllCache("WFControlPanel.GetItensList")
        End Sub

        ''' <summary>
        ''' Loads the raw item rows for ListItens, cached under a key built from every argument.
        ''' Sort entries have the form "Field:DIRECTION". Only an exact "ASC" sorts ascending, so
        ''' "ItemName:asc" or "ItemName:DESC" sorts descending. An entry without a colon throws
        ''' IndexOutOfRangeException at Split(...)(1).
        ''' </summary>
        Private Function GetFullList(processId As Integer, stepId As Integer, stepSLAId As Integer, itemSLAId As Integer, userId As Integer, itemId As Integer, maximumRows As Integer, startRowIndex As Integer, sortFields As List(Of String)) As IEnumerable(Of PainelListagem)

            Dim cacheKey As New System.Text.StringBuilder()

            cacheKey.AppendFormat("WFWorkflow.ControlPanel.ListDetItems.{0}", ValdaRex.Management.Settings.CurrentUser.Id)
            ' The current user's id (the filter follows the user's processes) and every argument,
            ' paging included, are part of the key, so each page and sort order is cached
            ' separately; e.g. user 15, process 5, 20 rows from index 40, sorted by ItemName
            ' ascending gives
            ' WFWorkflow.ControlPanel.ListDetItems.15.5.0.0.0.0.0.20.40.ORDER:ItemName:ASC.
            cacheKey.AppendFormat(".{0}.{1}.{2}.{3}", processId, stepId, stepSLAId, itemSLAId)
            cacheKey.AppendFormat(".{0}.{1}.{2}.{3}", userId, itemId, maximumRows, startRowIndex)

            ' An empty list, unlike Nothing, still appends ".ORDER:" to the key, so the two are
            ' cached separately.
            If sortFields IsNot Nothing Then
                cacheKey.Append(".ORDER:")
                cacheKey.Append(String.Join("_", sortFields))
            End If

            Dim result As IEnumerable(Of PainelListagem) = CacheManagement.GetFromCache(cacheKey.ToString())

            If result IsNot Nothing Then
                Return result
            End If

            Dim sortList As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = Nothing

            If sortFields IsNot Nothing AndAlso sortFields.Any() Then
                sortList = New List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)

                For Each s In sortFields
                    If s.Split(":"c)(1) = "ASC" Then
                        sortList.Add(CreateSortCriteria(s.Split(":"c)(0), True))
                    Else
                        sortList.Add(CreateSortCriteria(s.Split(":"c)(0), False))
                    End If

                Next
            End If

            ' The checks run in this order. A Nothing filter returns Nothing and skips the cache
            ' save. A negative processId reads the stopped view before userId is considered. A
            ' positive userId adds a UserId filter on the user view. Otherwise the base view is
            ' read. Paging goes to the query in every case.
            Dim itemFilter As FilterItem = GetListFilters(processId, stepId, stepSLAId, itemSLAId, itemId)

            If itemFilter Is Nothing Then
                Return Nothing

            ElseIf processId < 0 Then

                result = DrataVia.DataMapper.DBContext.ListItems(Of PainelListagemStopped)(sortList, itemFilter, , maximumRows, startRowIndex)

            ElseIf userId > 0 Then

                itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("UserId", IListFilter.CompareType.Equal, userId)))

                result = DrataVia.DataMapper.DBContext.ListItems(Of PainelListagemUser)(sortList, itemFilter, , maximumRows, startRowIndex)

            Else

                result = DrataVia.DataMapper.DBContext.ListItems(Of PainelListagemBase)(sortList, itemFilter, , maximumRows, startRowIndex)

            End If

            If Settings.GetSetting("WFWorkflow.UseControlPanelCache", False) Then
                CacheManagement.SaveToCache(cacheKey.ToString(), result)
            Else
                CacheManagement.SaveToCache(cacheKey.ToString(), result, 30)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Builds the shared filter that limits items to the user's processes. If the user has no
        ''' processes, it returns an ItemWorkflowId = 0 filter rather than Nothing. A positive
        ''' processId outside the user's processes returns Nothing; inside, it replaces the base
        ''' ItemWorkflowId &gt; 0 filter with ProcessId equality. A negative processId is made
        ''' positive, checked the same way, and returned at once, with no step, SLA or item filters
        ''' added. With processId 0, a positive stepId filters by that step without a membership
        ''' check; otherwise the base filter is limited to managed processes or managed steps.
        ''' </summary>
        Private Function GetListFilters(processId As Integer, stepId As Integer, stepSLAId As Integer, itemSLAId As Integer, itemId As Integer) As FilterItem


            Dim itemFilter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.GreaterThan, 0))

            Dim userProcesses = GetUserProcesses()

            If userProcesses IsNot Nothing AndAlso userProcesses.Any() Then
                If processId > 0 Then

                    If Not userProcesses.Contains(processId) Then
                        Return Nothing
                    End If

                    itemFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId))
                ElseIf processId < 0 Then

                    If Not userProcesses.Contains(Math.Abs(processId)) Then
                        Return Nothing
                    End If

                    itemFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, Math.Abs(processId)))

                    Return itemFilter

                Else

                    If stepId > 0 Then
                        itemFilter = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("StepId", IListFilter.CompareType.Equal, stepId))
                    Else

                        Dim userManagedProcesses = GetUserManagedProcesses()
                        Dim userManagedSteps = GetUserManagedSteps()

                        ' When both lists have entries, the added filter is (ProcessId IN managed
                        ' processes) OR (StepId IN managed steps). For example, processes {3} and
                        ' steps {11, 12} give ProcessId in "3" or StepId in "11;12".
                        If userManagedProcesses?.Any() AndAlso (userManagedSteps IsNot Nothing AndAlso userManagedSteps.Any()) Then

                            Dim subFilters As FilterItem = DataMapper.Filter.CreateFilter(CreateInFilter("ProcessId", String.Join(Of Integer)(";", GetUserManagedProcesses()), ";"))
                            subFilters.OrFilter.Add(DataMapper.Filter.CreateFilter(CreateInFilter("StepId", String.Join(Of Integer)(";", GetUserManagedSteps()), ";")))

                            itemFilter.AndFilter.Add(subFilters)

                        Else

                            ' userProcesses is not empty, and every entry from the same source is
                            ' either a process-manager entry or not, so whichever list is checked
                            ' in the Else branch has values.
                            If userManagedProcesses IsNot Nothing AndAlso userManagedProcesses.Any() Then
                                itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateInFilter("ProcessId", String.Join(Of Integer)(";", GetUserManagedProcesses()), ";")))
                            Else
                                itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(CreateInFilter("StepId", String.Join(Of Integer)(";", GetUserManagedSteps()), ";")))
                            End If

                        End If
                    End If
                End If

                ' Only a positive processId reaches this line with a non-zero processId, because
                ' the negative branch has already returned. The step filter is then added on top
                ' of the process filter.
                If processId <> 0 AndAlso stepId <> 0 Then
                    itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("StepId", IListFilter.CompareType.Equal, stepId)))
                End If

                If stepSLAId > 0 Then
                    itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("EtapaItemSLAId", IListFilter.CompareType.Equal, stepSLAId)))
                End If

                If itemSLAId > 0 Then
                    itemFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemSLAId", IListFilter.CompareType.Equal, itemSLAId)))
                End If

                ' An item id matches either field, so 150 becomes ItemWorkflowId = 150 OR
                ' CounterId = 150.
                If itemId > 0 Then
                    Dim subFilters As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemId))
                    subFilters.OrFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("CounterId", IListFilter.CompareType.Equal, itemId)))

                    itemFilter.AndFilter.Add(subFilters)
                End If

                Return itemFilter

            Else
                Return DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, 0))
            End If

        End Function

        ''' <summary>
        ''' Ids are made positive and de-duplicated, so membership tests against Math.Abs(processId)
        ''' in GetListFilters line up with them.
        ''' </summary>
        Private Function GetUserProcesses() As IEnumerable(Of Integer)
            Return (From p In PainelControle.ListUserManagedProcesses()
                    Select Math.Abs(p.ProcessId)).Distinct().ToArray()
        End Function

        Private Function GetUserManagedProcesses() As IEnumerable(Of Integer)
            Return (From p In PainelControle.ListUserManagedProcesses()
                    Where p.IsProcessManager
                    Select Math.Abs(p.ProcessId)).Distinct().ToArray()
        End Function

        ''' <summary>
        ''' Steps come only from entries where the user is not a process manager; the processes the
        ''' user manages are covered by GetUserManagedProcesses.
        ''' </summary>
        Private Function GetUserManagedSteps() As IEnumerable(Of Integer)
            Return (From p In PainelControle.ListUserManagedProcesses()
                    Where Not p.IsProcessManager
                    Select Math.Abs(p.StepId)).Distinct().ToArray()
        End Function

        ''' <summary>
        ''' Gets ids from ListProcessosUser, so they come from its per-user cache and are already
        ''' access-filtered. Returns an empty list rather than Nothing.
        ''' </summary>
        Private Function GetProcessosUser() As IEnumerable(Of Integer)

            Dim processList As IEnumerable(Of Objects.Listagem.PainelControle) = ListProcessosUser()

            If processList IsNot Nothing AndAlso processList.Any() Then
                Return (From p In processList
                        Select p.ProcessId).ToArray()
            Else
                Return New List(Of Integer)
            End If
        End Function

        ''' <summary>
        ''' Loads PainelSLA rows for the given processes, keeps those the user may access, and
        ''' caches them. When no processes remain after the fallback, it returns an empty list
        ''' without caching.
        ''' </summary>
        Private Function GetItensList(processList As IEnumerable(Of Integer)) As IEnumerable(Of PainelSLA)

            Dim cacheKey As New System.Text.StringBuilder($"WFControlPanel.GetItensList.{ValdaRex.Management.Settings.CurrentUser.Id}")

            ' The key holds the current user's id, as the rows are filtered by the user's access,
            ' then the ids as given, before the fallback below, and order counts: user 15 with
            ' {3, 7} gives WFControlPanel.GetItensList.15.3.7, a different entry from {7, 3}.
            If processList IsNot Nothing Then
                For Each procKey In processList
                    cacheKey.AppendFormat(".{0}", procKey)
                Next
            End If

            Dim result As IEnumerable(Of PainelSLA) = Nothing

            result = CacheManagement.GetFromCache(cacheKey.ToString())

            If result IsNot Nothing Then
                Return result
            End If

            If processList Is Nothing OrElse processList.Count() = 0 Then
                processList = GetProcessosUser()
            End If

            If processList Is Nothing OrElse processList.Count() = 0 Then
                Return New List(Of PainelSLA)
            End If

            result = DrataVia.DataMapper.DBContext.ListItems(Of PainelSLA)(Nothing, DataMapper.Filter.CreateFilter(CreateInFilter("ProcessoId", String.Join(Of Integer)(";", processList), ";")))

            ' ToArray caches the access-filtered rows themselves, so CheckAccess is not rerun each
            ' time the cached entry is read.
            result = (From p In result
                      Where CheckAccess(p.GestoresProcesso, p.GestoresEtapa)
                      Select p).ToArray()

            If Settings.GetSetting("WFWorkflow.UseControlPanelCache", False) Then
                CacheManagement.SaveToCache(cacheKey.ToString(), result)
            Else
                CacheManagement.SaveToCache(cacheKey.ToString(), result, 30)
            End If

            Return result

        End Function

        ''' <summary>
        ''' Returns "N/A" when the user is not found or has a blank FullName.
        ''' </summary>
        Private Function GetUserName(userId As Integer) As String
            Dim uinfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)

            If uinfo Is Nothing OrElse String.IsNullOrWhiteSpace(uinfo.FullName) Then
                Return "N/A"
            Else
                Return uinfo.FullName
            End If
        End Function

        ''' <summary>
        ''' Returns "" when there is no user or image. Otherwise it builds the users path, then the
        ''' user id, "/" and the image name; for user 12 with image "a.png" that is the path setting
        ''' followed by "12/a.png".
        ''' </summary>
        Private Function GetUserImage(userId As Integer) As String
            Dim uinfo = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)

            If uinfo Is Nothing OrElse String.IsNullOrWhiteSpace(uinfo.Image1) Then
                Return ""
            Else
                Return ValdaRex.Management.Settings.AppSettings.Paths.Users & uinfo.Id & "/" & uinfo.Image1
            End If
        End Function

        ''' <summary>
        ''' The process-manager string is always passed to IsInRoles, even when blank, while the
        ''' step-manager string is checked only when it is not blank. Any exception is logged with
        ''' both strings and its details as an Error_ event, and the row is treated as not
        ''' accessible, so the rest of the listing is unaffected.
        ''' </summary>
        Private Function CheckAccess(ProcessManagers As String, StepManagers As String) As Boolean
            Try
                If AccessManagement.Security.IsInRoles(ProcessManagers) Then Return True

                If Not String.IsNullOrWhiteSpace(StepManagers) AndAlso AccessManagement.Security.IsInRoles(StepManagers) Then Return True

                Return False
            Catch ex As Exception
                Dim logMsg As New System.Text.StringBuilder("Error processing CheckAccess method for ")
                logMsg.AppendFormat("PM:[{0}] and ", ProcessManagers)
                logMsg.AppendFormat("SM:[{0}].", StepManagers)
                logMsg.AppendLine()
                logMsg.Append(ex.ToString())

                Events.Raise(Monitoring.EventTypes.Error_, "ControlPanel", logMsg.ToString(), EventCodes.WFWorkflow_ControlPanel_Validations_Error)
                Return False
            End Try
        End Function

    End Module
End Namespace
