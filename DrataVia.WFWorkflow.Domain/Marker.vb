' Reads, lists and writes marker records through DBContext, using the system cache on every call.
' Marker records are tied to a node and a process. Create and Delete keep the node's HasMarker
' flag in step with whether the node still has markers, using Node.GetInfo and Node.Update. Create
' and Update pass the record through ClearNames before writing. When Update sees the name or value
' change, it deletes the record and adds it again instead of updating it in place. The list
' functions filter by node, process or name and reduce the results to distinct values, names or
' process ids.
Imports DrataVia.DataMapper
Imports System.Linq
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Sort
Imports DrataVia.DataMapper.Filter
Imports DrataVia.WFWorkflow.Objects

Public Module Marker

#Region " Seleção "

    ''' <summary>
    ''' Retorna as informações de um marcador
    ''' </summary>
    ''' <param name="itemId">ID do marcador</param>
    ''' <returns>Marcador</returns>
    Public Function GetInfo(ByVal itemId As Integer) As Objects.Marker
        ' Delete and Update both read the stored record through this call. Delete treats a Nothing
        ' result as nothing to delete.
        Return DBContext.GetItem(Of Objects.Marker)(itemId, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.SystemCache)
    End Function

    ''' <summary>
    ''' Exclui um marcador, permitindo o controle do atributo HasMarker do nó
    ''' </summary>
    ''' <param name="itemId">ID do marcador</param>
    Public Sub Delete(ByVal itemId As Integer)
        Dim itemInfo As Objects.Marker = GetInfo(itemId)

        If (itemInfo IsNot Nothing) Then
            ' The marker being deleted is still stored at this point, so a count of 1 means it is
            ' the node's last marker. For example, a node with markers A and B keeps its flag when
            ' A is deleted (count 2), and clears it when B is deleted afterwards (count 1).
            If (ListbyNode(itemInfo.NodeId).Count < 2) Then
                Dim nodeInfo As Objects.Node = Node.GetInfo(itemInfo.NodeId)
                nodeInfo.HasMarker = False
                Node.Update(nodeInfo)
            End If

            ' The node flag is written before the marker row is removed, and the id is passed as a
            ' string.
            DBContext.DeleteItem(Of Objects.Marker)(itemId.ToString, String.Empty)
        End If
    End Sub

#End Region

#Region " Seleção de lista "

    ''' <summary>
    ''' Listas de marcadores de um nó
    ''' </summary>
    ''' <param name="nodeId">ID do nó</param>
    ''' <returns>Marcadores</returns>
    Public Function ListbyNode(ByVal nodeId As Integer) As IEnumerable(Of Objects.Marker)
        Dim search As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("NodeId", Expressions.CompareType.Equal, nodeId))
        Return DBContext.ListItems(Of Objects.Marker)(CreateSortList("Nome"), search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)
    End Function

    Public Function List(ByVal processoId As Integer) As IEnumerable(Of Objects.Marker)
        Dim search As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", Expressions.CompareType.Equal, processoId))
        Return DBContext.ListItems(Of Objects.Marker)(CreateSortList("Nome"), search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)
    End Function

    ''' <summary>
    ''' Lista de marcadores de processos
    ''' </summary>
    ''' <param name="processIds">IDs dos processoss</param>
    ''' <returns>Marcadores</returns>
    Public Function List(ByVal processIds As IEnumerable(Of Integer)) As IEnumerable(Of Objects.Marker)
        Dim markers As IEnumerable(Of Objects.Marker)
        ' A Nothing or empty id list does not yield an empty result; it returns every marker,
        ' unfiltered and sorted by Nome.
        If processIds Is Nothing OrElse Not processIds.Any Then
            markers = DBContext.ListItems(Of Objects.Marker)(CreateSortList("Nome"), Nothing, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)
        Else
            ' The In filter is given an ArrayList, so the ids are copied into one first.
            Dim processList As New ArrayList
            processList.AddRange(processIds.ToArray)
            Dim search As FilterItem = Filter.CreateFilter(Expressions.CreateInFilter("ProcessId", processList))
            markers = DBContext.ListItems(Of Objects.Marker)(CreateSortList("Nome"), search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)
        End If

        Return markers
    End Function

    ''' <summary>
    ''' Lista de valores de um marcador
    ''' </summary>
    ''' <param name="markerName">Nome do marcador</param>
    ''' <param name="processId">Ignora processIDs diferentes se preenchido</param>
    ''' <returns>Lista de valores</returns>
    Public Function ListValues(ByVal markerName As String, Optional ByVal processId As Integer = 0) As IEnumerable(Of String)
        ' Blank names return Nothing rather than an empty list, so callers must check for Nothing.
        If String.IsNullOrWhiteSpace(markerName) Then Return Nothing

        Dim search As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Nome", Expressions.CompareType.Equal, markerName))

        ' A processId of 0 or less leaves the process unrestricted, so values come from every
        ' process.
        If (processId > 0) Then search.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ProcessId", Expressions.CompareType.Equal, processId)))

        Dim markers As IEnumerable(Of Objects.Marker) = DBContext.ListItems(Of Objects.Marker)(CreateSortList("Valor"), search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)

        If (markers Is Nothing) Then Return Nothing

        ' Values are de-duplicated with the default case-sensitive comparison, so three markers
        ' valued "A", "A" and "B" give "A" and "B".
        Return (From m As Objects.Marker In markers Select m.Valor).Distinct.ToList
    End Function

    ''' <summary>
    ''' Lista de processos que possuem um marcador
    ''' </summary>
    ''' <param name="markerName">Nome do marcador</param>
    ''' <returns>Lista de IDs</returns>
    Public Function ListProcesses(ByVal markerName As String) As IEnumerable(Of Integer)
        If String.IsNullOrWhiteSpace(markerName) Then Return Nothing

        Dim search As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("Nome", Expressions.CompareType.Equal, markerName))
        Dim markers As IEnumerable(Of Objects.Marker) = DBContext.ListItems(Of Objects.Marker)(Nothing, search, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)

        If (markers Is Nothing) Then Return Nothing

        ' Three markers with this name in processes 5, 5 and 7 give the ids 5 and 7.
        Return (From m As Objects.Marker In markers Select m.ProcessId).Distinct.ToList
    End Function

    ''' <summary>
    ''' Lista de nomes de marcadores
    ''' </summary>
    ''' <returns>Lista de nomes</returns>
    Public Function ListNames() As IEnumerable(Of String)
        Dim markers As IEnumerable(Of Objects.Marker) = DBContext.ListItems(Of Objects.Marker)(CreateSortList("Nome"), Nothing, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.SystemCache)
        If (markers Is Nothing) Then Return Nothing
        Return (From m As Objects.Marker In markers Select m.Nome).Distinct.ToList
    End Function

