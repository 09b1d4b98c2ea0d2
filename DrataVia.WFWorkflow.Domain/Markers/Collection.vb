' Lists, counts and groups workflow marker values for list screens, reading the database through
' DBContext and DAContext and keeping results in the cache helpers. List is the central loader:
' Count can fall back to it, and ListGrouped passes its items to GroupList, which aggregates them
' and calls FixGroupData to turn ids into display names. With caching on, List and Count start a
' background task (ListAsync or CountAsync), store a WaitingResults placeholder or a zero under
' the request's cache key, and poll that key for a few seconds. A caller may therefore get a
' placeholder or a zero instead of data and has to ask again. SLA records are loaded once into a
' module-level field that every caller shares.
Imports System.Collections.ObjectModel
Imports System.Web
Imports System.Linq.Dynamic.Core
Imports System.Web.Caching
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Library.ContextManagement
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.MarkerList

Namespace Markers
    Module Collection
        ''' <summary>
        ''' Backing field for SLAList; filled on first use and kept for the life of the module, so
        ''' later changes to SLA records are not seen by the code below.
        ''' </summary>
        Private _SLAList As IEnumerable(Of Objects.EtapaSla) = Nothing

        ''' <summary>
        ''' Returns the latest stored values of one marker, optionally narrowed to items, processes
        ''' and one exact value; with addFinished the values of finished items are appended after
        ''' the active ones.
        ''' </summary>
        Friend Function ListLastValues(ByVal markerName As String, Optional ByVal markerValue As String = Nothing, Optional ByVal itemIds As IEnumerable(Of Int32) = Nothing, Optional ByVal processIDs As IEnumerable(Of Int32) = Nothing, Optional ByVal addFinished As Boolean = False) As IEnumerable(Of IWMarkerResult)
            'Tenta atualizar valores
            MarkersUpdate.UpdateMarkerValues(markerName, False)

            'busca últimos valores
            Dim cMain As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("MarkerName", IListFilter.CompareType.Equal, markerName, True))


            ' An empty itemIds behaves like Nothing: no item restriction is added rather than a
            ' filter that matches nothing.
            If itemIds IsNot Nothing AndAlso itemIds.Count > 0 Then
                'concatena lista de itens
                Dim alItemIds As New ArrayList
                ' The filter helper takes an ArrayList, so the typed ids are copied into one
                ' before the IN clause is built.
                alItemIds.AddRange(itemIds)
                cMain.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("ItemWorkflowId", alItemIds, False)))
            End If

            ' Same rule as for itemIds: Nothing or empty means all processes.
            If processIDs IsNot Nothing AndAlso processIDs.Count > 0 Then
                'concatena lista de itens
                Dim alProcIDs As New ArrayList
                alProcIDs.AddRange(processIDs)
                cMain.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", alProcIDs, False)))
            End If


            ' A blank or whitespace markerValue adds no value condition, so every value of the
            ' marker is returned.
            If Not String.IsNullOrWhiteSpace(markerValue) Then
                cMain.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("MarkerValue", IListFilter.CompareType.Equal, markerValue, True)))
            End If

            ' Without addFinished the query result is returned as is, even when empty; only the
            ' combined branch below turns an empty result into Nothing.
            If Not addFinished Then
                Return DBContext.ListItems(Of MarkerResultLast)(Nothing, cMain, Nothing, , , Nothing, True)
            Else
                ' The same filter object is applied to both the active and the finished result
                ' types, so both queries see identical conditions.
                Dim resultadoPrincipal As IEnumerable(Of MarkerResultLast) = DBContext.ListItems(Of MarkerResultLast)(Nothing, cMain, Nothing, , , Nothing, True)

                Dim resultadoFinalizado As IEnumerable(Of MarkerResultFinishedLast) = DBContext.ListItems(Of MarkerResultFinishedLast)(Nothing, cMain, Nothing, , , Nothing, True)

                ' Nothing is returned only when both queries are empty; for example 3 active rows
                ' and 0 finished rows give a list of 3.
                If (resultadoPrincipal IsNot Nothing AndAlso resultadoPrincipal.Any()) OrElse (resultadoFinalizado IsNot Nothing AndAlso resultadoFinalizado.Any()) Then
                    Dim result As New List(Of IWMarkerResult)
                    If resultadoPrincipal IsNot Nothing AndAlso resultadoPrincipal.Any() Then
                        result.AddRange(resultadoPrincipal)
                    End If
                    If resultadoFinalizado IsNot Nothing AndAlso resultadoFinalizado.Any() Then
                        result.AddRange(resultadoFinalizado)
                    End If
                    Return result
                Else
                    Return Nothing
                End If

            End If
        End Function

        ''' <summary>
        ''' Returns the distinct values stored for one filter identifier, narrowed by the matching
        ''' filter in the configuration and sorted by their apparent type.
        ''' </summary>
        Friend Function GetDistinctListValues(ByVal markerConfig As Configuracao, ByVal identificador As String) As IEnumerable(Of String)
            Try
                Trace.Write("MARKERSLIST", "MarkersCollection.GetDistinctListValues - Start")

                ' Refreshes the marker data before its values are read.
                MarkersUpdate.CheckOnlineUpdate(markerConfig, True)

                Dim values = Markers.Values.List(identificador)

                ' No stored values gives an empty list, never Nothing, so callers can enumerate
                ' the result directly.
                If values Is Nothing OrElse values.Count = 0 Then Return New List(Of String)()

                ' The identifier match ignores case; when several filters share the identifier,
                ' only the first one is applied.
                Dim filtro = markerConfig.Filtros.Where(Function(f) f.Identificador.Equals(identificador, StringComparison.InvariantCultureIgnoreCase)).Select(Function(f) f).FirstOrDefault()
                If filtro IsNot Nothing Then
                    values = values.Where(Function(a) MarkerListTools.CompareValues(a.Value, filtro.Operador1, filtro.Operador2, filtro.Operacao)).Select(Function(a) a)
                End If


                Dim valList As IEnumerable(Of String) = values.Select(Function(v) v.Value)
                ' Sort is numeric only if every value is numeric: "9","10","100" come back as 9,
                ' 10, 100, while a plain string sort would give "10","100","9". IsNumeric, CDbl
                ' and CDate follow the current culture.
                If valList.All(Function(v) IsNumeric(v)) Then
                    Return values.Select(Function(v) v.Value).OrderBy(Function(Value) CDbl(Value))
                ElseIf valList.All(Function(v) IsDate(v)) Then
                    Return values.Select(Function(v) v.Value).OrderBy(Function(Value) CDate(Value))
                Else
                    ' Mixed or text values fall back to ordinal string ordering of the raw text.
                    Return values.Select(Function(v) v.Value).OrderBy(Function(Value) Value)
                End If


            Finally
                Trace.Write("MARKERSLIST", "MarkersCollection.GetDistinctListValues - End")
            End Try
        End Function


        ''' <summary>
        ''' Reads every stored value of a marker for one item and process through a stored
        ''' procedure, then keeps the rows that fit the requested sub-process.
        ''' </summary>
        Friend Function ListGPSMarkerValues(ByVal MarkerName As String, ByVal itemWorkflowId As Int32, ByVal processId As Int32, ByVal subProcessId As Int32) As IEnumerable(Of MarkerItem)
            Dim cm As New DACommand With {.CommandText = "wpr_GetItemMarkerValues", .CommandType = CommandType.StoredProcedure}

            'lista os dados gravados nos Marcadores para Item ID passado (na tabela itemmarkersingle)
            cm.Parameters.Add(New DAParameter("@MARKERNAME", DATypes.VarChar))
            cm.Parameters("@MARKERNAME").Value = MarkerName
            cm.Parameters.Add(New DAParameter("@ITEMID", DATypes.int))
            cm.Parameters("@ITEMID").Value = itemWorkflowId
            cm.Parameters.Add(New DAParameter("@PROCESSID", DATypes.int))
            cm.Parameters("@PROCESSID").Value = processId

            ' Runs against the "WFWorkflow" connection; the sub-process is not sent as a parameter
            ' and is filtered in memory below.
            Dim dt As DataTable = DAContext.ExecuteDataTable("WFWorkflow", cm, "")

            ' No rows gives Nothing, while rows that all fail the sub-process test give an empty
            ' list, so callers must handle both.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing

            Dim markerValue As New List(Of MarkerItem)

            For i As Integer = 0 To dt.Rows.Count - 1


                Dim thisSubprocess As Integer = dt.Rows(i)("SUBPROCESSID")
                ' subProcessId 0 accepts every row, and rows stored with sub-process 0 are always
                ' kept: asking for 3 over rows with 0, 3 and 4 keeps the rows with 0 and 3.
                If subProcessId = 0 OrElse thisSubprocess = 0 OrElse thisSubprocess = subProcessId Then
                    Dim oItem As New MarkerItem

                    oItem.ExecDate = CDate(dt.Rows(i)("EXECDATE"))
                    oItem.ExecUserId = dt.Rows(i)("USERID")
                    oItem.Id = dt.Rows(i)("MARKERID")
                    oItem.ItemProcessId = dt.Rows(i)("ITEMPROCESSID")
                    oItem.ItemWorkflowId = dt.Rows(i)("ITEMWORKFLOWID")
                    oItem.MarkerName = dt.Rows(i)("MARKERNAME")
                    oItem.MarkerValue = dt.Rows(i)("MARKERVALUE")
                    oItem.ProcessId = dt.Rows(i)("PROCESSID")
                    oItem.SubProcessId = dt.Rows(i)("SUBPROCESSID")
                    ' The step number is stored with a trailing semicolon, so step 5 becomes "5;".
                    oItem.ItemSteps = $"{CInt(dt.Rows(i)("STEPITEM"))};"

                    markerValue.Add(oItem)

                End If

            Next
            Return markerValue

        End Function

        ''' <summary>
        ''' Counts the items a list configuration would show; any exception yields 0 instead of
        ''' propagating.
        ''' </summary>
        Friend Function Count(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem)) As Int32
            Try
                Trace.Write("MARKERSLIST", "MarkersCollection.Count - Start")

                ' Only the main filter selection is used here, and it also shapes the cache key
                ' below.
                Dim filterList = MarkerListTools.GetListFilters(markerConfig, listFilters.ToList(), FilterSelection.Main).ToList()

                ' When the filters cannot be expressed as a direct database count, the full list
                ' is loaded and counted instead.
                If MarkerListTools.NeedsFilterList(filterList, MarkerListTools.GetMainMarkerIdentifier(markerConfig)) Then
                    ' cria lista de itens condicionada ao filtro e faz a contagem da lista:
                    Dim tempList = List(markerConfig, listFilters, 0, 0)
                    ' A WaitingResults placeholder means the list is still loading in the
                    ' background, so 0 is returned instead of the placeholder's size.
                    If tempList IsNot Nothing AndAlso Not TypeOf tempList Is WaitingResults(Of MarkerItem) Then Return tempList.Count()

                    Return 0

                End If

                ' The "ZURIMARKERSCOUNT" prefix keeps this key apart from the list keys and from
                ' GetDBCount's "MARKERCOUNTFULL" keys.
                Dim cacheKey = GetCacheKey(markerConfig, filterList, "ZURIMARKERSCOUNT", 0, 0)
                'is on cache ?
                Dim valueCount = GetFromCache(cacheKey)
                ' Any cached value is trusted, including the 0 stored below while a background
                ' count is still running.
                If valueCount IsNot Nothing Then
                    Return CInt(valueCount)
                End If

                If Settings.UseCache Then
                    Dim config = New ListConfig With {
                        .Key = cacheKey,
                        .MarkerConfig = markerConfig,
                        .Filters = filterList,
                        .MaximumRows = 0,
                        .StartRowIndex = 0,
                        .Context = HttpContext.Current
                    }
                    ' Seeds the key with 0 before starting the task, so concurrent callers find a
                    ' cached value and do not start a second count.
                    SaveToCache(cacheKey, 0)
                    Task.Factory.StartNew(AddressOf CountAsync, config, System.Threading.CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default)

                    ' Polls once a second for up to five seconds; a real total of 0 cannot be told
                    ' apart from "not ready", so it always waits the full five seconds.
                    For i As Integer = 1 To 5
                        System.Threading.Thread.Sleep(1000)
                        If CInt(GetFromCache(cacheKey)) > 0 Then Exit For ' caso tenha carregado já na primeira tentativa, sai do loop
                    Next
                    ' Returns whatever is cached after the wait, which is still 0 if the
                    ' background count has not finished.
                    Return CInt(GetFromCache(cacheKey))
                End If

                ' Caching disabled: the count is computed synchronously on the calling thread.
                Return GetDBCount(markerConfig, filterList)

            Catch ex As Exception
                Return 0
            Finally
                Trace.Write("MARKERSLIST", "MarkersCollection.Count - End")
            End Try


        End Function

        ''' <summary>
        ''' Background body started by Count: computes the database count and writes it over the
        ''' seeded 0 under the same key.
        ''' </summary>
        Private Sub CountAsync(ByVal cfg As Object)
            Dim config = TryCast(cfg, ListConfig)

            ' A new worker thread does not carry the request's culture, so the list culture is set
            ' before any values are parsed or formatted.
            System.Globalization.CultureInfo.CurrentCulture = MarkerListTools.GetCulture()
            System.Globalization.CultureInfo.CurrentUICulture = MarkerListTools.GetCulture()

            If config?.Key Is Nothing OrElse String.IsNullOrWhiteSpace(config.Key) Then Return

            Dim colCount = GetDBCount(config.MarkerConfig, config.Filters)

            ' The request's HttpContext, captured in Count, is put on this worker thread before
            ' the cache write.
            HttpContext.Current = config.Context

            SaveToCache(config.Key, colCount)
        End Sub

        ''' <summary>
        ''' Counts the rows of the database view chosen from the filter mix, with its own cache
        ''' entry in front.
        ''' </summary>
        Private Function GetDBCount(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem)) As Int32
            Dim colCount As Int32
            Try
                Trace.Write("MARKERSLIST", "Count FullList - Start")
                ' Refreshes marker data without the flag that GetDistinctListValues and
                ' ListGrouped pass as True.
                MarkersUpdate.CheckOnlineUpdate(markerConfig, False)

                Dim cacheKey = GetCacheKey(markerConfig, listFilters, "MARKERCOUNTFULL", 0, 0)
                'is on cache ?
                Dim valueCount = GetFromCache(cacheKey)
                ' A cached count from an earlier call ends the method before any query runs.
                If valueCount IsNot Nothing Then
                    Return CInt(valueCount)
                End If

                ' Decides the view family (full, active or finished) and which optional columns
                ' are needed; each combination maps to its own generic type below.
                Dim markerReq = CheckCountRequests(markerConfig, listFilters)


                ' Example: an active-items filter with a single-value main marker and a step
                ' filter selects ActiveMarkersLastSteps.
                Select Case markerReq.ListType
                    Case MarkerListRequests.ListTypes.Full
                        If markerReq.OnlyLastValues Then
                            If markerReq.HasSteps And markerReq.HasCounter Then
                                colCount = CountListItems(Of AllMarkersLastCountSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasSteps Then
                                colCount = CountListItems(Of AllMarkersLastSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasCounter Then
                                colCount = CountListItems(Of AllMarkersLastCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of AllMarkersLast)(markerConfig, listFilters)
                            End If
                        Else
                            If markerReq.HasSteps And markerReq.HasCounter Then
                                colCount = CountListItems(Of AllMarkers)(markerConfig, listFilters)
                            ElseIf markerReq.HasSteps Then
                                colCount = CountListItems(Of AllMarkersSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasCounter Then
                                colCount = CountListItems(Of AllMarkersCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of AllMarkersMinimal)(markerConfig, listFilters)
                            End If
                        End If
                    Case MarkerListRequests.ListTypes.Active
                        If markerReq.OnlyLastValues Then
                            If markerReq.HasSteps And markerReq.HasCounter Then
                                colCount = CountListItems(Of ActiveMarkersLastCountSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasSteps Then
                                colCount = CountListItems(Of ActiveMarkersLastSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasCounter Then
                                colCount = CountListItems(Of ActiveMarkersLastCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of ActiveMarkersLast)(markerConfig, listFilters)
                            End If
                        Else
                            If markerReq.HasSteps And markerReq.HasCounter Then
                                colCount = CountListItems(Of ActiveMarkersStepsCount)(markerConfig, listFilters)
                            ElseIf markerReq.HasSteps Then
                                colCount = CountListItems(Of ActiveMarkersSteps)(markerConfig, listFilters)
                            ElseIf markerReq.HasCounter Then
                                colCount = CountListItems(Of ActiveMarkersCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of ActiveMarkers)(markerConfig, listFilters)
                            End If
                        End If
                    ' The finished views have no step variants, so HasSteps does not affect this
                    ' branch.
                    Case MarkerListRequests.ListTypes.Finished
                        If markerReq.OnlyLastValues Then
                            If markerReq.HasCounter Then
                                colCount = CountListItems(Of FinishedMarkersLastCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of FinishedMarkersLast)(markerConfig, listFilters)
                            End If
                        Else
                            If markerReq.HasCounter Then
                                colCount = CountListItems(Of FinishedMarkersCount)(markerConfig, listFilters)
                            Else
                                colCount = CountListItems(Of FinishedMarkers)(markerConfig, listFilters)
                            End If
                        End If
                End Select

                ' The count is cached only when caching is on; otherwise every call goes to the
                ' database.
                If Settings.UseCache Then SaveToCache(cacheKey, colCount)
                Return colCount
            Finally
                Trace.Write("MARKERSLIST", "Count FullList - End")
            End Try

        End Function

        ''' <summary>
        ''' T selects the mapped view or table; the WHERE clause comes from GetDBListFilter for the
        ''' same configuration and filters.
        ''' </summary>
        Private Function CountListItems(Of T)(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem)) As Int32
            Return DBContext.CountItems(Of T)(MarkerListTools.GetDBListFilter(markerConfig, listFilters), True)
        End Function

        ''' <summary>
        ''' Builds the request flags that GetDBCount branches on.
        ''' </summary>
        Private Function CheckCountRequests(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem)) As MarkerListRequests
            ' HasCounter starts False and is not changed here; HasSteps is set when any filter
            ' uses ITEM:ETAPA, ITEM:ATTACHED or ITEM:STEPSTART, compared case-sensitively.
            Dim req As New MarkerListRequests() With {.HasCounter = False, .HasSteps = (listFilters.Where(Function(c) c.Identificador.Equals("ITEM:ETAPA") OrElse c.Identificador.Equals("ITEM:ATTACHED") OrElse c.Identificador.Equals("ITEM:STEPSTART")).Select(Function(c) c).Any)}

            Dim markerList = MarkerListTools.GetMainMarker(markerConfig)
            ' The main marker's Unico flag means only its last value per item is wanted, which
            ' selects the "Last" views.
            req.OnlyLastValues = markerList.Unico

            ' An active filter wins over a finished filter when both are present; with neither,
            ' the full view is used.
            If MarkerListTools.HasActiveFilter(markerConfig, listFilters) Then
                req.ListType = MarkerListRequests.ListTypes.Active
            ElseIf MarkerListTools.HasFinishedFilter(markerConfig, listFilters) Then
                req.ListType = MarkerListRequests.ListTypes.Finished
            Else
                req.ListType = MarkerListRequests.ListTypes.Full
            End If


            Return req

        End Function

        ''' <summary>
        ''' Builds aggregated groups for a chart or summary, working on a copy of the configuration
        ''' so the caller's field list is not trimmed.
        ''' </summary>
        Friend Function ListGrouped(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem)) As IEnumerable(Of GroupedMarkers)
            Try
                Dim mc = CloneConfig(markerConfig)
                MarkersUpdate.CheckOnlineUpdate(mc, True)


                Trace.Write("MARKERSLIST", "MarkersCollection.ListGrouped - Start")

                ' This filter list is used only for the cache key; the List call below receives
                ' the raw listFilters.
                Dim listFilter = MarkerListTools.GetListFilters(mc, listFilters, FilterSelection.All)

                ' Collects every identifier the grouping needs: configured filters, extra request
                ' filters, grouping or main-marker fields and referenced value fields. Campos is
                ' then cut down to these.
                Dim filtroOriginal As New List(Of String)
                Dim markerName As String = MarkerListTools.GetMainMarkerName(markerConfig)
                If mc.Filtros?.Any() Then filtroOriginal = mc.Filtros.Select(Function(c) c.Identificador).Distinct().ToList()

                If listFilters?.Any() Then
                    Dim listFilter2 As IEnumerable(Of FiltroListagem) = listFilters.Where(Function(c) Not filtroOriginal.Contains(c.Identificador))
                    Dim adcFilters As IEnumerable(Of String) = listFilter2.Select(Function(c) c.Identificador).Distinct()
                    If adcFilters?.Any Then filtroOriginal.AddRange(adcFilters)
                End If

                Dim mainFields As String()

                ' A field is kept if it defines a grouping, is the main marker, or has a database
                ' column for the main marker.
                mainFields = mc.Campos.Where(Function(c) c.Agrupamento <> TipoAgrupamento.AgrupamentoItens OrElse c.MarcadorPrincipal OrElse Not String.IsNullOrWhiteSpace(MarkerListTools.GetDBFieldName(c.Identificador, markerName))).Select(Function(c) c.Identificador).Distinct().ToArray()
                If mainFields?.Any Then
                    mainFields = mainFields.Where(Function(f) Not String.IsNullOrWhiteSpace(f) AndAlso Not filtroOriginal.Contains(f)).Select(Function(f) f).ToArray()
                    If mainFields?.Any Then filtroOriginal.AddRange(mainFields)
                End If


                ' Fields named in ValoresAgrupamento supply the numbers for averages and sums, so
                ' they must survive the trim as well.
                Dim groupValues As IEnumerable(Of String) = mc.Campos.Where(Function(c) c.Agrupamento <> TipoAgrupamento.AgrupamentoItens AndAlso Not String.IsNullOrWhiteSpace(c.ValoresAgrupamento)).Select(Function(c) c.ValoresAgrupamento).Distinct()
                If groupValues?.Any Then
                    groupValues = groupValues.Where(Function(f) Not filtroOriginal.Contains(f)).Select(Function(f) f).ToArray()
                    If groupValues?.Any Then filtroOriginal.AddRange(groupValues)
                End If

                ' Trimming the fields narrows what List loads and also changes the cache key
                ' computed from mc.
                mc.Campos = mc.Campos.Where(Function(c) filtroOriginal.Contains(c.Identificador)).Select(Function(c) c).ToList()


                Dim groupedList As IEnumerable(Of GroupedMarkers)

                ' The key uses the trimmed copy, so two configurations differing only in dropped
                ' fields share a cache entry.
                Dim cacheKey As String = GetCacheKey(mc, listFilter, "GROUPEDLIST", 0, 0)
                groupedList = GetFromCache(cacheKey)

                ' An empty cached list counts as a miss, so an empty result is recomputed on each
                ' call.
                If groupedList IsNot Nothing AndAlso groupedList.Any Then
                    ' Applied to cached results as well as fresh ones, so true/false labels are
                    ' translated whichever path returns.
                    CheckGroupedResult(cacheKey, groupedList)
                    Return groupedList
                End If

                Dim col = List(mc, listFilters, 0, 0)
                ' While the item list is still loading, a grouped placeholder is returned so the
                ' caller can show the same waiting state.
                If TypeOf col Is WaitingResults(Of MarkerItem) Then Return New WaitingResults(Of GroupedMarkers)

                groupedList = GroupList(col, mc, Nothing)

                If Settings.UseCache() Then SaveToCache(cacheKey, groupedList)

                CheckGroupedResult(cacheKey, groupedList)

                Return groupedList
            Finally
                Trace.Write("MARKERSLIST", "MarkersCollection.ListGrouped - End")
            End Try

        End Function

        'O marcador de Processo pode receber valores 0 ou 1, para finalizados ou não.
        'conforme solicitação do cliente, colocar os valores "Finalizado" ou "Não Finalizado" para 1 e 0 respectivamente
        'uma vez que o marcador foi definido com lista de escolha
        Private Function CloneConfig(ByVal markerConfig As Configuracao) As Configuracao
            ' Deep copy through a binary serialization round trip; later changes to the copy, such
            ' as trimming Campos, do not reach the caller's object. Configuracao must be
            ' serializable in binary form.
            Dim cfgString = DrataVia.Library.Objects.ConvertObjectToString(markerConfig, System.Configuration.SettingsSerializeAs.Binary)
            Dim cfgObject = DirectCast(DrataVia.Library.Objects.GetObjectFromString(markerConfig.GetType(), System.Configuration.SettingsSerializeAs.Binary, cfgString), Configuracao)
            Return cfgObject
        End Function

        ''' <summary>
        ''' Relabels groups only when the cache key contains "GROUPED.ITEM_FINALIZADO", so it
        ''' depends on the key text GetCacheKey produces for that field.
        ''' </summary>
        Private Sub CheckGroupedResult(ByVal cachekey As String, ByRef responseList As IEnumerable(Of GroupedMarkers))
            If cachekey.Contains("GROUPED.ITEM_FINALIZADO") Then
                For Each groupItem In responseList

                    ' Lower-casing makes "True" and "TRUE" map as well; other names are left
                    ' unchanged. The items are changed in place.
                    Select Case groupItem.GroupItemName.ToLower()
                        Case "false"
                            groupItem.GroupItemName = "Não Finalizado"
                        Case "true"
                            groupItem.GroupItemName = "Finalizado"
                    End Select

                Next
            End If

        End Sub

        ''' <summary>
        ''' Aggregates a loaded item list by each item's GroupByValue, using the first field whose
        ''' grouping is not item grouping. fieldName is derived when blank.
        ''' </summary>
        Friend Function GroupList(ByVal baseList As IEnumerable(Of MarkerItem), ByVal markerConfig As Configuracao, ByVal fieldName As String) As IEnumerable(Of GroupedMarkers)
            Dim groupField As CampoListagem = markerConfig.Campos.Where(Function(c) c.Agrupamento <> TipoAgrupamento.AgrupamentoItens).Select(Function(c) c).FirstOrDefault()
            If String.IsNullOrWhiteSpace(fieldName) Then
                Dim markerName As String = MarkerListTools.GetMainMarkerName(markerConfig)
                fieldName = MarkerListTools.GetFieldName(groupField.Identificador, markerName)
                ' Executor markers (MKR:...EXEC) are grouped on the executor's id column, so "_ID"
                ' is appended; FixGroupData later turns the id into a user name.
                If groupField.Identificador.StartsWith("MKR:") AndAlso groupField.Identificador.EndsWith("EXEC") Then
                    fieldName = $"{fieldName}_ID"
                End If
            End If

            ' When the group field names a value field, that field's column supplies the numbers
            ' to average or sum, overriding the derived fieldName.
            If Not String.IsNullOrWhiteSpace(groupField.ValoresAgrupamento) Then
                Dim groupField2 As CampoListagem = markerConfig.Campos.Where(Function(c) Not String.IsNullOrWhiteSpace(groupField.ValoresAgrupamento) AndAlso c.Identificador.Equals(groupField.ValoresAgrupamento, StringComparison.InvariantCultureIgnoreCase)).Select(Function(c) c).FirstOrDefault()
                If groupField2 IsNot Nothing Then
                    fieldName = groupField2.FieldName
                End If
            End If

            Dim result As IEnumerable(Of GroupedMarkers) = Nothing

            ' Counting is also used whenever no value field is set. Example: items with
            ' GroupByValue "A","A","B" give A=2 and B=1.
            If groupField.Agrupamento = TipoAgrupamento.Conta OrElse String.IsNullOrWhiteSpace(groupField.ValoresAgrupamento) Then
                result = baseList.GroupBy(Function(g) g.GroupByValue, Function(v, i) New With {.GroupByValue = v, .Group = i}).Select(Function(grp) New GroupedMarkers(grp.GroupByValue, grp.Group.Count(), grp.GroupByValue)).ToList()
            ElseIf groupField.Agrupamento = TipoAgrupamento.Media Then
                ' Average and sum convert each item's field value with CDbl, so non-numeric values
                ' raise an exception; any other grouping with a value field leaves result as
                ' Nothing.
                result = baseList.GroupBy(Function(g) g.GroupByValue, Function(v, i) New With {.GroupByValue = v, .Group = i}).Select(Function(grp) New GroupedMarkers(grp.GroupByValue, grp.Group.Average(Function(x) CDbl(x.GetMarkerPropertyValue(fieldName))), grp.GroupByValue)).ToList()
            ElseIf groupField.Agrupamento = TipoAgrupamento.Soma Then
                result = baseList.GroupBy(Function(g) g.GroupByValue, Function(v, i) New With {.GroupByValue = v, .Group = i}).Select(Function(grp) New GroupedMarkers(grp.GroupByValue, grp.Group.Sum(Function(x) CDbl(x.GetMarkerPropertyValue(fieldName))), grp.GroupByValue)).ToList()
            End If

            If result IsNot Nothing Then
                Dim totalItens As Double = 0
                If markerConfig.AddPct Then
                    ' With AddPct the grand total of the group values turns each tooltip into a
                    ' share: A=2, B=1 gives a total of 3 and an A tooltip of about 66.7 %.
                    totalItens = result.Where(Function(f) IsNumeric(f.GroupItemValue)).Select(Function(f) f.GroupItemValue).Sum()
                End If

                For Each groupItem In result

                    FixGroupData(groupItem, groupField.Identificador)

                    ' Title and tooltip get the same formatted value; the tooltip is replaced by
                    ' the percentage only when a positive total exists.
                    groupItem.GroupItemTitle = MarkerListTools.GetFormattedValue(groupItem.GroupItemValue.ToString(), groupField.Formato)
                    groupItem.GroupItemToolTip = MarkerListTools.GetFormattedValue(groupItem.GroupItemValue.ToString(), groupField.Formato)
                    If totalItens > 0 Then
                        groupItem.GroupItemToolTip = $"{MarkerListTools.GetFormattedValue((groupItem.GroupItemValue / totalItens * 100).ToString(), groupField.Formato)} %"
                    End If
                Next

                ' Groups are ordered by GroupSortValue, which FixGroupData sets from the raw
                ' value, so ordering follows ids or raw values rather than display names.
                result = result.Select(Function(d) d).OrderBy(Function(d) d.GroupSortValue)
            End If

            Return result

        End Function

        ''' <summary>
        ''' Lazily loads all SLA records once and reuses them for every later call.
        ''' </summary>
        Private ReadOnly Property SLAList As IEnumerable(Of Objects.EtapaSla)
            Get
                If _SLAList IsNot Nothing Then Return _SLAList
                _SLAList = EtapaSla.List()
                Return _SLAList
            End Get
        End Property

        ''' <summary>
        ''' Turns a group's raw value into a display name according to the grouping identifier,
        ''' keeping the raw value as the sort key.
        ''' </summary>
        Public Sub FixGroupData(ByRef groupItem As GroupedMarkers, ByVal groupIdentifier As String)
            ' Blank group names are shown as "-" so the group still has a visible label.
            If String.IsNullOrWhiteSpace(groupItem.GroupItemName) Then groupItem.GroupItemName = "-"

            ' Captured before any renaming below, so sorting stays by the raw value.
            groupItem.GroupSortValue = groupItem.GroupItemName


            If groupIdentifier = "ITEM:PROCESSOSLA" OrElse groupIdentifier = "ITEM:ETAPASLA" Then
                Dim selectedId = 0
                ' A non-numeric value looks up SLA id 0; when no SLA matches, the raw value stays
                ' as the name.
                If IsNumeric(groupItem.GroupSortValue) Then selectedId = CInt(groupItem.GroupSortValue)
                Dim oSla = SLAList.Where(Function(s) s.Id = selectedId).Select(Function(s) s).FirstOrDefault
                If oSla IsNot Nothing Then groupItem.GroupItemName = oSla.Nome
            ElseIf groupIdentifier = "ITEM:OWNER" OrElse groupIdentifier = "ITEM:ATTACHED" Then
                If IsNumeric(groupItem.GroupItemName) Then
                    ' Owner and attached-user groups hold user ids, shown as the user's name.
                    groupItem.GroupItemName = Dados.GetUserName(CInt(groupItem.GroupItemName))
                End If
            ElseIf groupIdentifier.StartsWith("MKR:") AndAlso groupIdentifier.EndsWith("EXEC") Then
                If IsNumeric(groupItem.GroupItemName) Then
                    groupItem.GroupItemName = Dados.GetUserName(CInt(groupItem.GroupItemName))
                Else
                    ' Non-numeric executor values get sort key "0", which places them together
                    ' under the same key.
                    groupItem.GroupSortValue = "0"
                End If
            ElseIf groupIdentifier = "ITEM:ETAPA" Then
                Dim oEtapa As Objects.EtapaProcesso = Nothing
                If IsNumeric(groupItem.GroupSortValue) Then
                    ' Step groups hold step ids; an unknown or non-numeric id shows as "-" with
                    ' sort key "0".
                    oEtapa = EtapaProcesso.GetInfo(CInt(groupItem.GroupSortValue), Nothing)
                End If
                If oEtapa IsNot Nothing Then
                    groupItem.GroupItemName = oEtapa.Nome
                Else
                    groupItem.GroupItemName = "-"
                    groupItem.GroupSortValue = "0"
                End If
            ElseIf groupIdentifier = "ITEM:ETAPAFINALIZADA" Then
                ' The name is converted to Boolean here, so it must hold a Boolean value such as
                ' True or False.
                groupItem.GroupItemName = ListSteps.GetStepFinishedText(CType(groupItem.GroupItemName, Boolean))
            End If

        End Sub

        ''' <summary>
        ''' Loads marker items for a configuration and page window; with caching on, the load runs
        ''' in the background and the caller may receive a WaitingResults placeholder.
        ''' </summary>
        Friend Function List(ByVal markerConfig As Configuracao, ByVal listFilters As IEnumerable(Of FiltroListagem), ByVal maximumRows As Int32, ByVal startRowIndex As Int32) As IEnumerable(Of MarkerItem)
            Try
                Trace.Write("MARKERSLIST", "MarkersCollection.List - Start")

                Dim markerIdentifier As String = MarkerListTools.GetMainMarkerIdentifier(markerConfig)

                ' The key includes the filters, page size and start row, so each page is cached
                ' separately.
                Dim cacheKey = GetCacheKey(markerConfig, MarkerListTools.GetListFilters(markerConfig, listFilters, FilterSelection.All), "ZURIMARKERS", maximumRows, startRowIndex)

                Dim respList As IEnumerable(Of MarkerItem) = Nothing
                If Settings.UseCache() Then
                    respList = TryCast(GetFromCache(cacheKey), IEnumerable(Of MarkerItem))
                End If
                ' A cached WaitingResults placeholder is also returned here, so concurrent callers
                ' see the waiting state and do not start a second load.
                If respList IsNot Nothing Then Return respList

                If Settings.UseCache() Then
                    ' The wait key is per main marker and process list, so it blocks new loads for
                    ' the same marker set whatever the filters or page.
                    Dim mainKey As String = $"MarkersCollection.MarkerExecWait.{markerIdentifier}.{String.Join("-", markerConfig.Processos)}"

                    If Settings.WaitMarkerExecute() Then
                        ' Another load for this marker set is still running, so the caller gets a
                        ' placeholder at once.
                        If DrataVia.Library.CacheManagement.GetFromCache(mainKey) IsNot Nothing Then Return New WaitingResults(Of MarkerItem)

                        Dim waitTime As Integer = DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Markers.ExecWaitSeconds", 0)

                        ' A setting of 0 stores the flag without a timeout; otherwise it expires
                        ' after that many seconds even if ListAsync never clears it.
                        If waitTime = 0 Then
                            DrataVia.Library.CacheManagement.SaveToCache(mainKey, True)
                        Else
                            DrataVia.Library.CacheManagement.SaveToCache(mainKey, True, waitTime, Nothing)
                        End If

                    End If

                    ' Context placeholders in the configuration's filter operands are resolved
                    ' here on the request thread; the caller's configuration object is changed in
                    ' place.
                    For Each filtro As FiltroListagem In markerConfig.Filtros
                        filtro.Operador1 = Library.ContextManagement.ContextManager.ReplaceContextValues(filtro.Operador1)
                        filtro.Operador2 = Library.ContextManagement.ContextManager.ReplaceContextValues(filtro.Operador2)
                    Next

                    Dim config = New ListConfig With {
                        .Key = cacheKey,
                        .MarkerConfig = markerConfig,
                        .Filters = listFilters,
                        .MaximumRows = maximumRows,
                        .StartRowIndex = startRowIndex,
                        .Context = HttpContext.Current,
                        .SleepSeconds = DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Markers.TestSleepSeconds", 0),
                        .WaitKey = mainKey
                    }
                    ' The placeholder is cached before the task starts, so the background result
                    ' always overwrites it and never the other way round.
                    respList = New WaitingResults(Of MarkerItem)()
                    SaveToCache(cacheKey, respList)
                    Task.Factory.StartNew(AddressOf ListAsync, config, System.Threading.CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.Default)

                    ' Polls once a second for the configured number of seconds (default 5),
                    ' returning as soon as the cached entry is no longer a placeholder.
                    Dim waitSeconds As Integer = DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Markers.CacheWaitSeconds", 5)
                    For i As Integer = 1 To waitSeconds
                        System.Threading.Thread.Sleep(1000)
                        Dim tempList As IEnumerable(Of MarkerItem) = TryCast(GetFromCache(cacheKey), IEnumerable(Of MarkerItem))
                        ' After a failed background load the cached exception is not a MarkerItem
                        ' list, so TryCast gives Nothing and Nothing is returned.
                        If Not TypeOf tempList Is WaitingResults(Of MarkerItem) Then Return tempList
                    Next
                    ' Time is up and the load is still running: the placeholder goes back to the
                    ' caller.
                    Return respList
                End If

                ' Caching disabled: loads synchronously; the result is still written under the
                ' key.
                respList = CollectionLoading.LoadCollection(markerConfig, listFilters, maximumRows, startRowIndex)

                SaveToCache(cacheKey, respList)

                Return respList
            Finally
                Trace.Write("MARKERSLIST", "MarkersCollection.List - End")
            End Try
        End Function

        ''' <summary>
        ''' Background body started by List: loads the collection, replaces the placeholder with it
        ''' and then clears the marker-set wait flag.
        ''' </summary>
        Private Sub ListAsync(ByVal cfg As Object)
            Dim config = TryCast(cfg, ListConfig)

            System.Globalization.CultureInfo.CurrentCulture = MarkerListTools.GetCulture()
            System.Globalization.CultureInfo.CurrentUICulture = MarkerListTools.GetCulture()

            ' Optional delay from the TestSleepSeconds setting, applied before loading.
            If config.SleepSeconds > 0 Then System.Threading.Thread.Sleep(config.SleepSeconds * 1000)

            If config?.Key Is Nothing OrElse String.IsNullOrWhiteSpace(config.Key) Then Return

            'esse OBJETO é usado somente para informar que chamada está sendo executada em modo assíncrono; caso
            'chamada original carregue o conteúdo da tela antes do final da execução, o sistema recupera DESSE OBJETO
            'a mensagem que deve retornar informando que o resultado ainda não está disponível
            Dim respList As Object
            ' A failure is logged and its exception replaces the waiting placeholder, which List reads
            ' as no list (Nothing), so the list no longer reports that it is loading.
            Try
                respList = CollectionLoading.LoadCollection(config.MarkerConfig, config.Filters, config.MaximumRows, config.StartRowIndex)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "MarkersCollection.ListAsync", ex.ToString, CType(111000, Monitoring.EventCodes), Nothing)
                respList = ex
            End Try

            ' The request's HttpContext captured in List is restored on the worker thread before
            ' the cache is written.
            HttpContext.Current = config.Context

            'grava em cache o objeto carregado
            SaveToCache(config.Key, respList)
            'elimina a variável do cache indicando que o resultado está disponível
            DrataVia.Library.CacheManagement.RemoveFromCache(config.WaitKey)
        End Sub


    End Module
End Namespace
