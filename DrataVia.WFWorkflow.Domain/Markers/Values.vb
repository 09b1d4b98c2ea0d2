' Keeps a stored table of values for each marker field and serves it back for listing. A caller is
' expected to call UpdateMarkersData repeatedly while it returns True. Each call runs the
' once-a-day removal of deleted markers, then picks one pending job, markers before report
' filters, and either refreshes marker values or rebuilds a field's distinct values. Progress is
' tracked in MarkerExec rows: fixed keys for the run's start, last start and end time, plus one
' row per processed identifier. A run that exceeds the configured maximum processing time is
' closed, and the next call starts a new run.
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MarkerList

Namespace Markers
Public Module Values
#Region "Listing"
    ''' <summary>
    ''' Identifiers starting with "MKR:" are never read from the stored table. Those ending in
    ''' "EXEC" are built on the spot from a stored procedure, and any other "MKR:" identifier
    ''' returns Nothing rather than an empty list.
    ''' </summary>
    Function List(ByVal fieldIdentifier As String) As IEnumerable(Of MarkerValue)
        If fieldIdentifier.StartsWith("MKR:") Then

            ' Se for um campo especial, gero os valores no momento
            If fieldIdentifier.EndsWith("EXEC") Then
                ' Strips the four-character "MKR:" prefix and the four-character "EXEC" suffix;
                ' for example "MKR:StatusEXEC" (length 14) gives Substring(4, 6) = "Status", while
                ' "MKR:EXEC" gives an empty name.
                Dim fieldName As String = fieldIdentifier.Substring(4, fieldIdentifier.Length - 8)

                Dim cmdUsers As New DataAccess.Controls.DACommand With {
                    .CommandText = "wpr_GetDistinctExecutors",
                    .CommandType = CommandType.StoredProcedure
                }
                cmdUsers.Parameters.Add(New DataAccess.Controls.DAParameter("@MARKERNAME",
                                                                            fieldName,
                                                                            DataAccess.Controls.DATypes.dtString))

                ' The first column of each returned row is read as a numeric user id and turned
                ' into a user name, so every row becomes one MarkerValue.
                Dim results As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", cmdUsers, "")

                ' The values are labelled with the resolved name of the full identifier, not with
                ' the stripped name sent to the procedure.
                Dim newFieldName As String = ItemCache.CacheInfo.GetFieldName(fieldIdentifier)
                Return (From r In results.Rows
                        Select New MarkerValue With {
                        .FieldName = newFieldName,
                        .Value = Tools.Dados.GetUserName(CInt(CType(r, DataRow)(0)))
                    }).ToArray
            End If
            Return Nothing
        End If

        ' The filter value goes through GetFieldName so it matches the names UpdateDistinctValues
        ' stores, which are resolved the same way.
        Dim fieldFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FieldName", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, ItemCache.CacheInfo.GetFieldName(fieldIdentifier), True))

        Dim markersList As IEnumerable(Of MarkerValue) = DBContext.ListItems(Of MarkerValue)(Nothing, fieldFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Memory)
        Return markersList
    End Function
#End Region

#Region " Update "

    ''' <summary>
    ''' Atualiza os valores de marcadores processando os registros de MarkerExec
    ''' </summary>
    ''' <returns>Se retornar <c>true</c> deve ser executado de novo</returns>
    Function UpdateMarkersData() As Boolean
        ' Verficação de marcadores deletados: Pode demorar mais antes de sair...
        CheckRemoveDeleted()

        ' Must come after CheckRemoveDeleted so that pending work is chosen after deleted markers
        ' are purged.
        Dim execInfo As MarkerExec = GetPendingExecutionItem()

        ' Não existe nada pendente montado já retornou false
        If execInfo Is Nothing Then
            ' With no work left, the current run is closed so the next call starts timing afresh.
            UpdateEndTime()
            Return False
        End If

        Dim lastStart As Date = Now
        ' Read without cache so a start row written or removed by another call is seen at once.
        Dim RunInfo As MarkerExec = DBContext.GetItem(Of MarkerExec)("MARKEREXEC:STARTTIME:", Nothing, Nothing, Library.CacheManagement.CacheType.None)

        If RunInfo Is Nothing Then
            ' First call of a run: the start is recorded now, and lastStart stays Now, so the
            ' timeout check below cannot trip on this call.
            UpdateStartTime()
        Else
            lastStart = RunInfo.LastUpdated
        End If

        ' Considera como fora de controle a execução que passar do tempo máximo de processamento
        If DateAndTime.DateDiff(DateInterval.Second, lastStart, Now) > Settings.ServiceMaxProcessingTime().TotalSeconds Then
            ' For example, with a 600-second limit and a run started 700 seconds ago, the run is
            ' closed and False is returned even though work remains; UpdateEndTime removes the
            ' start row, so the next call opens a new run.
            UpdateEndTime()
            Return False
        End If

        ' Any ExecType other than "MARKER" is treated as a filter job.
        If execInfo.ExecType = "MARKER" Then
            MarkersUpdate.UpdateMarkerValues(execInfo.Identifier, False)
        Else
            UpdateDistinctValues(execInfo.Identifier)
        End If

        ' True means one item was processed and more may remain, so the caller should call again.
        Return True
    End Function
    ''' <summary>
    ''' Verifica quais marcadores devem ser removidos do banco de dados
    ''' </summary>
    Sub CheckRemoveDeleted()
        ' Verifica se já rodou hoje. Se sim sai...
        Dim runInfo As MarkerExec = DBContext.GetItem(Of MarkerExec)("MARKERS.REMOVEDELETEDMKRS", Nothing, Nothing, Library.CacheManagement.CacheType.Memory)

        ' Runs when no record exists or the record's date is before today, so the procedure runs
        ' at most once per calendar day as seen through this record.
        If runInfo Is Nothing OrElse runInfo.LastUpdated.Date < Now.Date Then
            ' Chama a procedure para remover marcadores deletados
            Dim cmd As New DataAccess.Controls.DACommand With {
                .CommandText = "wpr_RemoveDeletedMarkerValues",
                .CommandType = CommandType.StoredProcedure
            }
            DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", cmd, "")

            ' The record is created on the first run and updated afterwards, so the daily check
            ' has a date to compare.
            If runInfo Is Nothing Then
                Dim newItem As New MarkerExec With {.Identifier = "MARKERS.REMOVEDELETEDMKRS",
                                                  .LastUpdated = Now,
                                                  .ExecType = "DELETE"}
                DBContext.AddItem(Of MarkerExec)(newItem, Nothing)
            Else
                runInfo.LastUpdated = Now
                DBContext.UpdateItem(Of MarkerExec)(runInfo, Nothing)
            End If

            ' Evento de execução da remoção
            Events.Raise(EventTypes.Update, "Lorvavex.Markers", "Deleted markers removed!", EventCodes.MarkersRemoveDeletedRan, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs the marker update directly with the True flag, outside the pending queue and run timing
    ''' used by UpdateMarkersData.
    ''' </summary>
    Function ForceUpdate(ByVal markerName As String) As Boolean

        Return MarkersUpdate.UpdateMarkerValues(markerName, True)

    End Function

    ''' <summary>
    ''' Atualiza o horário de início da execução
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateStartTime()
        ' Only called when no start row was found, so adding rather than updating does not create
        ' a second start row.
        Dim markerStart As New MarkerExec
        markerStart.ExecType = "MARKEREXEC"
        markerStart.Identifier = "MARKEREXEC:STARTTIME:"
        markerStart.LastUpdated = Now
        DBContext.AddItem(Of MarkerExec)(markerStart, Nothing)
    End Sub
    ''' <summary>
    ''' Atualiza o horário de fim da execução, guardando o dia e hora em que ocorreu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateEndTime()
        ' Read without cache because the start row's presence decides whether a run is open.
        Dim runInfo As MarkerExec = DBContext.GetItem(Of MarkerExec)("MARKEREXEC:STARTTIME:", Nothing, Nothing, Library.CacheManagement.CacheType.None)

        ' Se não existir nada em execução sai
        If runInfo Is Nothing Then
            Return
        End If

        Dim runNow As MarkerExec

        ' All three fixed rows are removed first, so the adds below never meet an existing key.
        DBContext.DeleteItem(Of MarkerExec)("MARKEREXEC:STARTTIME:", Nothing, False)
        DBContext.DeleteItem(Of MarkerExec)("MARKEREXEC:LASTSTART:", Nothing, False)
        DBContext.DeleteItem(Of MarkerExec)("MARKEREXEC:ENDTIME:", Nothing, False)

        ' The start row is re-keyed, keeping its LastUpdated, so LASTSTART holds when the closed
        ' run began and ENDTIME holds when it ended.
        runInfo.Identifier = "MARKEREXEC:LASTSTART:"
        DBContext.AddItem(Of MarkerExec)(runInfo, Nothing)

        runNow = New MarkerExec
        runNow.ExecType = "MARKEREXEC"
        runNow.Identifier = "MARKEREXEC:ENDTIME:"
        runNow.LastUpdated = Now
        DBContext.AddItem(Of MarkerExec)(runNow, Nothing)

    End Sub

    ''' <summary>
    ''' Atualiza a tabela de valores distintos de um campo, removendo os valores anteriores e
    ''' adicionando os que estão em uso.
    ''' </summary>
    ''' <param name="fieldName">Qual o campo que deve ser atualizado </param>
    Public Sub UpdateDistinctValues(ByVal fieldName As String)
        ' Only identifiers starting with "DATA:" are processed; others leave at once, yet the
        ' Finally block still writes the End trace without a Start.
        Try
            ' Tabela de filtros
            If Not fieldName.StartsWith("DATA:") Then Exit Sub

            Library.Trace.Write("Markers.Values", "UpdateDistinctValues - Start")
            fieldName = ItemCache.CacheInfo.GetFieldName(fieldName)
            If String.IsNullOrWhiteSpace(fieldName) Then
                ' A blank resolved name is replaced by a placeholder so the delete, insert and
                ' execution record are still keyed consistently.
                fieldName = "NOT INFORMED!"
            End If

            ' Removes all stored values for the field before inserting the current distinct set,
            ' so the table ends up holding exactly what ListDistictValues returns.
            Delete(fieldName)

            Dim distinct As IEnumerable(Of String) = ItemCache.CacheInfo.ListDistictValues(fieldName)
            If distinct IsNot Nothing AndAlso distinct.Any Then
                ' Inserted in one bulk call; an empty or Nothing list leaves the field with no
                ' values after the delete above.
                BulkSave((From v As String In distinct
                          Select New MarkerValue With {.FieldName = fieldName,
                              .Value = v}).ToArray)
            End If

            ' Marca como executado
            Dim execInfo As MarkerExec = DBContext.GetItem(Of MarkerExec)(fieldName, Nothing, Nothing, Library.CacheManagement.CacheType.Memory)


            ' The execution record is keyed by the resolved field name, which is what
            ' GetPendingFilter compares against GetAllFilters.
            If execInfo Is Nothing Then
                execInfo = New MarkerExec(fieldName, "FILTER")
                DBContext.AddItem(Of MarkerExec)(execInfo, Nothing)
            Else
                execInfo.LastUpdated = Now
                DBContext.UpdateItem(Of MarkerExec)(execInfo, Nothing)
            End If
        Finally
            Library.Trace.Write("Markers.Values", "UpdateDistinctValues - End")
        End Try
    End Sub
#End Region

#Region " Get Pending Item to Update "
    Friend Function GetFilterExec(ByVal identifier As String) As MarkerExec
        Return GetLastExec(identifier, "FILTER")
    End Function

    Friend Function GetMarkerExec(ByVal markername As String) As MarkerExec
        Return GetLastExec(markername, "MARKER")
    End Function

    Private Function GetLastExec(identifier As String, markerType As String) As MarkerExec

        ' An identifier containing "%%" is reduced to its enclosed content, with square brackets
        ' replaced by pipes, e.g. "[A]" becomes "|A|".
        If identifier.Contains("%%") Then

            identifier = Library.Text.GetEnclosedContent(identifier, "%%", "%%", 0, False).Replace("[", "|").Replace("]", "|")

        End If

        If String.IsNullOrWhiteSpace(identifier) Then
            Return Nothing
        End If

        ' Both ExecType and Identifier must match; only the first matching row is returned.
        Dim execFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ExecType", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, markerType, True))
        execFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Identifier", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, identifier, True)))

        Return DBContext.ListItems(Of MarkerExec)(Nothing, execFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.Memory).FirstOrDefault
    End Function

    ''' <summary>
    ''' Obtem o próximo registro com qual o MarkerExec deve trabalhar construindo um item novo se necessário
    ''' </summary>
    ''' <returns>Uma instância de <see cref="MarkerExec"/> pronto para uso</returns>
    Private Function GetPendingExecutionItem() As MarkerExec
        ' Markers always take precedence; filters are considered only when no marker job is found.
        Dim item As MarkerExec = GetPendingMarker()
        If item IsNot Nothing Then Return item
        Return GetPendingFilter()
    End Function

    Private Function GetPendingMarker() As MarkerExec
        Dim existingItems As IEnumerable(Of String) = Marker.ListNames()

        Dim execFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ExecType", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, "MARKER", True))
        ' Read without cache so rows just deleted or added by other steps are reflected.
        Dim pendingItems As IEnumerable(Of MarkerExec) = DBContext.ListItems(Of MarkerExec)(Nothing, execFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.None)

        Return GetPendingItem(existingItems, pendingItems, "MARKER")
    End Function

    Private Function GetPendingFilter() As MarkerExec
        Dim existingItems As IEnumerable(Of String) = GetAllFilters()

        Dim execFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ExecType", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, "FILTER", True))
        Dim pendingItems As IEnumerable(Of MarkerExec) = DBContext.ListItems(Of MarkerExec)(Nothing, execFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.None)

        Return GetPendingItem(existingItems, pendingItems, "FILTER")
    End Function

    ''' <summary>
    ''' Combines the current names (existingItems) with stored execution rows (pendingItems) and
    ''' returns one job, or Nothing when nothing needs updating.
    ''' </summary>
    Private Function GetPendingItem(existingItems As IEnumerable(Of String), pendingItems As IEnumerable(Of MarkerExec), markerType As String) As MarkerExec
        ' Se não tem lista não podemos listar valores de marcadores, remove tudo que
        ' ainda estiver pendente
        If existingItems Is Nothing Then
            If pendingItems IsNot Nothing Then
                ' Remove tudo que estiver pendente
                For Each markerInfo As MarkerExec In pendingItems
                    ' With no list of current names, every stored row of this type is deleted.
                    DeletePending(markerInfo.Identifier)
                Next
            End If
            Return Nothing
        End If

        ' Filtra tudo que estiver pendente, mas que aparentemente não existir mais
        If pendingItems IsNot Nothing AndAlso pendingItems.Any Then
            ' Rows whose identifier is no longer a current name are deleted; for example, when
            ' GetAllFilters returns an empty list, every pending filter row is removed here.
            For Each markerInfo As MarkerExec In (From m As MarkerExec In pendingItems Where Not existingItems.Contains(m.Identifier) Select m)
                DeletePending(markerInfo.Identifier)
            Next
            ' Apenas os pendentes existentes
            pendingItems = (From p As MarkerExec In pendingItems Where existingItems.Contains(p.Identifier) Select p).ToArray

            ' Não devem existir pendentes que ainda não foram listados
            Dim missing As IEnumerable(Of String) = (From p As MarkerExec In pendingItems Select p.Identifier).Distinct
            ' Names that already have a row are dropped, leaving only names never processed
            ' before.
            existingItems = (From i As String In existingItems Where Not missing.Contains(i) Select i).ToArray
        End If

        ' Tem pendência? 
        If existingItems?.Any Then
            Dim missing As String
            If markerType = "MARKER" Then
                ' The first never-processed name that needs an update wins over any stored row.
                missing = (From e As String In existingItems Where UpdateCheck.NeedsUpdate(e, Nothing)).FirstOrDefault
            Else
                missing = (From e As String In existingItems Where UpdateCheck.NeedsValueUpdate(e, True, Nothing)).FirstOrDefault
            End If
            If missing IsNot Nothing Then
                ' The returned item is built in memory and not saved; saving happens in the update
                ' step, which UpdateDistinctValues does for filters.
                Return GetExecMarker(missing, markerType)
            End If
        End If


        ' Retorna o pendente que está com a data mais antiga
        If pendingItems IsNot Nothing AndAlso pendingItems.Any Then
            ' Otherwise the stored row with the oldest LastUpdated that still needs an update is
            ' chosen, with the identifier breaking ties.
            Return (From m As MarkerExec In pendingItems Where NeedsUpdate(m) Order By m.LastUpdated, m.Identifier).FirstOrDefault
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Passes the row's LastUpdated so the check is made against the last time this identifier was
    ''' processed.
    ''' </summary>
    Private Function NeedsUpdate(execInfo As MarkerExec) As Boolean
        If execInfo.ExecType = "MARKER" Then
            Return UpdateCheck.NeedsUpdate(execInfo.Identifier, execInfo.LastUpdated)
        End If
        Return UpdateCheck.NeedsValueUpdate(execInfo.Identifier, True, execInfo.LastUpdated)
    End Function

    Private Function GetExecMarker(markerName As String, markerType As String) As MarkerExec
        If String.IsNullOrWhiteSpace(markerName) Then Return Nothing

        ' LastUpdated is set to one day before now; this object is not stored here.
        Return New MarkerExec(markerName, markerType) With {.LastUpdated = Now.AddDays(-1)}
    End Function

    Sub DeletePending(markerName As String)
        ' Deletes by key only, so any execution row with this identifier is removed.
        DBContext.DeleteItem(Of MarkerExec)(markerName, String.Empty, False)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there are no configurations, which makes GetPendingItem purge all
    ''' pending filter rows; with configurations but no filters it returns an empty list.
    ''' </summary>
    Private Function GetAllFilters() As IEnumerable(Of String)
        Dim lista As IEnumerable(Of Configuracao) = Configuration.List()
        If lista Is Nothing OrElse Not lista.Any Then Return Nothing
        Dim fields As New List(Of String)
        Dim MapFields As New List(Of String)
        For Each cfg As Configuracao In lista
            Dim chk = New UpdateCheck(cfg)
            Dim FieldList = chk.GetReportFilters
            If Not FieldList Is Nothing Then
                For Each Campo As CampoListagem In FieldList
                    ' Duplicates are skipped by the raw Identificador, but the list holds resolved
                    ' names, so two identifiers resolving to the same name both appear.
                    If Not MapFields.Contains(Campo.Identificador) Then
                        MapFields.Add(Campo.Identificador)
                        fields.Add(ItemCache.CacheInfo.GetFieldName(Campo.Identificador))
                    End If
                Next
            End If
        Next
        Return fields
    End Function

#End Region

#Region " Save Data "
    Private Sub BulkSave(markersList As IEnumerable(Of MarkerValue))
        ' Inserts every value in a single bulk call.
        DBContext.BulkInsert(Of MarkerValue)(markersList)
    End Sub
    Private Sub Delete(fieldName As String)
        ' The name is resolved again here; all matching rows are loaded without cache and then
        ' deleted in bulk.
        Dim fieldFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FieldName", DMPAttributes.Interfaces.IListFilter.CompareType.Equals, ItemCache.CacheInfo.GetFieldName(fieldName), True))
        DBContext.BulkDelete(Of MarkerValue)(DBContext.ListItems(Of MarkerValue)(Nothing, fieldFilter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.None))
    End Sub
#End Region
End Module
End Namespace
