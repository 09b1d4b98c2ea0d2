' Keeps a stored copy of workflow item field values so that lists can show and filter data fields
' without evaluating each item again. Observers reconciles ItemObserver rows, which pair a process
' with a field name and list the content ids that show that field. CacheInfo evaluates a field for
' one item and writes it to the active or finished table, keyed by item, observer and subprocess.
' It also mirrors these rows in a memory cache with one entry per item. Reads go through
' GetFieldValue: a memory hit is returned directly, and a miss goes to GetNewValue, which needs an
' observer for the field, persists the value through UpdateCacheInfo and appends it to the item's
' memory entry.
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.Adapter
Imports DrataVia.DataMapper.Adapter.Filters
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao
''' <summary>
''' Holds no state of its own; everything lives either in the database through DBContext or in
''' Markers.CacheManagement.
''' </summary>
Public Class ItemCache

    ''' <summary>
    ''' Each ItemObserver is shared by every content that shows the same field of the same process,
    ''' so rows are only deleted when their last content id goes away.
    ''' </summary>
    Public Class Observers
        ''' <summary>
        ''' Reloads the content's list configuration and reconciles observers with it, so it can be
        ''' called again after every configuration change.
        ''' </summary>
        Public Shared Sub ValidateObservers(ByVal contentId As Integer)

            Dim configInfo = Markers.Configuration.GetInfo(contentId)

            Update(configInfo)

        End Sub

        ''' <summary>
        ''' For each DATA field and configured process, adds an observer, keeps a matching one, or
        ''' attaches this content to one owned by others. Observers of these processes left
        ''' unmatched are then detached from this content. Example: fields DATA:Total and
        ''' DATA:Status with processes 3 and 7 give four field/process pairs to check.
        ''' </summary>
        Public Shared Sub Update(ByVal configInfo As MarkerList.Configuracao)

            ' The process ids go into an ArrayList to form the value set of the IN filter on
            ' ProcessId.
            Dim processesId = New ArrayList()
            processesId.AddRange(configInfo.Processos.ToArray())
            Dim existObservers = DBContext.ListItems(Of ItemObserver)(Nothing, Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", processesId, False)))

            ' A Nothing result becomes an empty list so the Where, Select and Count calls below
            ' still work.
            If existObservers Is Nothing Then
                existObservers = New List(Of ItemObserver)
            End If

            ' Working copy from which matched observers are removed; whatever is left after the
            ' loops is no longer configured for this content.
            Dim updatedObservers = existObservers.Select(Function(v) v).ToList()

            Trace.Write("ITEMVALUECACHE", String.Format("Existing values count {0}", existObservers.Count()))

            ' Only identifiers starting with "DATA:" are observed, stored with that prefix
            ' removed, e.g. "DATA:%%[Sub]Total" becomes "%%[Sub]Total".
            For Each fieldDefinition In configInfo.Campos.Where(Function(c) c.Identificador.StartsWith("DATA:")).Select(Function(c) c.Identificador.Replace("DATA:", String.Empty))
                For Each processId In configInfo.Processos
                    ' Field names match without regard to case, the same rule GetInfo uses when
                    ' looking an observer up.
                    Dim observer = existObservers.Where(Function(v) v.ProcessId = processId And v.FieldName.Equals(fieldDefinition, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

                    ' A new observer starts with this content as its only content id; it was never
                    ' in updatedObservers, so the cleanup loop cannot remove it.
                    If observer Is Nothing Then
                        Dim newObserver = New ItemObserver() With {
                                .FieldName = fieldDefinition,
                                .ProcessId = processId}
                        ' ContentIds is rebuilt as a list and assigned back, the pattern used for
                        ' every ContentIds and SubProcessIds change in this file.
                        Dim ci = newObserver.ContentIds.ToList()
                        ci.Add(configInfo.ContentId)
                        newObserver.ContentIds = ci
                        DBContext.AddItem(newObserver)
                        Trace.Write("ITEMVALUECACHE", String.Format("Observer Added {0}", newObserver.FieldName))

                    ElseIf observer.ContentIds.Contains(configInfo.ContentId)
                        ' Already linked to this content, so nothing is written and the observer
                        ' is only taken off the removal list.
                        Trace.Write("ITEMVALUECACHE", String.Format("Observer Found {0}", observer.FieldName))

                        updatedObservers.Remove(observer)
                    Else
                        ' Owned by other contents only: it is kept, and this content is appended
                        ' to its ids.
                        updatedObservers.Remove(observer)
                        Dim ci = observer.ContentIds.ToList()
                        ci.Add(configInfo.ContentId)
                        observer.ContentIds = ci
                        DBContext.UpdateItem(observer)
                        Trace.Write("ITEMVALUECACHE", String.Format("Observer Updated {0}", observer.FieldName))
                    End If
                Next
            Next

            ' DeleteObserver only removes this content's id, so an observer still used by another
            ' content survives with fewer ids.
            If updatedObservers.Any() Then
                For Each oInfo In updatedObservers
                    DeleteObserver(oInfo, configInfo.ContentId)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Scans every observer without a filter and detaches the content from each one that lists
        ''' it.
        ''' </summary>
        Public Shared Sub Delete(ByVal contentId As Integer)
            Dim observersList = DBContext.ListItems(Of ItemObserver)()

            For Each oInfo In observersList.Where(Function(v) v.ContentIds.Contains(contentId))
                DeleteObserver(oInfo, contentId)
            Next
        End Sub

        ''' <summary>
        ''' A row whose sole content id is this one is deleted; otherwise the id is removed and the
        ''' row updated. Example: {5} with content 5 is deleted, {5, 9} becomes {9}, and a row
        ''' without 5 is left untouched.
        ''' </summary>
        Private Shared Sub DeleteObserver(ByVal oInfo As ItemObserver, ByVal contentId As Integer)
            If oInfo.ContentIds.Count = 1 AndAlso oInfo.ContentIds(0) = contentId Then
                Trace.Write("ITEMVALUECACHE", String.Format("Observer Deleted {0}/{1}", oInfo.Id, oInfo.FieldName))
                DBContext.DeleteItem(oInfo, Nothing, False)
            ElseIf oInfo.ContentIds.Contains(contentId)
                Dim ci = oInfo.ContentIds.ToList()
                ci.Remove(contentId)
                oInfo.ContentIds = ci

                DBContext.UpdateItem(oInfo)
            End If
        End Sub

        ''' <summary>
        ''' Returns all observers of one process, as filtered by ProcessId in the query.
        ''' </summary>
        Public Shared Function List(ByVal processId As Integer) As IEnumerable(Of ItemObserver)
            Dim objFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId, True))

            Return DBContext.ListItems(Of ItemObserver)(Nothing, objFilter)
        End Function

        ''' <summary>
        ''' The process is filtered in the query, then the field name is matched in memory without
        ''' regard to case. Returns Nothing when no observer matches, which GetNewValue treats as a
        ''' missing observer.
        ''' </summary>
        Public Shared Function GetInfo(ByVal processId As Integer, ByVal fieldName As String) As ItemObserver
            Dim objFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equal, processId, True))

            Return (From o In DBContext.ListItems(Of ItemObserver)(Nothing, objFilter)
                Where o.FieldName.Equals(fieldName, StringComparison.InvariantCultureIgnoreCase)
                Select o).FirstOrDefault()
        End Function
    End Class

    ''' <summary>
    ''' Values are kept per item, observer and subprocess, in ItemValueCache for active items and in
    ''' ItemValueCacheFinished for finished ones. They are also held in memory per item under
    ''' "Lorvavex.ItemCacheValues.{itemId}".
    ''' </summary>
    Public Class CacheInfo
        ''' <summary>
        ''' Evaluates the observed field for the item and resolves the subprocess the value belongs
        ''' to. A file attachment value is turned into download links. The row is then inserted
        ''' into, or updated in, the finished or active table, and the stored row is returned.
        ''' </summary>
        Public Shared Function UpdateCacheInfo(ByVal itemParams As ItemParametro, ByVal observerInfo As ItemObserver, Optional ByVal isActiveItem As Boolean = False) As IItemValueCache
            Dim fieldValue As String = CStr(Tools.Dados.GetItemValue(itemParams, observerInfo.FieldName))
            ' Field names may carry a subprocess tag as "%%[tag]"; e.g. "%%[Contract]Amount" gives
            ' tag "Contract" and field definition "Amount".
            Dim subprocessTag = Text.GetEnclosedContent(observerInfo.FieldName, "%%[", "]")
            Dim fieldDefinition = observerInfo.FieldName.Replace("%%[" & subprocessTag & "]", String.Empty).Replace("%%", String.Empty)
            Dim attachmentInfo = Context.AttachmentData.GetItemAttachment(itemParams.ItemProcesso.Item.Id, itemParams.SubProcessId, subprocessTag, fieldDefinition, -999)
            Dim fieldSubprocessId = itemParams.SubProcessId

            ' When the field is an attachment, the value is keyed by the attachment's subprocess
            ' rather than the caller's.
            If Not attachmentInfo Is Nothing Then
                fieldSubprocessId = attachmentInfo.SubProcessId
                ' For file attachments the value holds file names, which GetDownloadLink turns
                ' into links using the bracketed alias in upper case.
                If attachmentInfo.TipoAnexo = TipoAnexo.Arquivo Then
                    fieldValue = GetDownloadLink(itemParams.ItemProcesso.Item.Id, fieldValue, Text.GetEnclosedContent(observerInfo.FieldName, "[", "]").ToUpper())
                End If
            End If

            ' The Finalizado flag alone does not pick the finished table; an
            ' ItemWorkflowFinalizado record with a positive Id must also exist, otherwise the
            ' active table is used.
            Dim isFinishedItem = itemParams.ItemProcesso.Finalizado

            If isFinishedItem Then
                Dim fInfo = ItemWorkflowFinalizado.GetInfo(itemParams.ItemProcesso.Item.Id)
                isFinishedItem = Not fInfo Is Nothing AndAlso fInfo.Id > 0
            End If

            ' Always returns a row: an existing one, or a new ItemValueCache with Id 0.
            Dim cacheItem = GetCacheInfo(itemParams, observerInfo, fieldSubprocessId, isFinishedItem)

            If cacheItem.Id = 0 Then

                ' A fresh ItemValueCacheFinished is built because the placeholder from
                ' GetCacheInfo is an active-table ItemValueCache.
                If isFinishedItem Then
                    Dim newCache = New ItemValueCacheFinished
                    With newCache
                        .ItemWorkflowId = itemParams.ItemProcesso.Item.Id
                        .ObserverId = observerInfo.Id
                        .SubprocessId = fieldSubprocessId
                        .FieldValue = fieldValue
                        .FieldName = GetFieldName(observerInfo.FieldName)
                        ' SubProcessIds lists every subprocess under which GetCacheValue will find
                        ' this value. Example: caller subprocess 12 and attachment subprocess 15
                        ' give SubprocessId 15 and SubProcessIds {12, 15}.
                        Dim ci = .SubProcessIds.ToList()
                        ci.Add(itemParams.SubProcessId)
                        If fieldSubprocessId <> itemParams.SubProcessId Then
                            ci.Add(fieldSubprocessId)
                        End If
                        .SubProcessIds = ci
                    End With

                    DBContext.AddItem(newCache)

                    Return newCache
                Else

                    ' Active item: the Id 0 placeholder is filled in and inserted.
                    With cacheItem
                        .ItemWorkflowId = itemParams.ItemProcesso.Item.Id
                        .ObserverId = observerInfo.Id
                        .SubprocessId = fieldSubprocessId
                        .FieldValue = fieldValue
                        .FieldName = GetFieldName(observerInfo.FieldName)
                        Dim ci = .SubProcessIds.ToList()
                        ci.Add(itemParams.SubProcessId)
                        If fieldSubprocessId <> itemParams.SubProcessId Then
                            ci.Add(fieldSubprocessId)
                        End If
                        .SubProcessIds = ci
                    End With

                    DBContext.AddItem(cacheItem)
                End If
            Else
                ' Existing row: only the value is refreshed and the caller's subprocess added if
                ' missing; FieldName and SubprocessId stay as first stored.
                With cacheItem
                    .FieldValue = fieldValue

                    If Not .SubProcessIds.Contains(itemParams.SubProcessId) Then
                        Dim ci = .SubProcessIds.ToList()
                        ci.Add(itemParams.SubProcessId)
                        .SubProcessIds = ci
                    End If
                End With

                DBContext.UpdateItem(cacheItem)
            End If

            Return cacheItem
        End Function

        ''' <summary>
        ''' Looks up one row by item, observer and subprocess, all ANDed, in the table chosen by
        ''' isFinishedItem.
        ''' </summary>
        Private Shared Function GetCacheInfo(ByVal itemParams As ItemParametro, ByVal observerInfo As ItemObserver, ByVal subprocessId As Integer, ByVal isFinishedItem As Boolean) As IItemValueCache
            Dim cacheObjectFilter = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", IListFilter.CompareType.Equal, itemParams.ItemProcesso.Item.Id, True))

            cacheObjectFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ObserverId", IListFilter.CompareType.Equal, observerInfo.Id, True)))
            cacheObjectFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubprocessId", IListFilter.CompareType.Equal, subprocessId, True)))

            Dim cacheItem As IItemValueCache

            If isFinishedItem Then
                cacheItem = DBContext.ListItems(Of ItemValueCacheFinished)(Nothing, cacheObjectFilter).FirstOrDefault

            Else
                cacheItem = DBContext.ListItems(Of ItemValueCache)(Nothing, cacheObjectFilter).FirstOrDefault
            End If

            ' The placeholder has Id 0, which UpdateCacheInfo reads as "insert".
            If cacheItem Is Nothing Then
                cacheItem = New ItemValueCache
            End If

            Return cacheItem
        End Function

        ''' <summary>
        ''' The column identifier is normalised with GetFieldName so it matches the stored
        ''' FieldName. Only the memory cache is checked here, so a value that is in the database but
        ''' not loaded into memory goes through GetNewValue, which finds and updates the existing
        ''' row.
        ''' </summary>
        Friend Shared Function GetFieldValue(ByVal itemWorkflowId As Integer, ByVal processId As Integer, ByVal subProcessId As Integer, ByVal columnIdentifier As String) As String
            Dim fieldName = GetFieldName(columnIdentifier)

            Dim cacheItem = GetCacheValue(itemWorkflowId, fieldName, subProcessId)

            If cacheItem Is Nothing Then
                ' Caso não exista valor em cache atualiza o valor
                Return GetNewValue(itemWorkflowId, processId, subProcessId, columnIdentifier)
            Else
                Return cacheItem.FieldValue
            End If
        End Function


        ''' <summary>
        ''' Loads the memory cache in batches of 50 markers; e.g. 120 markers load as 50, 50 and 20,
        ''' and pos advances by each batch size so the loop ends.
        ''' </summary>
        Friend Shared Sub LoadCacheValues(ByVal baseList As IEnumerable(Of IWMarker))
            If Not baseList Is Nothing AndAlso baseList.Any() Then
                Dim pos = 0

                While pos < baseList.Count
                    Dim itemsList = baseList.Select(Function(i) i).Skip(pos).Take(50)
                    pos += itemsList.Count
                    LoadItemCacheValues(itemsList)
                End While
            End If
        End Sub

        ''' <summary>
        ''' Drops everything up to the first colon, removes "%%" and turns brackets into pipes; e.g.
        ''' "DATA:%%[Contract]Amount" becomes "|Contract|Amount".
        ''' </summary>
        Friend Shared Function GetFieldName(ByVal fieldIdentifier As String) As String
            If fieldIdentifier.Contains(":") Then
                Return fieldIdentifier.Substring(fieldIdentifier.IndexOf(":") + 1).Replace("%%", String.Empty).Replace("[", "|").Replace("]", "|")
            Else
                Return fieldIdentifier.Replace("%%", String.Empty).Replace("[", "|").Replace("]", "|")
            End If
        End Function

        ''' <summary>
        ''' Prefilters cached values with the wpr_PreFilterItems procedure, using the first AND
        ''' filter as the comparison and the column format as the value type. Rows from either table
        ''' come back as ItemValueCache objects. If anything fails, the entity tables are queried
        ''' directly with the same filter.
        ''' </summary>
        Friend Shared Function List(ByVal listFilter As FilterItem, ByVal loadActive As Boolean, ByVal loadFinished As Boolean, ByVal fieldInfo As MarkerList.CampoListagem) As IEnumerable(Of IItemValueCache)
            Dim result As New List(Of IItemValueCache)()

            Try
                Dim fieldName = listFilter.AndFilter.FirstOrDefault().Filter.PropertyName

                ' Tells the procedure how to compare: DATE for date formats, NUM for money, number
                ' and percent, TEXT for the rest or when no field info is given.
                Dim itemType = "TEXT"

                If Not fieldInfo Is Nothing Then
                    Select Case fieldInfo.Formato
                        Case MarkerList.TipoFormato.DataCurta, MarkerList.TipoFormato.DataHora
                            itemType = "DATE"
                        Case MarkerList.TipoFormato.Monetario, MarkerList.TipoFormato.Numerico, MarkerList.TipoFormato.Porcentual
                            itemType = "NUM"
                        Case Else
                            itemType = "TEXT"
                    End Select
                End If

                Dim cmd = New DACommand() With {
                    .CommandText = "[wpr_PreFilterItems]",
                    .CommandType = CommandType.StoredProcedure
                }

                ' The field name comes from the value of the top-level filter, which must
                ' therefore be a ListFilter; any other type fails the cast and the Catch path
                ' runs.
                cmd.Parameters.Add(New DAParameter("@FIELDNAME", CType(listFilter.Filter, ListFilter).Value.ToString(), DATypes.DAVarChar))
                cmd.Parameters.Add(New DAParameter("@LOADACTIVE", loadActive, DATypes.DAVarChar))
                cmd.Parameters.Add(New DAParameter("@LOADFINISHED", loadFinished, DATypes.DAVarChar))
                cmd.Parameters.Add(New DAParameter("@TYPE", itemType, DATypes.DAVarChar))
                ' A range filter becomes a BETWEEN comparison with its low and high values as
                ' text.
                If TypeOf (listFilter.AndFilter.FirstOrDefault().Filter) Is RangeFilter Then
                    Dim rFilter = CType(listFilter.AndFilter.FirstOrDefault().Filter, Filters.RangeFilter)
                    cmd.Parameters.Add(New DAParameter("@FIELDVALUE", DATypes.DAVarChar))
                    cmd.Parameters("@FIELDVALUE").Value = rFilter.LowValue.ToString()
                    cmd.Parameters.Add(New DAParameter("@FIELDVALUE2", DATypes.DAVarChar))
                    cmd.Parameters("@FIELDVALUE2").Value = rFilter.HighValue.ToString()
                    cmd.Parameters.Add(New DAParameter("@COMPARISON", DATypes.DAVarChar))
                    cmd.Parameters("@COMPARISON").Value = "BETWEEN"
                ElseIf TypeOf (listFilter.AndFilter.FirstOrDefault().Filter) Is ListFilter
                    Dim lFilter = CType(listFilter.AndFilter.FirstOrDefault().Filter, ListFilter)
                    cmd.Parameters.Add(New DAParameter("@FIELDVALUE", DATypes.DAVarChar))
                    Dim filterValue = lFilter.Value.ToString()
                    ' "-" stands for an empty value, and "; " separated values are joined with "þ"
                    ' for the procedure; e.g. "A; B" is sent as "AþB".
                    If filterValue = "-" Then
                        filterValue = String.Empty
                    End If
                    If filterValue.Contains("; ") Then
                        filterValue = filterValue.Replace("; ", "þ")
                    End If
                    cmd.Parameters("@FIELDVALUE").Value = filterValue
                    cmd.Parameters.Add(New DAParameter("@COMPARISON", DATypes.DAVarChar))
                    ' The comparison is the filter's compare type name in upper case, e.g. Equal
                    ' is sent as "EQUAL".
                    cmd.Parameters("@COMPARISON").Value = CType(listFilter.AndFilter.FirstOrDefault().Filter, ListFilter).Type.ToString().ToUpper()
                End If

                Dim dt = New DataTable()

                dt = DAContext.ExecuteDataTable("WFWorkflow", cmd, "")

                For pos = 0 To dt.Rows.Count - 1
                    Dim ivc = New ItemValueCache()
                    ivc.Id = CInt(dt.Rows(pos)("IVC_N_ID"))
                    ivc.ItemWorkflowId = CInt(dt.Rows(pos)("IVC_IWF_N_ID"))
                    ivc.SubprocessId = CInt(dt.Rows(pos)("IVC_ISP_N_ID"))
                    ivc.ObserverId = CInt(dt.Rows(pos)("IVC_IOB_N_ID"))
                    ' The subprocess list text is split on ';', and non-numeric or repeated pieces
                    ' are skipped; e.g. "12;15;12;" gives {12, 15}. A null column leaves
                    ' SubProcessIds at its default.
                    If Not IsDBNull(dt.Rows(pos)("IVC_C_ISP_IDS")) Then
                        Dim ispIds = New List(Of Integer)
                        For Each ispId In dt.Rows(pos).Item(4).ToString().Split(";"c)
                            If IsNumeric(ispId) AndAlso Not ispIds.Contains(CInt(ispId)) Then
                                ispIds.Add(CInt(ispId))
                            End If
                        Next
                        ivc.SubProcessIds = ispIds
                    End If
                    ivc.FieldName = dt.Rows(pos)("IVC_C_FIELDNAME").ToString()
                    ivc.FieldValue = dt.Rows(pos)("IVC_C_FIELDVALUE").ToString()

                    result.Add(ivc)
                Next

            Catch ex As Exception
                ' Rows read before the failure are discarded and the entity tables are queried
                ' with the original filter, for whichever of active and finished was requested.
                result = New List(Of IItemValueCache)()
                If loadActive Then
                    result.AddRange(DBContext.ListItems(Of ItemValueCache)(Nothing, listFilter))
                End If
                If loadFinished Then
                    result.AddRange(DBContext.ListItems(Of ItemValueCacheFinished)(Nothing, listFilter))
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Splits the batch by Finished and reads each group's rows from its own table with an IN
        ''' filter on item ids. An item is in only one group, so the two calls below write different
        ''' memory keys.
        ''' </summary>
        Private Shared Sub LoadItemCacheValues(ByVal itemsList As IEnumerable(Of IWMarker))
            If itemsList.Where(Function(i) Not i.Finished).Select(Function(i) i).Any() Then
                Dim itemsWorkflow As ArrayList = New ArrayList()
                itemsWorkflow.AddRange(itemsList.Where(Function(i) Not i.Finished).Select(Function(i) i.ItemWorkflowId).ToArray())

                Dim itemsFilter = Filter.CreateFilter(Expressions.CreateInFilter("ItemWorkflowId", itemsWorkflow, False))

                Dim cacheResult = DBContext.ListItems(Of ItemValueCache)(Nothing, itemsFilter)

                LoadCacheValues(cacheResult)
            End If

            If itemsList.Where(Function(i) i.Finished).Select(Function(i) i).Any() Then
                Dim itemsWorkflow As ArrayList = New ArrayList()
                itemsWorkflow.AddRange(itemsList.Where(Function(i) i.Finished).Select(Function(i) i.ItemWorkflowId).ToArray())

                Dim itemsFilter = Filter.CreateFilter(Expressions.CreateInFilter("ItemWorkflowId", itemsWorkflow, False))

                Dim cacheResult = DBContext.ListItems(Of ItemValueCacheFinished)(Nothing, itemsFilter)

                LoadCacheValues(cacheResult)
            End If
        End Sub

        ''' <summary>
        ''' Groups rows by item id and stores each item's rows as an array under its per-item key.
        ''' Items without rows get no entry, so GetFieldValue falls back to GetNewValue for them.
        ''' </summary>
        Private Shared Sub LoadCacheValues(ByVal cacheValues As IEnumerable(Of IItemValueCache))
            Dim items = cacheValues.Select(Function(i) i.ItemWorkflowId).Distinct().ToArray()

            For pos = 0 To items.Count - 1
                Dim itemId = items(pos)
                Dim itemCache = cacheValues.Where(Function(v) v.ItemWorkflowId = itemId).Select(Function(v) v).ToArray()

                Markers.CacheManagement.SaveToCache(String.Format("Lorvavex.ItemCacheValues.{0}", itemId), itemCache)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing when the item has no memory entry, or when no row matches the name
        ''' without regard to case and lists the subprocess in SubProcessIds.
        ''' </summary>
        Private Shared Function GetCacheValue(ByVal itemWorkflowId As Integer, ByVal fieldName As String, ByVal subprocessId As Integer) As IItemValueCache
            Dim key = String.Format("Lorvavex.ItemCacheValues.{0}", itemWorkflowId)

            If Markers.CacheManagement.GetFromCache(key) IsNot Nothing Then
                Return (From f In CType(Markers.CacheManagement.GetFromCache(key), IEnumerable(Of IItemValueCache))
                    Where f.FieldName.Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                          f.SubProcessIds.Contains(subprocessId)
                    Select f
                    ).FirstOrDefault()
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds ItemParametro from the first ItemProcess of the item and process, and sets
        ''' EtapaItem only for a positive subprocess id.
        ''' </summary>
        Private Shared Function GetNewValue(ByVal itemWorkflowId As Integer, ByVal processId As Integer, ByVal subProcessId As Integer, ByVal columnIdentifier As String) As String
            Dim itemParams As New ItemParametro
            itemParams.ItemProcesso = ItemProcess.List(itemWorkflowId, processId).FirstOrDefault()

            If subProcessId > 0 Then
                itemParams.EtapaItem = New Objects.EtapaItem() With {
                                                                    .SubProcessId = subProcessId
                                                            }
            End If
            ' Keeps the raw text after the first colon, the same form Observers.Update stores,
            ' e.g. "DATA:%%[Contract]Amount" gives "%%[Contract]Amount".
            Dim fieldName = columnIdentifier.Substring(columnIdentifier.IndexOf(":") + 1)

            Dim observerInfo = Observers.GetInfo(processId, fieldName)

            ' The error event is raised once and then a flag is cached, so further misses for the
            ' same field raise no event while the flag remains; an empty value is returned.
            If observerInfo Is Nothing Then
                If CacheManagement.GetFromCache(String.Format("LogError.ObserverMissing.{0}", fieldName)) Is Nothing Then
                    Events.Raise(EventTypes.Error, "ItemCache Value Management", String.Format("The observer for {0} could not be found!", fieldName), EventCodes.MissingItemCache, Nothing)
                    CacheManagement.SaveToCache(String.Format("LogError.ObserverMissing.{0}", fieldName), True, 600)
                End If
                Return String.Empty
            End If

            ' After persisting, the row is appended to the item's memory list so the next
            ' GetFieldValue call for this field is served from memory.
            Dim cacheItem = UpdateCacheInfo(itemParams, observerInfo, False)
            Dim key = String.Format("Lorvavex.ItemCacheValues.{0}", itemWorkflowId)
            Dim listCache = New List(Of IItemValueCache)

            If Markers.CacheManagement.GetFromCache(key) IsNot Nothing Then
                listCache = CType(Markers.CacheManagement.GetFromCache(key), IEnumerable(Of IItemValueCache)).ToList()
            End If

            listCache.Add(cacheItem)
            Markers.CacheManagement.SaveToCache(key, listCache)

            Return cacheItem.FieldValue
        End Function

        ''' <summary>
        ''' Turns stored file names into download anchors. Values without a dot, or calls with a
        ''' blank alias, are returned unchanged.
        ''' </summary>
        Private Shared Function GetDownloadLink(ByVal itemWorkflowId As Integer, ByVal baseValue As String, ByVal attachmentAlias As String) As String
            Dim fieldValue = baseValue

            If Not fieldValue.Contains(".") Then
                Return fieldValue
            End If

            If Not String.IsNullOrWhiteSpace(attachmentAlias) Then
                If fieldValue.StartsWith("<span class=""childitems"">") Then
                    ' "<br />" separators are swapped for "§" so the list of file names can be
                    ' split on one character.
                    Dim files = fieldValue.Replace("<span class=""childitems"">", String.Empty).Replace("</span>", String.Empty).Replace("<br />", "§").Split("§"c)
                    fieldValue = "<span class=""childitems"">"

                    For idx = 0 To files.Length - 1
                        'Item componentes
                        files(idx) = String.Format("<a href=""{0}"">{1}</a>", DownloadHandler.GetLink(Tools.Dados.GetItemPath(itemWorkflowId, False) & If(files(idx), "NULLFILE"), Date.MinValue, String.Empty), files(idx))
                        ' The anchors are joined with "<br />" between them and none after the
                        ' last.
                        If idx < files.Length - 1 Then
                            fieldValue &= files(idx) & "<br />"
                        Else
                            fieldValue &= files(idx)
                        End If
                    Next

                    fieldValue &= "</span>"

                Else
                    Dim originalAlias = attachmentAlias
                    ' The alias plus the file name without extension is tried first, then the
                    ' plain alias; e.g. alias "DOC" and value "contract.pdf" try "DOC_contract",
                    ' then "DOC". If neither is found, the value stays as plain text.
                    attachmentAlias = String.Format("{0}_{1}", attachmentAlias, fieldValue.Substring(0, fieldValue.LastIndexOf(".")))

                    Dim attachInfo = DrataVia.WFWorkflow.Domain.Listagens.Anexos.GetAttachment(itemWorkflowId, attachmentAlias, 0, False)

                    If attachInfo Is Nothing Then
                        attachInfo = DrataVia.WFWorkflow.Domain.Listagens.Anexos.GetAttachment(itemWorkflowId, originalAlias, 0, False)
                    End If

                    If Not attachInfo Is Nothing Then
                        ' The link carries the attachment's process, activity, origin module and
                        ' access list as its download context.
                        Dim moduleGuid = DrataVia.WFWorkflow.Domain.Listagens.Anexos.GetOriginModuleGuid(attachInfo.AtividadeId)

                        fieldValue = String.Format("<a href=""{0}"">{1}</a>", DownloadHandler.GetLink(Tools.Dados.GetItemPath(itemWorkflowId, False) & If(attachInfo.NomeArquivo, "NULLFILE"), moduleGuid, New Providers.FileDownloadSourceContext() With {
                            .ProcessId = attachInfo.ProcessoId,
                            .ActivityId = attachInfo.AtividadeId,
                            .ItemId = itemWorkflowId,
                            .OriginModuleGuid = moduleGuid
                            }, Date.MinValue, attachInfo.ListaAcesso), fieldValue)
                    End If
                End If
            End If

            Return fieldValue
        End Function

        ''' <summary>
        ''' Returns the distinct non-blank values of a field across both tables. The result is kept
        ''' in memory under a per-field key, and later calls return that stored list.
        ''' </summary>
        Friend Shared Function ListDistictValues(ByVal fieldName As String) As IEnumerable(Of String)
            Dim key = String.Format("Lorvavex.ItemCacheValues.Field.{0}", fieldName)

            If Markers.CacheManagement.GetFromCache(key) IsNot Nothing Then
                Return CType(Markers.CacheManagement.GetFromCache(key), IEnumerable(Of String))
            End If

            ' Matches on the part after the last "]" with a leading wildcard; e.g.
            ' "%%[Contract]Amount" gives "%Amount", and a name without "]" is used whole.
            Dim currentFieldName = "%" & fieldName.Substring(fieldName.LastIndexOf("]") + 1)

            Dim fieldFilter = Filter.CreateFilter(Expressions.CreateFilter("FieldName", IListFilter.CompareType.Like, currentFieldName, True))

            Dim filterResult = DBContext.ListItems(Of ItemValueCache)(Nothing, fieldFilter)
            Dim filterResultF = DBContext.ListItems(Of ItemValueCacheFinished)(Nothing, fieldFilter)

            Dim distinctValues As IEnumerable(Of String)

            ' Either query may return Nothing, so each combination of Nothing and empty results is
            ' handled before values are combined.
            If filterResult Is Nothing AndAlso filterResultF Is Nothing Then
                distinctValues = New List(Of String)
            ElseIf filterResult Is Nothing Then
                distinctValues = filterResultF.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct().ToArray()
            ElseIf filterResultF Is Nothing
                distinctValues = filterResult.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct().ToArray()
            Else
                If Not filterResult.Any() Then
                    distinctValues = filterResultF.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct().ToArray()
                ElseIf Not filterResultF.Any() Then
                    distinctValues = filterResult.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct().ToArray()
                Else
                    ' Both lists are merged and deduplicated again, because the same value can
                    ' appear in both tables.
                    Dim list = New List(Of String)
                    list.AddRange(filterResult.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct())
                    list.AddRange(filterResultF.Where(Function(i) Not String.IsNullOrWhiteSpace(i.FieldValue)).Select(Function(i) i.FieldValue).Distinct())

                    distinctValues = list.Select(Function(v) v).Distinct.ToArray()
                End If

            End If

            ' Stored even when empty, so an empty result is also served from memory on later
            ' calls.
            Markers.CacheManagement.SaveToCache(key, distinctValues)

            Return distinctValues

        End Function
    End Class
End Class
