' Reads and writes PontoEntrada records through the DataMapper generic helpers GetItem, ListItems,
' AddItem, UpdateItem and DeleteItem. Lookups by identifier go through the processes returned by
' Processo.List and then through List for each matching process. Active processes are searched
' first. Create and Update pass the name through Tools.Dados.ClearNameValues before saving.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DBContext
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects


Public Module PontoEntrada

#Region "Query"

    Public Function GetInfo(itemId As Integer) As Objects.PontoEntrada
        Return GetItem(Of Objects.PontoEntrada)(itemId)
    End Function

    ''' <summary>
    ''' Collects entries whose Identifier equals itemGuid from every process whose Identifier equals
    ''' processGuid. The pass over all matching processes runs only when the active ones gave no
    ''' match, so a result never mixes the two passes.
    ''' </summary>
    Public Function GetAllGuidEntries(itemGuid As String, processGuid As String) As IEnumerable(Of Objects.PontoEntrada)
        Dim todosProcessos = Processo.List(0, False)
        Dim processos = todosProcessos.Where(Function(p) p.Ativo AndAlso p.Identifier = processGuid)
        Dim infos As List(Of Objects.PontoEntrada) = New List(Of Objects.PontoEntrada)
        For Each p In processos.Select(Function(r) r).ToArray()
            infos.AddRange(List(p.Id).Where(Function(e) e.Identifier = itemGuid).Select(Function(e) e).ToList())
        Next

        If infos.Count > 0 Then
            Return infos
        End If
        ' Reached only when the first pass found nothing, so re-scanning the active processes here
        ' adds no entries.
        For Each p In todosProcessos.Where(Function(r) r.Identifier = processGuid).Select(Function(r) r).ToArray()
            Dim subs As IEnumerable(Of Objects.PontoEntrada) = List(p.Id)
            infos.AddRange(subs.Where(Function(e) e.Identifier = itemGuid).Select(Function(e) e).ToList())
        Next

        Return infos

    End Function

    ''' <summary>
    ''' Takes the first entry in the order GetAllGuidEntries builds: process order, then Nome order
    ''' within a process. Returns Nothing when there is no match.
    ''' </summary>
    Public Function GetInfobyGuid(itemGuid As String, processGuid As String) As Objects.PontoEntrada
        Return GetAllGuidEntries(itemGuid, processGuid) _
            .Select(Function(p) p).FirstOrDefault()
    End Function

#End Region

#Region "Delete"

    Public Sub Delete(itemId As Integer)
        DeleteItem(Of Objects.PontoEntrada)(itemId.ToString, String.Empty)
    End Sub

#End Region

#Region "List"

    ''' <summary>
    ''' ProcessoId is always filtered. EtapaID is added with AND only for a positive etapaId, so the
    ''' default 0 lists every entry of the process.
    ''' </summary>
    Public Function List(processoId As Integer, Optional etapaId As Integer = 0) As IEnumerable(Of Objects.PontoEntrada)
        Dim itemFilter = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", IListFilter.CompareType.Equal, processoId))
        If etapaId > 0 Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaID", IListFilter.CompareType.Equal, etapaId)))
        End If
        Return ListItems(Of Objects.PontoEntrada)(Sort.CreateSortList("Nome", True), itemFilter)
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' The returned Id is read from ItemInfo after AddItem has saved it, and the cleaned Nome stays
    ''' on the caller's object.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.PontoEntrada) As Integer
        ClearNames(ItemInfo)
        AddItem(ItemInfo)
        Return ItemInfo.Id
    End Function

#End Region

#Region "Update"

    Public Sub Update(ItemInfo As Objects.PontoEntrada)
        ClearNames(ItemInfo)
        UpdateItem(ItemInfo)
    End Sub

#End Region

    Private Sub ClearNames(ByRef ItemInfo As Objects.PontoEntrada)
        ItemInfo.Nome = Tools.Dados.ClearNameValues(ItemInfo.Nome)
    End Sub


End Module
