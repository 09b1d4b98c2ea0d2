' Builds the inbox view of the workflow. List and Count run the same filter from
' SearchTools.CreateFilter against the CaixadeEntrada listing through DataMapper with SQL caching.
' ListProcessos and ListEtapas run stored procedures that return IDs in their first column, then
' match each ID against the full domain list of processes or steps and return the matches sorted
' by Nome.
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports cota = DrataVia.WFWorkflow.Objects.Constantes
Imports wfo = DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports wfl = DrataVia.WFWorkflow.Objects.Listagem


Public Module CaixadeEntrada

#Region " Methods "
    ''' <summary>
    ''' Sets parameters.ListType before the filter is built, so it changes the caller's parameters
    ''' object. When useSort is false, no sort criteria are passed.
    ''' </summary>
    Friend Function List(ByVal parameters As wfo.AreadeTrabalho.ListParameters, Optional ByVal useSort As Boolean = True, Optional ByVal loadFullList As Boolean = True) As IEnumerable(Of IWWorkAreaList)
        parameters.ListType = cota.ListType.caixadeentrada
        Dim sortParams As List(Of ISortCriteria) = Nothing
        If (useSort) Then
            ' UserPriority and False are passed as the fallback sort field and flag used alongside
            ' parameters.SortFields.
            sortParams = SearchTools.GetSortParams(parameters.SortFields, "UserPriority", False)
        End If
        Dim maxRows As Integer = parameters.MaximumRows
        ' Despite its name, maxPage holds the caller's StartRowIndex.
        Dim maxPage As Integer = parameters.StartRowIndex
        ' With loadFullList set, both paging values become zero, and the caller's MaximumRows and
        ' StartRowIndex are ignored.
        If loadFullList = True Then
            maxRows = 0
            maxPage = 0
        End If
        Return DataMapper.DBContext.ListItems(Of wfl.CaixadeEntrada)(sortParams, SearchTools.CreateFilter(parameters), Nothing, maxRows, maxPage, Nothing, True, CacheType.Sql)
    End Function

    ''' <summary>
    ''' Does not set ListType itself, so the count matches List only if parameters already carries
    ''' the inbox ListType, for example after a call to List.
    ''' </summary>
    Friend Function Count(ByVal parameters As wfo.AreadeTrabalho.ListParameters) As Integer
        Return DataMapper.DBContext.CountItems(Of wfl.CaixadeEntrada)(SearchTools.CreateFilter(parameters), True, CacheType.Sql)

    End Function


    Public Function ListProcessos(ByVal userId As Integer, areaId As Integer) As IEnumerable(Of wfo.Processo)
        Dim cmd As New DataAccess.Controls.DACommand With {.CommandText = "wpr_GetInboxProcesses", .CommandType = CommandType.StoredProcedure}
        cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_USERID", DataAccess.Controls.DATypes.typeINT))
        cmd.Parameters("@IN_USERID").Value = userId
        Dim processos As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", cmd, "")

        Dim results As New List(Of wfo.Processo)
        ' Loads every process once, and each returned ID is looked up in this list.
        Dim allProcesses = Domain.Processo.List(0, False)
        If processos IsNot Nothing AndAlso processos.Rows.Count > 0 Then
            For Each p As DataRow In processos.Rows
                ' Rows whose first column is null, not numeric or below 1 are skipped.
                If Not IsDBNull(p(0)) AndAlso IsNumeric(p(0)) AndAlso CInt(p(0)) >= 1 Then
                    Dim processoId As Integer = CInt(p(0))
                    ' An ID with no matching process is dropped. An ID the procedure returns twice
                    ' adds that process twice.
                    Dim xProcess = allProcesses.
                        Where(Function(p2) p2.ID = processoId).
                        Select(Function(p2) p2).
                        FirstOrDefault
                    If (xProcess IsNot Nothing) Then
                        ' An areaId of 0 means no area filter. With areaId 3 and procedure IDs 5
                        ' and 7, where 5 is in area 3 and 7 in area 4, only process 5 is returned.
                        If areaId = 0 OrElse areaId = xProcess.AreaId Then
                            results.Add(xProcess)
                        End If
                    End If
                End If
            Next
        End If
        Return results.Select(Function(p) p).OrderBy(Function(p) p.Nome).ToArray
    End Function
    Public Function ListEtapas(ByVal userId As Integer, ByVal processoId As Integer) As IEnumerable(Of wfo.EtapaProcesso)
        Dim cmd As New DataAccess.Controls.DACommand With {.CommandText = "wpr_GetInboxSteps", .CommandType = CommandType.StoredProcedure}
        cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_USERID", DataAccess.Controls.DATypes.typeINT))
        cmd.Parameters("@IN_USERID").Value = userId
        cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_PROCESSID", DataAccess.Controls.DATypes.typeINT))
        cmd.Parameters("@IN_PROCESSID").Value = processoId
        Dim etapas As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", cmd, "")

        Dim results As New List(Of wfo.EtapaProcesso)
        ' Steps are loaded only for the given processoId, so any step ID from another process
        ' finds no match.
        Dim allSteps = Domain.EtapaProcesso.List(processoId, Nothing)
        If etapas IsNot Nothing AndAlso etapas.Rows.Count > 0 Then
            For Each p As DataRow In etapas.Rows
                If Not IsDBNull(p(0)) AndAlso IsNumeric(p(0)) AndAlso CInt(p(0)) >= 1 Then
                    Dim etapaId As Integer = CInt(p(0))
                    Dim xStep = allSteps.
                        Where(Function(s) s.ID = etapaId).
                        Select(Function(s) s).
                        FirstOrDefault
                    If (xStep IsNot Nothing) Then
                        results.Add(xStep)
                    End If
                End If
            Next
        End If

        ' Unlike ListProcessos, no area filter is applied.
        Return results.Select(Function(p) p).OrderBy(Function(p) p.Nome).ToArray
    End Function

#End Region

End Module
