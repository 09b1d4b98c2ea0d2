' Builds the list of marker items shown by a listing configuration, along one of two paths. When
' NeedsFilterList or NeedsFilterSort asks for work outside the database, PreFilterItems first
' narrows the candidate items. ReadChunks then loads their rows 200 item ids at a time, and
' FilterList, SortList and Skip/Take finish the filtering, ordering and paging in memory.
' Otherwise GetListFromDB pages directly in the database, choosing a typed view from the request
' shape that CheckListRequests computes, and caches results in CacheManagement. GetReturnList
' turns raw markers into MarkerItem objects, and its AddFieldValue reads DATA fields from
' ItemCache.CacheInfo, so LoadCacheValues runs before GetReturnList on the direct and chunked
' paths.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Domain.Core
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.MarkerList

Namespace Markers

    ''' <summary>
    ''' The module declares no fields of its own; state shared between calls lives in
    ''' CacheManagement, ItemCache.CacheInfo and the Configuracao object passed in.
    ''' </summary>
    Module CollectionLoading

#Region "Collection Loading"

        ''' <summary>
        ''' Returns one page of items, or every item when maximumRows is 0. Each exit yields a list,
        ''' so an empty result is an empty list and never Nothing. A page may come from database
        ''' paging or from Skip/Take applied after in-memory filtering and sorting.
        ''' </summary>
        Friend Function LoadCollection(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(Of MarkerItem)

            ' The online update check runs only when the first page is requested, so later page
            ' requests for the same listing do not repeat it.
            If startRowIndex = 0 Then
                MarkersUpdate.CheckOnlineUpdate(markerConfig, False)
            End If

            Dim resultList As List(Of MarkerItem)
            ' The filters are materialised once because they are enumerated several times below,
            ' by the pre-filter split, the id exclusion and FilterList.
            Dim markerFilters As List(Of FiltroListagem) = GetListFilters(markerConfig, listFilters.ToList, FilterSelection.Main).ToList
            'If the report needs any manipulation outside the database, or if the search is over and summarized field
            If NeedsFilterList(markerFilters, GetMainMarkerIdentifier(markerConfig)) OrElse NeedsFilterSort(markerConfig) Then
                ' Only these pre-filters are resolved up front into a set of item ids. The
                ' remaining filters are applied either in the chunked database queries or in
                ' memory.
                Dim preFilterList As IEnumerable(Of FiltroListagem) = GetPreFilters(markerFilters, GetMainMarkerIdentifier(markerConfig))
                ' PreFilterItems gives Nothing when no pre-filter produced a list, meaning nothing
                ' was narrowed. It gives an empty list when the pre-filters were intersected down
                ' to no items.
                Dim preFilteredItems As List(Of MarkerItem) = PreFilterItems(markerConfig, preFilterList)
                ' The pre-filters matched no item at all, so the database is not queried.
                If preFilteredItems IsNot Nothing AndAlso preFilteredItems.Count = 0 Then Return New List(Of MarkerItem)

                If preFilteredItems Is Nothing Then
                    ' Nothing was narrowed, so the whole list is read unpaged (0, 0), because
                    ' filtering, sorting and paging happen in memory afterwards.
                    resultList = GetReturnList(GetListFromDB(markerConfig, markerFilters, 0, 0), markerConfig)
                    If resultList Is Nothing Then Return New List(Of MarkerItem)
                Else
                    ' Identifiers are lower-cased and trimmed on both sides so that the exclusion
                    ' below matches regardless of case or padding.
                    Dim preFilterIds As String() = preFilterList.Select(Function(p) p.Identificador.ToLower.Trim).ToArray
                    ' Filters already satisfied by the pre-filter result are dropped, so each
                    ' chunk query carries only the filters that still need the database.
                    Dim idArray As FiltroListagem() = (From f In markerFilters Where Not preFilterIds.Contains(f.Identificador.ToLower.Trim) Select f).ToArray
                    resultList = New List(Of MarkerItem)
                    Dim chunkLooper As Integer = 0
                    ' Each call reads one chunk of 200 pre-filtered items and returns True only
                    ' when that chunk was full. With 450 items, chunks 0 and 1 hold 200 each and
                    ' chunk 2 holds 50, which stops the loop. With exactly 400 items, a third call
                    ' is made for an empty chunk.
                    While ReadChunks(resultList, idArray, markerConfig, preFilteredItems, chunkLooper)
                        chunkLooper += 1
                    End While
                End If

                ' Pre-filters are removed here too, and skipStepCheck is True, so step fields are
                ' not evaluated in this pass.
                FilterList(resultList, RemovePreFilters(markerFilters, preFilterList), GetMainMarkerName(markerConfig), True)

                ' The sort is repeated in memory because rows gathered chunk by chunk carry no
                ' overall database order.
                If NeedsFilterSort(markerConfig) Then SortList(resultList, markerConfig)

                ' Paging is applied only after the full filtered and sorted list exists. For
                ' example, startRowIndex 40 with maximumRows 20 keeps items 41 to 60.
                If maximumRows > 0 Then
                    resultList = (From m In resultList Select m).Skip(startRowIndex).Take(maximumRows).ToList
                End If

            Else
                ' Filtering, sorting and paging are all delegated to the database query here, so
                ' only the requested page is read.
                Dim itemList As IEnumerable(Of IWMarker) = GetListFromDB(markerConfig, markerFilters, maximumRows, startRowIndex)
                ' AddFieldValue, called from GetReturnList, reads DATA field values from
                ' ItemCache.CacheInfo, so the cache must be loaded for these items first.
                ItemCache.CacheInfo.LoadCacheValues(itemList)
                resultList = GetReturnList(itemList, markerConfig)
                If resultList Is Nothing Then Return New List(Of MarkerItem)
            End If

            'NEED TO LOAD THE CORRECT STEP VALUES !!!!
            If maximumRows > 0 Then
                ' Step columns are filled only for paged results that show a field whose
                ' identifier contains ETAPA or STEP. The page is re-read from AllMarkersSteps by
                ' Id, because CheckListRequests leaves steps out of paged queries.
                If markerConfig.Campos.Any(Function(x) x.Mostrar AndAlso (x.Identificador.Contains("ETAPA") OrElse x.Identificador.Contains("STEP"))) Then
                    Dim itemIds As String = "Id"
                    Dim separator As String = ";"
                    ' The page order is captured before the re-query, which returns rows in its
                    ' own order.
                    Dim pageOrder As List(Of Object) = (From c As MarkerItem In resultList Select CObj(c.Id)).ToList
                    ' The ids of the page are joined with ";" into a single IN filter on Id.
                    Dim listFilter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateInFilter(itemIds, String.Join(separator, (From c As MarkerItem In resultList Select c.Id)), ";", False))
                    ' The re-query is limited to rows of the main marker.
                    listFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("MarkerName", IListFilter.CompareType.Equal, GetMainMarkerName(markerConfig), True)))
                    resultList = GetReturnList(DBContext.ListItems(Of AllMarkersSteps)(Nothing, listFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Local), markerConfig)
                    If resultList Is Nothing Then Return New List(Of MarkerItem)
                    ' Each row is placed at its position in the captured page order. A row whose
                    ' Id is not in that order gets index -1 and sorts first.
                    resultList = resultList.OrderBy(Function(r) pageOrder.IndexOf(r.Id)).ToList
                End If

            End If

            Return resultList

        End Function
        ''' <summary>
        ''' Appends to fullList the converted rows for one 200-item slice of itemIds. The slice is
        ''' chosen by iterationNumber. The return value tells the caller whether another slice may
        ''' follow.
        ''' </summary>
        Private Function ReadChunks(ByRef fullList As List(Of MarkerItem), filters As IEnumerable(Of FiltroListagem), markerConfig As Configuracao, itemIds As List(Of MarkerItem), iterationNumber As Integer) As Boolean
            Dim newFilters As New List(Of FiltroListagem)
            newFilters.AddRange(filters)
            ' The slice window moves by 200 per iteration; for example, iteration 2 skips 400
            ' items and takes the next 200.
            Dim currentItemList As List(Of MarkerItem) = (From i In itemIds Select i).Skip(iterationNumber * 200).Take(200).ToList
            ' The chunk is bound to the database through an IN filter on ITEMID built from the
            ' items' ItemWorkflowId values joined with ";".
            newFilters.Add(New FiltroListagem With {
                     .Identificador = "ITEM:ITEMID",
                     .NomeCampo = "ITEMID",
                     .Operacao = "IN",
                     .Operador1 = String.Join(";", (From c In currentItemList Select c.ItemWorkflowId))
                 })
            ' The subprocess IN filter is added only when at least one item in the slice has a
            ' positive SubProcessId. The joined list then also includes the zeros of the other
            ' items.
            If currentItemList.Any(Function(c) c.SubProcessId > 0) Then
                newFilters.Add(New FiltroListagem With {
                     .Identificador = "ITEM:SUBPROCESSOID",
                     .NomeCampo = "SUBPROCESSID",
                     .Operacao = "IN",
                     .Operador1 = String.Join(";", (From c In currentItemList Select c.SubProcessId))
                 })
            End If
            ' The query is unpaged because the slice size already limits how many items are
            ' requested.
            Dim returnList As IEnumerable(Of IWMarker) = GetListFromDB(markerConfig, newFilters, 0, 0)
            ItemCache.CacheInfo.LoadCacheValues(returnList)
            ' An empty or missing chunk result adds nothing, but the loop still relies on the
            ' slice size to decide whether to continue.
            If returnList IsNot Nothing AndAlso returnList.Any Then fullList.AddRange(GetReturnList(returnList, markerConfig))
            ' A full slice means more items may remain. A short slice ends the loop in
            ' LoadCollection.
            Return currentItemList.Count = 200
        End Function
        ''' <summary>
        ''' Returns Nothing for a missing or empty input, and every caller turns that into an empty
        ''' list. Otherwise it returns one MarkerItem per raw marker, in input order.
        ''' </summary>
        Private Function GetReturnList(baseList As IEnumerable(Of IWMarker), markerConfig As Configuracao) As List(Of MarkerItem)
            If baseList Is Nothing OrElse Not baseList.Any Then Return Nothing

            Dim mainMarkerName As String = GetMainMarker(markerConfig).MarkerName
            ' This is a deferred query, so it is evaluated again by Any and by each GetDynamicItem
            ' loop.
            Dim dynFields = From cf In markerConfig.Campos Where IsDynamicField(cf.Identificador, mainMarkerName)
            Dim groupPropertyName As String = GetGroupByPropertyName(markerConfig)
            ' The per-field work in GetDynamicItem, which can include a database query per field,
            ' runs only when the configuration has dynamic fields.
            If dynFields IsNot Nothing AndAlso dynFields.Any Then
                Return (From m In baseList Select GetDynamicItem(m, mainMarkerName, dynFields, groupPropertyName)).ToList
            Else
                Return (From m In baseList Select New MarkerItem(m, groupPropertyName)).ToList
            End If
        End Function
        ''' <summary>
        ''' Each dynamic field is filled independently on the same item. A failure in one field is
        ''' logged inside AddFieldValue and does not stop the others.
        ''' </summary>
        Private Function GetDynamicItem(itemInfo As IWMarker, mainMarker As String, dynFields As IEnumerable(Of CampoListagem), groupPropertyName As String) As MarkerItem
            Dim markerInfo As MarkerItem = New MarkerItem(itemInfo, groupPropertyName)
            For Each fld As CampoListagem In dynFields
                AddFieldValue(markerInfo, itemInfo, fld, mainMarker)
            Next

            Return markerInfo
        End Function

        ''' <summary>
        ''' Chooses the value source from the field identifier: main marker fields read the current
        ''' marker, other marker fields query that marker's rows, DATA fields read the item cache,
        ''' and ITEM:OWNER resolves a user name. Any exception is logged and swallowed, leaving the
        ''' field unset.
        ''' </summary>
        Private Sub AddFieldValue(ByRef markerInfo As MarkerItem, itemInfo As IWMarker, fieldInfo As CampoListagem, mainMakerName As String)
            Try
                Dim fieldName As String = GetFieldName(fieldInfo.Identificador, mainMakerName)

                If IsMainMarkerField(fieldInfo.Identificador, mainMakerName) Then
                    'MAIN MARKER OR JOIN FIELD
                    markerInfo.SetMarkerPropertyValue(fieldName, GetMarkerPropertyValue(fieldInfo.Identificador, itemInfo))
                ElseIf IsOtherMarkerField(fieldInfo.Identificador, mainMakerName) Then
                    ' This runs one query per item and field, reading finished or active marker
                    ' rows according to the item's Finished flag.
                    Dim markers As IEnumerable(Of IWMarker) = GetMarkersFromDB(markerInfo.ItemProcessId, markerInfo.SubProcessId, GetMarkerName(fieldInfo.Identificador), markerInfo.Finished)
                    If markers IsNot Nothing AndAlso markers.Any Then
                        If fieldInfo.Unico Then
                            ' For a unique field, only the latest execution by ExecDate is shown,
                            ' and MarkerCount is set to the total number of rows so that COUNT
                            ' fields report it.
                            Dim lastMarkerItem As IWMarker = (From m As IWMarker In markers Order By m.ExecDate Select m).Last
                            lastMarkerItem.MarkerCount = markers.Count
                            ' EXEC fields also store the executing user id under the field name
                            ' with "_ID" appended; for example, X_EXEC also sets X_EXEC_ID.
                            If fieldName.EndsWith("EXEC") Then
                                markerInfo.SetMarkerPropertyValue(String.Format("{0}_ID", fieldName), lastMarkerItem.ExecUserId)
                                markerInfo.SetMarkerPropertyValue(fieldName, GetMarkerPropertyValue(fieldInfo.Identificador, lastMarkerItem))
                            Else
                                markerInfo.SetMarkerPropertyValue(fieldName, GetMarkerPropertyValue(fieldInfo.Identificador, lastMarkerItem))
                            End If
                        Else
                            ' For a non-unique field, all values are shown in query order,
                            ' separated by "<br />". AppendLine adds a line break after each
                            ' piece; for values A and B the text is A, break, <br />, break, B,
                            ' break.
                            Dim fieldValue As New Text.StringBuilder
                            Dim n As Integer = 0
                            For Each nextMarker As IWMarker In markers
                                If n > 0 Then fieldValue.AppendLine("<br />")
                                fieldValue.AppendLine(GetMarkerPropertyValue(fieldInfo.Identificador, nextMarker))
                                n += 1
                            Next
                            markerInfo.SetMarkerPropertyValue(fieldName, fieldValue.ToString)
                        End If
                    Else
                        ' An item without rows for that marker gets an empty string rather than
                        ' keeping any earlier value.
                        markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
                    End If
                ElseIf fieldInfo.Identificador.StartsWith("DATA:") Then
                    ' A DATA field that maps to an object property of the item is left as the item
                    ' already holds it. This early exit also skips UpdateStepValues.
                    If markerInfo.IsObjectProperty(fieldName) Then
                        Exit Sub
                    End If
                    Dim cacheValue As String = ItemCache.CacheInfo.GetFieldValue(markerInfo.ItemWorkflowId, markerInfo.ProcessId, markerInfo.SubProcessId, fieldInfo.Identificador)
                    ' AutoFormatFields defaults to True. When it is on, a cached value is stored
                    ' as a date if recognised, otherwise as a Double if it parses in the current
                    ' culture, and otherwise as the raw string.
                    If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Markers.AutoFormatFields", True) Then
                        If Library.DateTime.eData(cacheValue) Then
                            markerInfo.SetMarkerPropertyValue(fieldName, Library.DateTime.CData(cacheValue))
                        Else
                            'NUMERIC VALUE ?
                            Dim numValue As Double
                            If Double.TryParse(cacheValue, numValue) Then
                                markerInfo.SetMarkerPropertyValue(fieldName, numValue)
                            Else
                                markerInfo.SetMarkerPropertyValue(fieldName, cacheValue)
                            End If
                        End If
                    Else
                        markerInfo.SetMarkerPropertyValue(fieldName, cacheValue)
                    End If
                ElseIf fieldInfo.Identificador.Equals("ITEM:OWNER") Then
                    ' The owner column shows the user name resolved from ItemOwner, not the id.
                    markerInfo.SetMarkerPropertyValue(fieldName, Tools.Dados.GetUserName(markerInfo.ItemOwner))
                End If

                ' UpdateStepValues is called for every field that reaches this point, including
                ' identifiers that matched none of the branches above.
                ListSteps.UpdateStepValues(markerInfo, fieldInfo.Identificador, fieldName)

            Catch ex As Exception
                ' The error is raised as a monitoring event with code 111000 and not rethrown, so
                ' list loading continues.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MarkersList AddValue", ex.ToString, CType(111000, Monitoring.EventCodes), Nothing)
            End Try

        End Sub
        ''' <summary>
        ''' Picks the property by identifier suffix, testing DATE, then VALUE, then EXEC, then
        ''' COUNT, so the first matching suffix wins. DATAEXEC is caught by the first test and
        ''' returns ExecDate, not a user name. An unmatched identifier returns Nothing.
        ''' </summary>
        Private Function GetMarkerPropertyValue(fieldIdentifier As String, markerInfo As IWMarker) As Object
            If fieldIdentifier.EndsWith("DATE") OrElse fieldIdentifier.Equals("DATAEXEC", StringComparison.InvariantCultureIgnoreCase) Then
                Return markerInfo.ExecDate
            ElseIf fieldIdentifier.EndsWith("VALUE") OrElse fieldIdentifier.Equals("MARKER", StringComparison.InvariantCultureIgnoreCase) OrElse fieldIdentifier.Equals("MARCADOR", StringComparison.InvariantCultureIgnoreCase) Then
                Return markerInfo.MarkerValue
            ElseIf fieldIdentifier.EndsWith("EXEC") Then
                Return Tools.Dados.GetUserName(markerInfo.ExecUserId)
            ElseIf fieldIdentifier.EndsWith("COUNT") Then
                Return markerInfo.MarkerCount
            Else
                Return Nothing
            End If
        End Function
#End Region

#Region "Collection Filtering"

        ''' <summary>
        ''' Resolves each pre-filter into a set of item and subprocess pairs and intersects the sets
        ''' on ItemWorkflowId alone. A filter that yields Nothing does not narrow the result. If no
        ''' filter yields a list, the result is Nothing.
        ''' </summary>
        Private Function PreFilterItems(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem)) As List(Of MarkerItem)

            Dim filterResult As List(Of MarkerItem) = Nothing
            Dim mainMarkerName As String = GetMainMarkerName(markerConfig)

            For Each currentFilter As FiltroListagem In listFilters
                ' A filter that cannot be expressed as a database pre-filter is skipped.
                Dim dbFilter As FilterItem = GetDBPreFilter(currentFilter, markerConfig)
                If dbFilter Is Nothing Then Continue For

                Dim fullFilterList As List(Of MarkerItem) = Nothing

                ' The prefix before the first colon, upper-cased, selects the source: marker rows,
                ' cached data fields or item steps. Other prefixes yield Nothing.
                Select Case currentFilter.Identificador.ToUpper.Split(":")(0)
                    Case "MKR" 'LOAD MARKER DATA
                        fullFilterList = New List(Of MarkerItem)
                        IsMakerLastValue(markerConfig.Campos, currentFilter.Identificador)
                        Dim isActiveFilter As Boolean = HasActiveFilter(markerConfig, listFilters)
                        Dim hasFinalizedFilter As Boolean = HasFinishedFilter(markerConfig, listFilters)

                        ' When the configuration shows this marker as unique, only the last-value
                        ' views are queried. The active view is used if an active filter is
                        ' present, otherwise the finished view if a finished filter is present,
                        ' otherwise the view of all markers.
                        If IsMakerLastValue(markerConfig.Campos, currentFilter.Identificador) Then  'THE PREDEFINED SELECTION FOR THE MARKER IS TO GET ONLY THE LAST VALUE OF THE MARKER !!!!!
                            Dim markerList As IEnumerable(Of BaseMarkers)

                            If isActiveFilter Then
                                markerList = DBContext.ListItems(Of ActiveMarkersLast)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                            ElseIf hasFinalizedFilter Then
                                markerList = DBContext.ListItems(Of FinishedMarkersLast)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                            Else
                                markerList = DBContext.ListItems(Of AllMarkersLast)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                            End If
                            If markerList Is Nothing Then Exit Select

                            ' Only ItemWorkflowId and SubProcessId are kept, because the result
                            ' serves as an id list for later chunked loading.
                            fullFilterList = (From m In markerList Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList

                            Exit Select
                        End If

                        'LOAD FULL LIST OF MARKER VALUES !!!!!!
                        Dim activeResults As IEnumerable(Of MarkerResult)

                        ' An active filter restricts the full-value search to active marker rows.
                        If isActiveFilter Then
                            activeResults = DBContext.ListItems(Of MarkerResult)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                            If activeResults Is Nothing Then Exit Select
                            fullFilterList = (From m In activeResults Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList

                            Exit Select
                        End If

                        Dim fmResult As IEnumerable(Of MarkerResultFinished)

                        ' A finished filter restricts the full-value search to finished marker
                        ' rows.
                        If hasFinalizedFilter Then
                            fmResult = DBContext.ListItems(Of MarkerResultFinished)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                            If fmResult Is Nothing Then Exit Select
                            fullFilterList = (From m In fmResult Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList

                            Exit Select
                        End If

                        ' With neither filter, active and finished rows are combined. A finished
                        ' pair is added only when the same ItemWorkflowId and SubProcessId pair is
                        ' not already present; for example, active (5,0) plus finished (5,0) and
                        ' (6,0) gives (5,0) and (6,0).
                        Dim listResult As IEnumerable(Of MarkerResult) = DBContext.ListItems(Of MarkerResult)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                        If listResult IsNot Nothing Then
                            fullFilterList = (From m In listResult Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList
                        End If

                        Dim listResult2 As IEnumerable(Of MarkerResultFinished) = DBContext.ListItems(Of MarkerResultFinished)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                        If listResult2 Is Nothing Then Exit Select
                        fullFilterList.AddRange((From m In listResult2 Where Not (From x As MarkerItem In fullFilterList Where x.ItemWorkflowId = m.ItemWorkflowId AndAlso x.SubProcessId = m.SubProcessId).Any Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList)
                    Case "DATA" 'LOAD FILTER FROM DATA FIELDS
                        ' The first configuration field with the same identifier is passed to the
                        ' cache lookup and may be Nothing if none matches.
                        Dim listFields As IEnumerable(Of CampoListagem) = (From c As CampoListagem In markerConfig.Campos Where c.Identificador = currentFilter.Identificador)
                        Dim currentField As CampoListagem = (From c In listFields Select c).FirstOrDefault
                        fullFilterList = New List(Of MarkerItem)
                        Dim markerItems As IEnumerable(Of IItemValueCache)
                        ' The two flags passed to the cache list follow the filters: True, False
                        ' with an active filter; False, True with a finished filter; and True,
                        ' True when neither filter is present.
                        If HasActiveFilter(markerConfig, listFilters) Then
                            markerItems = ItemCache.CacheInfo.List(dbFilter, True, False, currentField)
                            If markerItems Is Nothing Then Exit Select

                            fullFilterList = (From m In markerItems Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubprocessId}).Distinct.ToList
                            Exit Select
                        End If
                        If HasFinishedFilter(markerConfig, listFilters) Then
                            markerItems = ItemCache.CacheInfo.List(dbFilter, False, True, currentField)
                            If markerItems Is Nothing Then Exit Select

                            fullFilterList = (From m In markerItems Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubprocessId}).Distinct.ToList

                            Exit Select
                        End If

                        markerItems = ItemCache.CacheInfo.List(dbFilter, True, True, currentField)
                        If markerItems Is Nothing Then Exit Select

                        fullFilterList = (From m In markerItems Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubprocessId}).Distinct.ToList

                    Case "ITEM" 'LOAD FILTER FROM ITEM FIELDS

                        ' Only the ETAPA, ATTACHED and STEPSTART item filters query step rows. Any
                        ' other ITEM identifier leaves the list as Nothing and so does not narrow
                        ' the result.
                        If currentFilter.Identificador = "ITEM:ETAPA" OrElse currentFilter.Identificador = "ITEM:ATTACHED" OrElse currentFilter.Identificador = "ITEM:STEPSTART" Then
                            fullFilterList = New List(Of MarkerItem)
                            Dim stepItems As IEnumerable(Of EtapasItem) = DBContext.ListItems(Of EtapasItem)(Nothing, dbFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Local)
                            If stepItems IsNot Nothing Then
                                fullFilterList = (From m In stepItems Select New MarkerItem With {.ItemWorkflowId = m.ItemWorkflowId, .SubProcessId = m.SubProcessId}).Distinct.ToList
                            End If
                        End If
                End Select

                ' The first list seeds the result and later lists intersect it on ItemWorkflowId
                ' only. For example, {1,2,3} joined with {2,3,4} keeps 2 and 3, whatever their
                ' SubProcessId.
                If fullFilterList IsNot Nothing Then
                    If filterResult Is Nothing Then
                        filterResult = fullFilterList
                    Else
                        filterResult = (From r In filterResult Join p In fullFilterList On r.ItemWorkflowId Equals p.ItemWorkflowId Select r).ToList
                        If filterResult Is Nothing Then Return Nothing
                    End If
                End If
            Next

            Return filterResult

        End Function

        ''' <summary>
        ''' True when any MKR field in the configuration names the same marker, compared through
        ''' GetMarkerName, and is marked unique.
        ''' </summary>
        Public Function IsMakerLastValue(campos As List(Of CampoListagem), markerName As String) As Boolean
            Return (From c In (From f In campos Where f.Identificador.StartsWith("MKR:") AndAlso GetMarkerName(f.Identificador) = GetMarkerName(markerName) AndAlso f.Unico) Select c).Any
        End Function
        ''' <summary>
        ''' Applies in memory only the filters that have no database field name, each one narrowing
        ''' the list left by the previous one. The list is replaced through ByRef and becomes empty
        ''' as soon as any filter removes every item.
        ''' </summary>
        Friend Sub FilterList(ByRef baseList As List(Of MarkerItem), listFilters As IEnumerable(Of FiltroListagem), mainMarkerName As String, skipStepCheck As Boolean)
            'MANIPULATE DATA IN THE CODE TO FILTER ITEMS
            Dim postFilters As IEnumerable(Of FiltroListagem) = (From f As FiltroListagem In listFilters Where String.IsNullOrWhiteSpace(GetDBFieldName(f.Identificador, mainMarkerName)) Select f)
            If postFilters Is Nothing OrElse postFilters.Count = 0 Then Exit Sub
            For Each nextFilter As FiltroListagem In postFilters
                ' Step fields are skipped when requested, which LoadCollection does for its
                ' in-memory pass.
                If IsStepField(nextFilter.Identificador) AndAlso skipStepCheck Then Continue For
                Dim workList As IEnumerable(Of MarkerItem) = Nothing
                ' ToArray evaluates the filter immediately, so each filter runs once against the
                ' current list before baseList is replaced.
                workList = (From b In baseList Where ApplyFilter(b, nextFilter, mainMarkerName) Select b).ToArray
                If workList Is Nothing OrElse workList.Count = 0 Then
                    baseList = New List(Of MarkerItem)
                    Exit Sub
                End If
                baseList = workList.ToList
            Next

        End Sub

        ''' <summary>
        ''' Evaluates one filter against one item's property value. Operador1 and Operador2 come
        ''' from the filter, and an unsupported operation throws out of FilterList to the caller.
        ''' </summary>
        Private Function ApplyFilter(item As MarkerItem, filterInfo As FiltroListagem, mainMarkername As String) As Boolean
            Dim fieldIdentifier As String = GetFieldName(filterInfo.Identificador, mainMarkername)

            Dim itemValue As Object = item.GetMarkerPropertyValue(fieldIdentifier)

            Dim itemValue1 As String = filterInfo.Operador1
            Dim itemValue2 As String = filterInfo.Operador2
            Dim operation As String = filterInfo.Operacao

            Select Case filterInfo.Operacao
                Case "LIKE"
                    If itemValue Is Nothing Then Return False
                    ' The match is case-insensitive on the text form; for example, a value of
                    ' Lisboa matches lis.
                    Return itemValue.ToString.ToLower.Contains(itemValue1.ToLower) OrElse itemValue.ToString.Equals(itemValue1, System.StringComparison.CurrentCultureIgnoreCase)
                Case "EMPTY"
                    ' A missing value counts as empty, and a value whose text is blank or only
                    ' whitespace also passes.
                    If itemValue Is Nothing Then Return True
                    Return String.IsNullOrWhiteSpace(itemValue)
                Case "NOTEMPTY"
                    If itemValue Is Nothing Then Return False
                    Return Not String.IsNullOrWhiteSpace(itemValue)
                ' These operations return False for a missing value and otherwise delegate to
                ' CompareValues with both operands.
                Case "GT", "GE", "LT", "LE", "BETWEEN", "EQUAL", "NOTEQUAL"
                    If itemValue Is Nothing Then Return False
                    Return CompareValues(itemValue, itemValue1, itemValue2, operation)
                Case "DTGREATER"
                    If String.IsNullOrWhiteSpace(itemValue) OrElse Not IsDate(itemValue) Then Return False
                    ' Operador1 is a number of days. With 30, only dates on or before the current
                    ' moment minus 30 days pass, so older items are kept.
                    Return (CDate(itemValue) <= Now.AddDays(-1 * CInt(itemValue1)))
                Case "DTLESS"
                    If String.IsNullOrWhiteSpace(itemValue) OrElse Not IsDate(itemValue) Then Return False
                    ' With Operador1 of 30, dates from the current moment minus 30 days onward
                    ' pass, so recent items are kept.
                    Return (CDate(itemValue) >= Now.AddDays(-1 * CInt(itemValue1)))
                Case "IN"
                    ' A blank value never satisfies IN.
                    If String.IsNullOrWhiteSpace(itemValue) Then Return False
                    Return CompareValues(itemValue, itemValue1, itemValue2, operation)
                Case "NOTIN"
                    ' A blank value always satisfies NOT IN.
                    If String.IsNullOrWhiteSpace(itemValue) Then Return True
                    Return CompareValues(itemValue, itemValue1, itemValue2, operation)
                Case Else
                    Throw New Exception("FILTER TYPE NOT IMPLEMENTED FOR DYNAMIC VALUES !")
            End Select
        End Function

        ''' <summary>
        ''' Sorts only when a sort field is set or sorting is allowed. Without a sort field, items
        ''' are ordered by ExecDate in the configured direction. With one, items are first ordered
        ''' by ExecDate ascending, and the stable LINQ sort on the field keeps that order among
        ''' ties.
        ''' </summary>
        Friend Sub SortList(ByRef baseList As List(Of MarkerItem), markerConfig As Configuracao)
            If Not String.IsNullOrWhiteSpace(markerConfig.SortField) OrElse markerConfig.AllowSort Then
                'NEEDS TO SORT
                If String.IsNullOrWhiteSpace(markerConfig.SortField) Then
                    If markerConfig.SortAscending Then
                        baseList = (From m In baseList Select m).OrderBy(Function(m) m.ExecDate).ToList
                    Else
                        baseList = (From m In baseList Select m).OrderByDescending(Function(m) m.ExecDate).ToList
                    End If
                Else
                    Dim mainMarkerName As String = GetMainMarkerName(markerConfig)
                    Dim sortedList As IOrderedEnumerable(Of MarkerItem) = (From m In baseList Select m).OrderBy(Function(m) m.ExecDate)
                    ' Collects the distinct runtime types of the sort field across items to decide
                    ' whether raw values can be compared.
                    Dim typeList As IEnumerable(Of Type) = (From m As MarkerItem In sortedList Select m.GetMarkerPropertyType(GetFieldName(markerConfig.SortField, mainMarkerName))).Distinct
                    ' Exactly one non-Nothing type allows sorting on the raw values. Mixed types,
                    ' or none, fall back to the text form, where "10" sorts before "9".
                    If (From t In typeList Where t IsNot Nothing Select t).Count = 1 Then
                        If markerConfig.SortAscending Then
                            baseList = (From m In sortedList Select m).OrderBy(Function(m) m.GetMarkerPropertyValue(GetFieldName(markerConfig.SortField, mainMarkerName))).ToList
                        Else
                            baseList = (From m In sortedList Select m).OrderByDescending(Function(m) m.GetMarkerPropertyValue(GetFieldName(markerConfig.SortField, mainMarkerName))).ToList
                        End If

                    Else
                        If markerConfig.SortAscending Then
                            baseList = (From m In sortedList Select m).OrderBy(Function(m) m.GetMarkerPropertyValueString(GetFieldName(markerConfig.SortField, mainMarkerName))).ToList
                        Else
                            baseList = (From m In sortedList Select m).OrderByDescending(Function(m) m.GetMarkerPropertyValueString(GetFieldName(markerConfig.SortField, mainMarkerName))).ToList
                        End If
                    End If
                End If
            End If
        End Sub
#End Region

#Region "Collection Item Lists"

        ''' <summary>
        ''' Returns the raw marker rows for the configuration and filters, from cache when
        ''' available, otherwise from the typed view chosen by the list type and request flags. Any
        ''' exception is logged as an event and yields Nothing.
        ''' </summary>
        Private Function GetListFromDB(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(Of IWMarker)
            Try
                'Loading Base List
                Library.Trace.Write("MARKERSLIST", "Get FullList - Start")
                ' The cache key covers the configuration, the filters and both paging values, so
                ' each page is cached separately.
                Dim cacheKey As String = CacheManagement.GetCacheKey(markerConfig, listFilters, "MARKERBASELIST", maximumRows, startRowIndex)
                Dim fullList As IEnumerable(Of IWMarker) = CType(CacheManagement.GetFromCache(cacheKey), IEnumerable(Of IWMarker))
                ' A cache hit returns the stored list without querying.
                If fullList IsNot Nothing Then Return fullList

                Dim listRequests As MarkerListRequests = CheckListRequests(markerConfig, listFilters, maximumRows > 0, FilterSelection.Main)

                ' The empty default is what is returned and cached if no list type case matches.
                fullList = New List(Of AllMarkers)
                Select Case listRequests.ListType
                    Case MarkerListRequests.ListTypes.Full
                        If listRequests.OnlyLastValues Then
                            ' Both flags are Boolean, so And gives the same result here as
                            ' AndAlso.
                            If listRequests.HasSteps And listRequests.HasCounter Then
                                fullList = GetListItems(Of AllMarkersLastCountSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasSteps Then
                                fullList = GetListItems(Of AllMarkersLastSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasCounter Then
                                fullList = GetListItems(Of AllMarkersLastCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of AllMarkersLast)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If
                        Else
                            If listRequests.HasSteps And listRequests.HasCounter Then
                                ' Outside last-value mode, having both steps and counters maps to
                                ' the AllMarkers view.
                                fullList = GetListItems(Of AllMarkers)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasSteps Then
                                fullList = GetListItems(Of AllMarkersSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasCounter Then
                                fullList = GetListItems(Of AllMarkersCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of AllMarkersMinimal)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If
                        End If
                    Case MarkerListRequests.ListTypes.Active
                        If listRequests.OnlyLastValues Then
                            If listRequests.HasSteps And listRequests.HasCounter Then
                                fullList = GetListItems(Of ActiveMarkersLastCountSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasSteps Then
                                fullList = GetListItems(Of ActiveMarkersLastSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasCounter Then
                                fullList = GetListItems(Of ActiveMarkersLastCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of ActiveMarkersLast)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If
                        Else
                            If listRequests.HasSteps And listRequests.HasCounter Then
                                fullList = GetListItems(Of ActiveMarkersStepsCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasSteps Then
                                fullList = GetListItems(Of ActiveMarkersSteps)(markerConfig, listFilters, maximumRows, startRowIndex)
                            ElseIf listRequests.HasCounter Then
                                fullList = GetListItems(Of ActiveMarkersCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of ActiveMarkers)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If
                        End If
                    ' Finished lists have no step variants, so HasSteps is not consulted in this
                    ' case.
                    Case MarkerListRequests.ListTypes.Finished
                        If listRequests.OnlyLastValues Then
                            If listRequests.HasCounter Then
                                fullList = GetListItems(Of FinishedMarkersLastCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of FinishedMarkersLast)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If

                        Else
                            If listRequests.HasCounter Then
                                fullList = GetListItems(Of FinishedMarkersCount)(markerConfig, listFilters, maximumRows, startRowIndex)
                            Else
                                fullList = GetListItems(Of FinishedMarkers)(markerConfig, listFilters, maximumRows, startRowIndex)
                            End If
                        End If

                End Select

                ' The chosen list is stored under the same key, so an identical request is served
                ' from cache.
                CacheManagement.SaveToCache(cacheKey, fullList)
                Return fullList

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Exception, "Markers Collection Load", ex.ToString, CType(111000, Monitoring.EventCodes), Nothing)
                Return Nothing
            Finally
                Library.Trace.Write("MARKERSLIST", "Get FullList - End")
            End Try

        End Function
        ''' <summary>
        ''' Reads every row of one marker for an item process, from the finished or the active
        ''' results. The rows are copied into FinishedMarkers or ActiveMarkers with only Id,
        ''' MarkerName, MarkerValue, ExecUserId and ExecDate set.
        ''' </summary>
        Private Function GetMarkersFromDB(itemProcessId As Integer, subProcessId As Integer, markerName As String, isFinished As Boolean) As IEnumerable(Of IWMarker)
            Dim markerFilter As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ItemProcessId", IListFilter.CompareType.Equal, itemProcessId, True))
            markerFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("MarkerName", IListFilter.CompareType.Equal, markerName, True)))
            ' A nonzero integer converts to True, so the subprocess filter applies whenever
            ' subProcessId is not 0. It admits both process-level rows and that subprocess, so 7
            ' becomes IN (0;7).
            If subProcessId Then
                markerFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateInFilter("SubProcessId", String.Format("0;{0}", subProcessId), ";", False)))
            End If
            If isFinished Then
                Dim finishedItems As IEnumerable(Of MarkerResultFinished) = DBContext.ListItems(Of MarkerResultFinished)(Nothing, markerFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                If finishedItems Is Nothing Then
                    Return Nothing
                End If

                Return (From l As MarkerResultFinished In finishedItems Select New FinishedMarkers With {.Id = l.Id, .MarkerName = l.MarkerName, .MarkerValue = l.MarkerValue, .ExecUserId = l.ExecUserId, .ExecDate = l.ExecDate}).ToArray()
            Else
                Dim activeItems As IEnumerable(Of MarkerResult) = DBContext.ListItems(Of MarkerResult)(Nothing, markerFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Dictionary)
                If activeItems Is Nothing Then
                    Return Nothing
                End If

                Return (From l As MarkerResult In activeItems Select New ActiveMarkers With {.Id = l.Id, .MarkerName = l.MarkerName, .MarkerValue = l.MarkerValue, .ExecUserId = l.ExecUserId, .ExecDate = l.ExecDate}).ToArray()

            End If
        End Function

        ''' <summary>
        ''' Derives the shape of the database request: the counter and step flags, whether only last
        ''' values are wanted, and which population of markers to read.
        ''' </summary>
        Private Function CheckListRequests(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem), isPagedReport As Boolean, fType As FilterSelection) As MarkerListRequests
            'CHECK IF NEEDS COUNT OR STEP COUNT
            Dim listRequest As MarkerListRequests = New MarkerListRequests

            ' Counters are requested only for main marker MKR fields whose identifier ends with
            ' COUNT.
            listRequest.HasCounter = (From f In markerConfig.Campos Where f.MarcadorPrincipal AndAlso f.Identificador.StartsWith("MKR:") AndAlso f.Identificador.EndsWith("COUNT") Select f).Any

            'IF IS A PAGED REPORT, STEP COUNT IS NOT NEEDED BECAUSE IT IS ONLY USED IN ITEM PRINT
            If isPagedReport Then
                listRequest.HasSteps = False
            Else
                ' In unpaged reports, steps are requested whenever any configured field is a step
                ' field.
                listRequest.HasSteps = (From f In markerConfig.Campos Where IsStepField(f.Identificador) Select f).Any
            End If

            'WHAT KIND OF LIST ARE WE DEALING WITH ???
            Dim mainMarker As CampoListagem = GetMainMarker(markerConfig)
            ' A unique main marker means only each item's last marker value is read.
            listRequest.OnlyLastValues = mainMarker.Unico

            ' An active filter takes precedence over a finished filter when both are present.
            If HasActiveFilter(markerConfig, listFilters) Then
                listRequest.ListType = MarkerListRequests.ListTypes.Active
            ElseIf HasFinishedFilter(markerConfig, listFilters) Then
                listRequest.ListType = MarkerListRequests.ListTypes.Finished
            Else
                listRequest.ListType = MarkerListRequests.ListTypes.Full
            End If

            Return listRequest

        End Function

        ''' <summary>
        ''' When NeedsFilterSort holds, no database sort is requested because SortList orders the
        ''' rows in memory. Otherwise the configured sort field is mapped to its database name.
        ''' Without a sort field the order is ExecDate descending, and SortAscending is set to False
        ''' on the shared configuration, which later readers of the configuration will see.
        ''' </summary>
        Private Function GetListItems(Of T)(markerConfig As Configuracao, listFilters As IEnumerable(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(Of T)
            If NeedsFilterSort(markerConfig) Then
                Return DBContext.ListItems(Of T)(Nothing, GetDBListFilter(markerConfig, listFilters), Nothing, maximumRows, startRowIndex, Nothing, True, Library.CacheManagement.CacheType.Local)
            Else
                Dim sortName As String = markerConfig.SortField
                If String.IsNullOrWhiteSpace(sortName) Then
                    sortName = "ExecDate"
                    markerConfig.SortAscending = False
                Else
                    sortName = GetDBFieldName(sortName, GetMainMarkerName(markerConfig))
                    ' A sort field without a database name falls back to ExecDate in the
                    ' configured direction.
                    If sortName Is Nothing Then
                        sortName = "ExecDate"
                    End If
                End If
                Dim sortCriteria As List(Of ISortCriteria) = DataMapper.Sort.CreateSortList(sortName, markerConfig.SortAscending)
                ' When sorting by another field, ExecDate descending is added as the tie-breaker.
                If sortName <> "ExecDate" Then
                    sortCriteria.Add(DataMapper.Sort.CreateSortCriteria("ExecDate", False))
                End If

                Return DBContext.ListItems(Of T)(sortCriteria, GetDBListFilter(markerConfig, listFilters), Nothing, maximumRows, startRowIndex, Nothing, True, Library.CacheManagement.CacheType.Local)
            End If
        End Function

#End Region

    End Module

End Namespace
