' Lists work-area rows for the current user through DBContext, choosing either the open or the
' finished listing view, and optionally collapses subprocess rows in memory. It also counts those
' same views and lists the processes and steps returned by two stored procedures, matched against
' the full process or step catalog and sorted by name. List is the entry point: it builds sort and
' filter through SearchTools, then, when subprocess filtering is on, uses IsValidRow to classify
' rows and GetValues to rewrite or flag them. A list of already-emitted ids, shared across those
' calls, makes the enumeration order matter. No state persists between calls.
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho

Public Module MeusProcessos

    ''' <summary>
    ''' Returns the user's rows as the chosen view yields them. loadFullList=True discards the
    ''' caller's paging, and useSort=False leaves the sort criteria Nothing.
    ''' </summary>
    Friend Function List(parameters As ListParameters,
                         Optional useSort As Boolean = True,
                         Optional loadFullList As Boolean = True) As IEnumerable(Of Interfaces.IWWorkAreaList)

        ' This is set on the caller's own parameters object before CreateFilter reads it, and it
        ' stays changed after the call.
        parameters.ListType = Constantes.ListType.ListMyItems
        Dim mySortFields As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = Nothing
        ' UserPriority is the fallback sort field handed to GetSortParams along with the caller's
        ' fields.
        If useSort Then mySortFields = SearchTools.GetSortParams(parameters.SortFields, "UserPriority", False)
        Dim filter = SearchTools.CreateFilter(parameters)
        Dim rowsCount = parameters.MaximumRows
        Dim rowsStart = parameters.StartRowIndex
        ' Zero rows and zero start are the values this method uses to request the complete list,
        ' so a full load ignores the caller's page.
        If loadFullList Then
            rowsCount = 0
            rowsStart = 0
        End If
        ' Without subprocess filtering, paging is passed to the database query. AddFinished picks
        ' the finished view instead of the open one.
        If Not parameters.FilterSubProcess Then
            If Not parameters.AddFinished Then
                Return DBContext.ListItems(Of Listagem.MeusProcessos)(mySortFields,
                                                                      filter,
                                                                      Nothing,
                                                                      rowsCount,
                                                                      rowsStart,
                                                                      Nothing,
                                                                      False,
                                                                      CacheType.None)
            Else
                Return DBContext.ListItems(Of Listagem.MeusProcessosFinalizados)(mySortFields,
                                                                                 filter,
                                                                                 Nothing,
                                                                                 rowsCount,
                                                                                 rowsStart,
                                                                                 Nothing,
                                                                                 False,
                                                                                 CacheType.None)
            End If
        Else
            'Block 1 - Recupera lista completa
            Dim completeList As IEnumerable(Of Interfaces.IWWorkAreaList)
            ' Collapsing needs every row of an item before any paging, so 0 and 0 are passed here
            ' whatever rowsCount and rowsStart hold.
            If Not parameters.AddFinished Then
                completeList = DBContext.ListItems(Of Listagem.MeusProcessos)(mySortFields,
                                                                              filter,
                                                                              Nothing,
                                                                              0,
                                                                              0,
                                                                              Nothing,
                                                                              False,
                                                                              CacheType.None)
            Else
                completeList = DBContext.ListItems(Of Listagem.MeusProcessosFinalizados)(mySortFields,
                                                                                         filter,
                                                                                         Nothing,
                                                                                         0,
                                                                                         0,
                                                                                         Nothing,
                                                                                         False,
                                                                                         CacheType.None)
            End If

            'Create lists
            Dim filteredList = completeList.
                                Where(Function(r) Not IsValidRow(r, parameters.CurrentUser)).
                                Select(Function(r) r.ItemId).
                                ToArray

            ' filteredList holds ids that have at least one row the user may not see, and
            ' emptyList holds ids with at least one visible row. The same id can appear in both.
            Dim emptyList = completeList.
                                Where(Function(r) IsValidRow(r, parameters.CurrentUser)).
                                Select(Function(r) r.ItemId).
                                ToArray

            ' These are the ids whose every row fails IsValidRow, each listed once. For user 5,
            ' item 10 with rows (GeradorId 2, SubProcessId 3, ResponsavelId 7) and (2, 4, 8) lands
            ' here. An item with one SubProcessId 0 row does not.
            Dim addedList = filteredList.
                                Where(Function(r) Not emptyList.Contains(r)).
                                Select(Function(r) r).
                                Distinct.
                                ToArray

            ' GetValues receives addedList as its emptyList argument and this list ByRef as its
            ' addedList argument. It fills this list as each collapsed id is first seen, so the
            ' ToArray below must run the Select exactly once, in row order.
            Dim usedList As New List(Of Integer)

            'Filter out all rows that are subprocess
            completeList = completeList.
                                    Where(Function(r) IsValidRow(r, parameters.CurrentUser) OrElse addedList.Contains(r.ItemId)).
                                    Select(Function(r) GetValues(r, addedList, usedList)).
                                    ToArray

            'Filter out all duplicate processos
            completeList = completeList.
                                    Where(Function(r) Not r.CounterId = -9999).
                                    Select(Function(r) r).
                                    ToArray

            ' Paging happens in memory after collapsing and duplicate removal. For example,
            ' rowsStart 20 with rowsCount 10 returns the 21st to 30th remaining rows.
            If (rowsCount = 0) AndAlso (rowsStart = 0) Then
                Return completeList
            Else
                Return completeList.Skip(rowsStart).Take(rowsCount)
            End If

        End If

    End Function

    ''' <summary>
    ''' Rewrites a row in place. The first row of an item listed in emptyList has its step,
    ''' responsible and subprocess fields cleared. Later rows of the same item are marked with
    ''' CounterId -9999 so List can drop them.
    ''' </summary>
    Private Function GetValues(myItem As Interfaces.IWWorkAreaList,
                               emptyList As IEnumerable(Of Integer),
                               ByRef addedList As List(Of Integer)) As Interfaces.IWWorkAreaList

        ' When no item needs collapsing, every row is returned untouched.
        If emptyList.Any Then
            ' Because the first row met in enumeration order is the one kept, the sort order
            ' decides which row survives. In the example, item 10's SubProcessId 3 row is kept and
            ' blanked, and its SubProcessId 4 row is marked.
            If addedList.Contains(myItem.ItemId) Then
                'If already added then flag for removal
                myItem.CounterId = -9999
            ElseIf emptyList.Contains(myItem.ItemId) Then
                'First occurence in complete list, adjust for user.
                myItem.EtapaItemId = "0"
                myItem.ResponsavelId = 0
                myItem.SubProcessId = 0
                myItem.SubProcessTitle = String.Empty
                ' Recording the id sends every later row of this item into the marking branch
                ' above.
                addedList.Add(myItem.ItemId)
            End If

            Return myItem
        Else
            Return myItem
        End If

    End Function

    ''' <summary>
    ''' A row is visible if the user is its GeradorId, if it has no subprocess (SubProcessId 0), or
    ''' if the user is the subprocess ResponsavelId. For user 5, a row with GeradorId 2,
    ''' SubProcessId 4 and ResponsavelId 7 gives False.
    ''' </summary>
    Private Function IsValidRow(myItem As Interfaces.IWWorkAreaList, userId As Integer) As Boolean

        If myItem.GeradorId = userId Then
            Return True
        Else
            If myItem.SubProcessId = 0 Then
                Return True
            Else
                If myItem.ResponsavelId = userId Then Return True

            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Counts raw rows of the view chosen by AddFinished. It does not set ListType itself or
    ''' collapse subprocess rows the way List does.
    ''' </summary>
    Public Function Count(parameters As ListParameters) As Integer

        Dim filter = SearchTools.CreateFilter(parameters)
        If Not parameters.AddFinished Then
            Return DBContext.CountItems(Of Listagem.MeusProcessos)(filter, True, CacheType.None)
        Else
            Return DBContext.CountItems(Of Listagem.MeusProcessosFinalizados)(filter, True, CacheType.None)
        End If

    End Function

    ''' <summary>
    ''' Returns the catalog processes named by the stored procedure's first column, optionally
    ''' narrowed by area. Only the user id is sent to the procedure.
    ''' </summary>
    Public Function ListProcessos(userId As Integer, areaId As Integer) As IEnumerable(Of Objects.Processo)

        Dim command As New DACommand With {.CommandText = "wpr_GetMyItemsProcesses",
                                           .CommandType = CommandType.StoredProcedure}
        command.Parameters.Add(New DAParameter("@IN_USERID", DATypes.Int))
        command.Parameters("@IN_USERID").Value = userId
        Dim table As DataTable = DAContext.ExecuteDataTable("WFWorkflow", command, "")
        Dim result As New List(Of Objects.Processo)
        ' The whole catalog is loaded once and then searched for each returned row.
        Dim allProcessos = Processo.List(0, False)

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                Dim processoId As Integer
                ' Rows whose first column is null, non-numeric or below 1 are skipped. IsNumeric
                ' runs before CInt, so text never reaches the conversion.
                If Not IsDBNull(row(0)) AndAlso IsNumeric(row(0)) AndAlso CInt(row(0)) >= 1 Then
                    processoId = CInt(row(0))
                    Dim item = allProcessos.
                                    Where(Function(p) p.Id = processoId).
                                    Select(Function(p) p).
                                    FirstOrDefault
                    If item IsNot Nothing Then
                        ' An areaId of 0 turns the area filter off. Ids missing from the catalog
                        ' are dropped just above.
                        If areaId = 0 OrElse areaId = item.AreaId Then
                            result.Add(item)
                        End If
                    End If
                End If
            Next
        End If

        ' A process id returned twice by the procedure appears twice in the result. The output is
        ' ordered by Nome.
        Return result.
                    Select(Function(p) p).
                    OrderBy(Function(p) p.Nome).
                    ToArray

    End Function

    ''' <summary>
    ''' Returns the steps of one process that the stored procedure reports for the user, matched
    ''' against that process's step catalog.
    ''' </summary>
    Public Function ListEtapas(userId As Integer, processoId As Integer) As IEnumerable(Of Objects.EtapaProcesso)

        Dim command As New DACommand With {.CommandText = "wpr_GetMyItemsSteps",
                                           .CommandType = CommandType.StoredProcedure}
        command.Parameters.Add(New DAParameter("@IN_USERID", DATypes.Int))
        command.Parameters("@IN_USERID").Value = userId
        command.Parameters.Add(New DAParameter("@IN_PROCESSID", DATypes.Int))
        command.Parameters("@IN_PROCESSID").Value = processoId
        Dim table As DataTable = DAContext.ExecuteDataTable("WFWorkflow", command, "")
        Dim result As New List(Of Objects.EtapaProcesso)
        ' The lookup is limited to steps of processoId, so an id from another process finds
        ' nothing and is dropped.
        Dim allEtapas = EtapaProcesso.List(processoId, Nothing)

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                Dim etapaId As Integer
                ' This uses the same first-column rule as ListProcessos: null, non-numeric or
                ' values below 1 are ignored.
                If Not IsDBNull(row(0)) AndAlso IsNumeric(row(0)) AndAlso CInt(row(0)) >= 1 Then
                    etapaId = CInt(row(0))
                    Dim item = allEtapas.
                                    Where(Function(s) s.Id = etapaId).
                                    Select(Function(s) s).
                                    FirstOrDefault
                    If item IsNot Nothing Then
                        result.Add(item)
                    End If
                End If
            Next
        End If

        ' Steps are ordered by Nome, and duplicates from the procedure are kept.
        Return result.
                    Select(Function(p) p).
                    OrderBy(Function(p) p.Nome).
                    ToArray

    End Function

End Module
