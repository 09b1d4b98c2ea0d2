' Lists and counts the work-area items where the current user is an observer, and lists the
' processes and steps a stored procedure returns for a user. List picks the open or finished
' observer view from AddFinished and builds sort and filter from the parameters. When the dynamic
' observers setting is on, List also drops items whose access list fails the role check and
' removes duplicates. Because that filtering happens after the query, Count must then run List and
' count in memory. ListProcessos and ListEtapas map the ids in the first column of the procedure
' result to objects loaded by Processo.List and EtapaProcesso.List, and sort them by name.
Imports System.Linq.Dynamic.Core
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper.Search
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Listagem


Public Module Observadores
    Public Function List(ByVal parameters As ListParameters, Optional ByVal useSort As Boolean = True, Optional ByVal loadFullList As Boolean = True) As IEnumerable(Of IWWorkAreaList)
        ' ListType is written onto the caller's parameters object before CreateFilter receives it,
        ' so the change remains on that object after the call.
        parameters.ListType = Constantes.ListType.Observer
        Dim Result As IEnumerable(Of IWWorkAreaList)
        Dim sortItems As List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria) = Nothing

        ' When useSort is False, sortItems stays Nothing and ListItems gets no sort criteria.
        If useSort = True Then
            sortItems = SearchTools.GetSortParams(parameters.SortFields, "UserPriority", False)
        End If

        Dim filter As DataMapper.DMPAttributes.FilterItem = SearchTools.CreateFilter(parameters)

        Dim rowCount As Integer = parameters.MaximumRows
        Dim startRow As Integer = parameters.StartRowIndex

        ' loadFullList defaults to True, so paging is ignored and zero row count and start row are
        ' passed unless the caller passes False.
        If loadFullList = True Then
            rowCount = 0
            startRow = 0
        End If

        Dim returnItems As IEnumerable(Of IWWorkAreaList)

        If parameters.AddFinished = False Then
            returnItems = DrataVia.DataMapper.DBContext.ListItems(Of Objects.Listagem.Observadores)(sortItems, filter, Nothing, rowCount, startRow, Nothing, False, CacheType.None)
        Else
            returnItems = DrataVia.DataMapper.DBContext.ListItems(Of ObservadoresFinalizados)(sortItems, filter, Nothing, rowCount, startRow, Nothing, False, CacheType.None)
        End If

        ' The setting is read as False when absent, so results are returned unfiltered by default.
        If Library.Settings.GetSetting(Of Boolean)("WFWorkflow.UseDynamicObservers", False) = False Then
            Result = returnItems
        Else
            'Verifica se o usuário possui acesso ao processo, etapa ou ação
            'e remove os itens que ele não possui acesso.
            Result = (From item In returnItems
                      Where HasAccess(item)
                      Select item).Distinct()
        End If
        Return Result
    End Function

    Private Function HasAccess(observer As IWWorkAreaList) As Boolean
        ' An empty or whitespace access list hides the item rather than showing it to everyone.
        If String.IsNullOrWhiteSpace(observer.ListaAcesso) Then
            Return False
        End If

        Return AccessManagement.Security.IsInRoles(observer.ListaAcesso)
    End Function

    Public Function Count(ByVal parameters As ListParameters) As Integer
        If Library.Settings.GetSetting(Of Boolean)("WFWorkflow.UseDynamicObservers", False) = False Then
            Dim filter As DataMapper.DMPAttributes.FilterItem = SearchTools.CreateFilter(parameters)
            Dim Result As Integer
            If parameters.AddFinished = False Then
                Result = DataMapper.DBContext.CountItems(Of Objects.Listagem.Observadores)(filter, True, CacheType.None)
            Else
                Result = DataMapper.DBContext.CountItems(Of ObservadoresFinalizados)(filter, True, CacheType.None)
            End If
            Return Result
        Else
            ' List is called with its defaults, sorted and unpaged, so the count covers every
            ' accessible row and not just the requested page.
            Dim lst As IEnumerable(Of IWWorkAreaList) = List(parameters)
            If lst Is Nothing Then
                Return 0
            Else
                Return lst.Count()
            End If
        End If
    End Function

    Public Function ListProcessos(userId As Integer, areaId As Integer) As IEnumerable(Of Objects.Processo)
        Dim spName As String = "wpr_GetObserverProcesses"
        Dim com As New DataAccess.Controls.DACommand() With {
            .CommandText = spName,
            .CommandType = CommandType.StoredProcedure
        }
        com.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_USERID", DataAccess.Controls.DATypes.Int))
        com.Parameters("@IN_USERID").Value = userId

        Dim dt As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", com, "")
        Dim processos As New List(Of Objects.Processo)
        ' All processes are loaded once, and each returned id is then found by a linear scan: for
        ' example, 3 ids against 50 processes take up to 150 comparisons.
        Dim allProcessos = Processo.List(0, False)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Rows whose first column is null, non-numeric or below 1 are skipped, and ids
                ' with no matching process are dropped without error.
                If Not IsDBNull(dr(0)) AndAlso IsNumeric(dr(0)) AndAlso CInt(dr(0)) >= 1 Then
                    Dim pId As Integer = CInt(dr(0))

                    Dim process = allProcessos.
                        Where(Function(p) p.Id = pId).
                        Select(Function(p) p).
                        FirstOrDefault()

                    If Not process Is Nothing Then
                        ' An areaId of 0 keeps processes from every area; an areaId of 4 keeps
                        ' only processes whose AreaId is 4.
                        If areaId = 0 OrElse areaId = process.AreaId Then
                            processos.Add(process)
                        End If
                    End If
                End If
            Next
        End If

        ' Ids repeated by the procedure are added again, so duplicates can appear in the
        ' name-sorted array.
        Return processos.
            Select(Function(p) p).
            OrderBy(Function(p) p.Nome).
            ToArray()
    End Function

    Public Function ListEtapas(userId As Integer, processoId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
        Dim spName As String = "wpr_GetObserverSteps"
        Dim com As New DataAccess.Controls.DACommand() With {
            .CommandText = spName,
            .CommandType = CommandType.StoredProcedure
        }
        com.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_USERID", DataAccess.Controls.DATypes.Int))
        com.Parameters("@IN_USERID").Value = userId
        com.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_PROCESSID", DataAccess.Controls.DATypes.Int))
        com.Parameters("@IN_PROCESSID").Value = processoId

        Dim dt As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", com, "")
        Dim etapas As New List(Of Objects.EtapaProcesso)
        ' Candidate steps are limited to processoId, so a step id from the procedure that belongs
        ' to another process finds no match and is dropped.
        Dim allEtapas = EtapaProcesso.List(processoId, Nothing)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                If Not IsDBNull(dr(0)) AndAlso IsNumeric(dr(0)) AndAlso CInt(dr(0)) >= 1 Then
                    Dim sId As Integer = CInt(dr(0))

                    Dim step_ = allEtapas.
                        Where(Function(s) s.Id = sId).
                        Select(Function(s) s).
                        FirstOrDefault()

                    If Not step_ Is Nothing Then
                        etapas.Add(step_)
                    End If
                End If
            Next
        End If

        ' Steps come back as an array sorted by Nome, keeping any ids the procedure repeated.
        Return etapas.
            Select(Function(p) p).
            OrderBy(Function(p) p.Nome).
            ToArray()
    End Function
End Module
