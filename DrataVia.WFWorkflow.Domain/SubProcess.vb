' Manages subprocess records, which fall into two groups by CallAtividade. Zero marks an entry
' that List returns for one process, and above zero marks a caller entry that ListCallers returns
' for a set of processes. Create and Update keep titles unique among a process's
' zero-CallAtividade entries, comparing them after DrataVia.Library.Text.ClearString
' normalization, and throw DuplicateAlias on a clash.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes


Public Module SubProcess

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.SubProcess
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.SubProcess)(itemId, , , DrataVia.Library.CacheManagement.CacheType.OneHour)
    End Function

    Public Sub Delete(itemId As Integer)
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.SubProcess)(itemId.ToString)
    End Sub

    ''' <summary>
    ''' Matches any ProcessoId in the given list and keeps only entries whose CallAtividade is
    ''' greater than zero.
    ''' </summary>
    Public Function ListCallers(processIds As ArrayList) As IEnumerable(Of DrataVia.WFWorkflow.Objects.SubProcess)
        Dim filtro = Filter.CreateFilter(Expressions.CreateInFilter("ProcessoId", processIds))
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CallAtividade", Interfaces.IListFilter.CompareType.GreaterThan, 0)))
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.SubProcess)(, filtro, Nothing, 0, 0, , True, DrataVia.Library.CacheManagement.CacheType.OneHour)
    End Function

    ''' <summary>
    ''' Both conditions must hold, the given process and CallAtividade equal to zero, and results
    ''' are sorted by Titulo.
    ''' </summary>
    Public Function List(processoId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.SubProcess)
        Dim filtro = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", Interfaces.IListFilter.CompareType.Equals, processoId))
        filtro.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("CallAtividade", Interfaces.IListFilter.CompareType.Equals, 0)))
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.SubProcess)(Sort.CreateSortList("Titulo"), filtro, , 0, 0, , , DrataVia.Library.CacheManagement.CacheType.OneHour)
    End Function

    Public Sub Create(ByRef itemInfo As DrataVia.WFWorkflow.Objects.SubProcess)
        Dim tituloLimpo = DrataVia.Library.Text.ClearString(itemInfo.Titulo)
        ' Caller entries, where CallAtividade is not zero, skip the uniqueness check and are
        ' always added.
        If itemInfo.CallAtividade = 0 Then
            If List(itemInfo.ProcessoId).Where(Function(p) DrataVia.Library.Text.ClearString(p.Titulo) = tituloLimpo).Select(Function(p) p).Any Then
                Throw New DrataVia.WFWorkflow.Objects.SubProcess.DuplicateAlias
            End If
        End If

        DBContext.AddItem(itemInfo)
    End Sub

    Public Sub Update(itemInfo As DrataVia.WFWorkflow.Objects.SubProcess)
        If itemInfo.CallAtividade = 0 Then
            ' Entries with the same AtividadeId are excluded, so an item being updated does not
            ' clash with its own stored title.
            If List(itemInfo.ProcessoId).Where(Function(p) DrataVia.Library.Text.ClearString(p.Titulo) = DrataVia.Library.Text.ClearString(itemInfo.Titulo) AndAlso p.AtividadeId <> itemInfo.AtividadeId).Select(Function(p) p).Any Then
                Throw New DrataVia.WFWorkflow.Objects.SubProcess.DuplicateAlias
            End If
        End If

        DBContext.UpdateItem(itemInfo)
    End Sub

End Module