#End Region

#Region " Salvamento "

    ''' <summary>
    ''' Cria um marcador
    ''' </summary>
    ''' <param name="itemInfo">Marcador</param>
    ''' <remarks>Seta o atributo HasMarker do nó</remarks>
    Public Sub Create(ByRef itemInfo As Objects.Marker)
        ' The record is normalized before AddItem, so the stored name is upper-cased.
        ClearNames(itemInfo)
        DBContext.AddItem(itemInfo)

        Dim nodeInfo As Objects.Node = Node.GetInfo(itemInfo.NodeId)

        ' The node is written only when the flag actually changes, which avoids a redundant
        ' update.
        If (nodeInfo.HasMarker = False) Then
            nodeInfo.HasMarker = True
            Node.Update(nodeInfo)
        End If
    End Sub

    ''' <summary>
    ''' Atualiza um marcador
    ''' </summary>
    ''' <param name="itemInfo">Marcador</param>
    Public Sub Update(ByRef itemInfo As Objects.Marker)
        ' The incoming record is normalized before the comparison below, so it is compared to the
        ' stored copy in the same form that was saved.
        ClearNames(itemInfo)

        Dim cache As Objects.Marker = GetInfo(itemInfo.Id)

        ' The comparison ignores case. A stored Valor "azul" against an incoming "Azul" updates
        ' the row in place, while "verde" takes the delete-and-add path. Resetting Id to 0 marks
        ' the item as new, matching the Id > 0 test used elsewhere in these modules.
        If (cache.Nome.Equals(itemInfo.Nome, StringComparison.InvariantCultureIgnoreCase) AndAlso cache.Valor.Equals(itemInfo.Valor, StringComparison.InvariantCultureIgnoreCase)) Then
            DBContext.UpdateItem(itemInfo)
        Else
            DBContext.DeleteItem(itemInfo)

            itemInfo.Id = 0
            DBContext.AddItem(itemInfo)
        End If
    End Sub

#End Region

#Region " Funções Auxiliares "

    ''' <summary>
    ''' Limpa os textos das variáveis de um marcador
    ''' </summary>
    ''' <param name="itemInfo">Marcador</param>
    Private Sub ClearNames(ByRef itemInfo As Objects.Marker)
        ' Only the name is upper-cased; the value keeps its case and goes only through
        ' ClearNameValues.
        itemInfo.Nome = itemInfo.Nome.ToUpper
        itemInfo.Nome = Dados.ClearNameValues(itemInfo.Nome)

        itemInfo.Valor = Dados.ClearNameValues(itemInfo.Valor)
    End Sub

#End Region

End Module
