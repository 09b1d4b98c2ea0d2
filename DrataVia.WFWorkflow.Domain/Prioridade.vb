' Reads and maintains Prioridade records through DBContext, keeping Valor unique within a process.
' GetByValue resolves a priority number to a record for a process, falls back to process 1, and
' caches what it finds. Create and Update write the record first and then call AjustaValor.
' AjustaValor moves any clashing record up by one and saves it through Update again, so the shift
' repeats until no two records of the process share a Valor.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Operações cadastrais sobre a entidade Prioridade
''' </summary>
Public Module Prioridade

    Function GetInfo(ItemId As Integer) As Objects.Prioridade
        Return DBContext.GetItem(Of Objects.Prioridade)(ItemId, Nothing, Nothing, CacheType.Default)
    End Function

    ''' <summary>
    ''' Looks up a record by its Valor for a process, where processId 0 means any process.
    ''' </summary>
    Function GetByValue(priorityValue As Integer, processId As Integer) As Objects.Prioridade

        Dim key As String = $"Lorvavex.PriorituValue.{processId}.{priorityValue}"
        If GetFromCache(key) IsNot Nothing Then
            Return GetFromCache(key)
        End If

        ' The query filters on Valor only, across every process; the process is chosen in memory
        ' below.
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("Valor", IListFilter.CompareType.Equals, priorityValue, True))
        Dim result = DBContext.ListItems(Of Objects.Prioridade)(Nothing, filterItem, Nothing, 0, 0, Nothing, True, CacheType.Default)

        If result Is Nothing Then
            Return Nothing
        End If

        Dim rst As Objects.Prioridade = Nothing
        ' With processId 0 the record with the lowest ProcessoId wins, e.g. rows for processes 3
        ' and 7 give the one of process 3.
        If processId = 0 Then
            rst = (From p In result Select p Order By p.ProcessoId).FirstOrDefault
        End If

        If rst Is Nothing Then
            rst = (From p In result Where p.ProcessoId = processId Select p).FirstOrDefault
        End If

        ' Falls back to process 1 when the requested process has no record of that Valor, so
        ' asking for process 9 returns process 1's record if only that one exists.
        If rst Is Nothing Then
            rst = (From p In result Where p.ProcessoId = 1 Select p).FirstOrDefault
        End If

        ' A value with no row is not cached, so it gives Nothing on every call.
        If rst IsNot Nothing Then
            SaveToCache(key, rst)
        End If

        Return rst
    End Function

    ''' <summary>
    ''' Operações cadastrais sobre a entidade Prioridade
    ''' </summary>
    ''' <param name="itemId"></param>
    Sub Delete(itemId As Integer)
        DBContext.DeleteItem(Of Objects.Prioridade)(itemId.ToString(), String.Empty, False)
    End Sub

    ''' <summary>
    ''' Operações cadastrais sobre a entidade Prioridade
    ''' </summary>
    Function List() As IEnumerable(Of Objects.Prioridade)
        ' Returns only the records of process 1, ascending by Valor.
        Return DBContext.ListItems(Of Objects.Prioridade)(Sort.CreateSortList("Valor", True), Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equals, 1, True)), Nothing, 0, 0, Nothing, True, CacheType.Default)
    End Function

    ''' <summary>
    ''' Operações cadastrais sobre a entidade Prioridade
    ''' </summary>
    ''' <param name="itemInfo"></param>
    Function Create(ByRef itemInfo As Objects.Prioridade) As Integer
        DBContext.AddItem(itemInfo, Nothing)
        AjustaValor(itemInfo)

        Return itemInfo.Id
    End Function

    ''' <summary>
    ''' Operações cadastrais sobre a entidade Prioridade
    ''' </summary>
    ''' <param name="itemInfo"></param>
    Sub Update(itemInfo As Objects.Prioridade)
        DBContext.UpdateItem(itemInfo, Nothing)
        AjustaValor(itemInfo)
    End Sub

    ''' <summary>
    ''' Finds another record of the same process with the same Valor and increments it. Because it
    ''' saves through Update, which calls this again, the shift ripples: with Valor 1 and 2 taken,
    ''' saving a new record with Valor 1 moves the old 1 to 2 and the old 2 to 3.
    ''' </summary>
    Private Sub AjustaValor(itemInfo As Objects.Prioridade)
        Dim existing = (From i In DBContext.ListItems(Of Objects.Prioridade)(Sort.CreateSortList("Valor", True), Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equals, itemInfo.ProcessoId, True)), Nothing, 0, 0, Nothing, True, CacheType.Default) Where i.Valor = itemInfo.Valor AndAlso i.Id <> itemInfo.Id Select i).FirstOrDefault

        If existing IsNot Nothing AndAlso existing.Id <> itemInfo.Id Then
            existing.Valor += 1
            Update(existing)
        End If
    End Sub
End Module
