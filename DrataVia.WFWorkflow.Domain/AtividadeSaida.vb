Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module AtividadeSaida

    ''' <summary>
    ''' Get AtividadeSaida by Id
    ''' </summary>
    Public Function GetInfo(itemId As Integer) As Objects.AtividadeSaida
        Return DBContext.GetItem(Of Objects.AtividadeSaida)(itemId)
    End Function

    ''' <summary>
    ''' Delete AtividadeSaida information
    ''' </summary>
    Public Sub Delete(itemId As Integer)
        ' Delete Instance of object
        DBContext.DeleteItem(Of Objects.AtividadeSaida)(itemId.ToString, String.Empty)
        ' The port is looked up by the output's Id, which still works after the output row is
        ' gone.
        DeleteNodePort(itemId)
    End Sub

    ''' <summary>
    ''' List AtividadeSaida
    ''' </summary>
    Public Function List(atividadeId As Integer) As IEnumerable(Of Objects.AtividadeSaida)
        Dim sortList As New List(Of DataMapper.DMPAttributes.Interfaces.ISortCriteria)
        sortList.Add(Sort.CreateSortCriteria("Titulo", False))

        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("Atividade.Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, atividadeId))

        Return DBContext.ListItems(Of Objects.AtividadeSaida)(sortList, filterItem)
    End Function

    ''' <summary>
    ''' Add a new AtividadeSaida
    ''' </summary>
    ''' <returns>Allocated AtividadeSaida Id</returns>
    Public Function Create(ByRef itemInfo As Objects.AtividadeSaida, Optional createPort As Boolean = True) As Integer
        ' insert object in database
        DBContext.AddItem(Of Objects.AtividadeSaida)(itemInfo)

        ' create relative NodePort
        If createPort Then CreateNodePort(itemInfo)
        Return itemInfo.Id
    End Function

    ''' <summary>
    ''' Update AtividadeSaida information in database
    ''' </summary>
    Public Sub Update(ByRef itemInfo As Objects.AtividadeSaida)
        ' update info on database
        DBContext.UpdateItem(Of Objects.AtividadeSaida)(itemInfo)

        ' update related NodePort
        UpdateNodePort(itemInfo)
    End Sub

    ''' <summary>
    ''' Notify that there was as change in the Node, so the data is invalidated
    ''' </summary>
    Private Sub NotifyNodeChanged(id As Integer)
        Node.UpdateLastChange(id)
    End Sub

    Private Sub CreateNodePort(itemInfo As Objects.AtividadeSaida)
        ' This runs after AddItem, so the output already has its Id. If the Id is 0 or less, no
        ' port is made.
        If itemInfo Is Nothing OrElse itemInfo.Id <= 0 Then Return
        Dim ItemPort As New NodePort
        ItemPort.IsInputPort = False
        ' Atividade must be set, because the port goes on that activity's diagram node.
        ItemPort.NodeId = itemInfo.Atividade.PartId
        ' A missing title becomes empty, and "[ELSE]" is shown as "else". For example, "Sim
        ' [ELSE]" gives "Sim else".
        ItemPort.Title = If(itemInfo.Titulo, String.Empty).Replace("[ELSE]", "else")
        ItemPort.OutputActivityId = itemInfo.Id
        ' Each output port takes one link.
        ItemPort.MaxLinks = 1
        DBContext.AddItem(Of NodePort)(ItemPort)

        ' notify that node has changed, so it's metadata must be recalculated
        NotifyNodeChanged(ItemPort.NodeId)
    End Sub

    Private Sub UpdateNodePort(itemInfo As Objects.AtividadeSaida)
        If itemInfo Is Nothing OrElse itemInfo.Id <= 0 Then Return
        Dim ItemPort = GetNodePort(itemInfo.Id)
        ' Update never creates a missing port. Without one, only the output row changes.
        If ItemPort IsNot Nothing Then
            ItemPort.Title = If(itemInfo.Titulo, String.Empty).Replace("[ELSE]", "else")
            DBContext.UpdateItem(Of NodePort)(ItemPort)

            ' notify that node has changed, so it's metadata must be recalculated
            NotifyNodeChanged(ItemPort.NodeId)
        End If
    End Sub

    Private Sub DeleteNodePort(atsId As Integer)
        If atsId <= 0 Then Return
        Dim ItemPort = GetNodePort(atsId)
        If ItemPort IsNot Nothing Then
            DBContext.DeleteItem(Of NodePort)(ItemPort)

            ' notify that node has changed, so it's metadata must be recalculated
            NotifyNodeChanged(ItemPort.NodeId)
        End If
    End Sub

    Private Function GetNodePort(atsId As Integer) As NodePort
        ' Ports are found by OutputActivityId, and the single item FindItem returns is used.
        Return DBContext.FindItem(Of NodePort)("OutputActivityId", atsId.ToString)
    End Function

End Module
