' Creates, updates and deletes links between node ports, keeps an Evento record per link, and
' spreads node Scope values across the nodes that links connect. Create reuses an existing link
' between the same two ports. Otherwise it propagates scope, stores the link, builds its event and
' saves the link again so that EventId is kept. Delete removes the event first, or resets a
' decision's Etapa, then removes the link and clears the scope of nodes left without an anchor.
' GetConnectedNodes drives both scope walks: it follows the links on every port of a node, plus
' shortcut parent and child relations.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes

Imports DrataVia.WFWorkflow.Objects

Public Module NodeLink
    Public Function GetInfo(ByVal itemId As Integer) As Objects.NodeLink
        Return DBContext.GetItem(Of Objects.NodeLink)(itemId)
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing. A link with the same origin and destination ports is reused: its id
    ''' is written back into item and returned, and nothing else runs.
    ''' </summary>
    Public Function Create(ByRef item As Objects.NodeLink) As Integer
        Dim k As Integer

        If item Is Nothing Then Return 0
        k = GetDuplicated(item.OriginPortId, item.DestinationPortId)
        If k > 0 Then
            item.Id = k
            Return k
        Else
            ' Runs before AddItem, so a NodeScopeConflictException stops creation before anything
            ' is stored.
            ProcessScopesOnLinkCreation(item.OriginPortId, item.DestinationPortId)
            If String.IsNullOrWhiteSpace(item.Identifier) Then item.Identifier = Guid.NewGuid.ToString
            DBContext.AddItem(item)
            ' The id is read after AddItem because CreateEvent uses it as the event's PartId.
            k = item.Id
            ' If event creation throws, for example on a missing entry point, the stored link is
            ' deleted and the exception is rethrown, so no link is left without its event.
            Try
                CreateEvent(item)
            Catch
                DBContext.DeleteItem(item)
                Throw
            End Try
            ' Saves the EventId that CreateEvent set on the link.
            DBContext.UpdateItem(item)
            ' The origin port's cached reads (item and lists) carry its links: they are read again.
            DBContext.ClearItemCache(GetType(Objects.NodePort), item.OriginPortId.ToString())
            Return k
        End If
    End Function

    ''' <summary>
    ''' A blank Identifier is restored from the stored copy. The linked event's Status mirrors the
    ''' link Title, and a Nothing title becomes an empty string.
    ''' </summary>
    Public Sub Update(ByRef item As Objects.NodeLink)
        If item Is Nothing Then Return
        If String.IsNullOrWhiteSpace(item.Identifier) Then item.Identifier = GetInfo(item.Id).Identifier
        DBContext.UpdateItem(item)
        If item.EventId > 0 Then
            Dim eventInfo = Evento.GetInfo(item.EventId)
            If Not eventInfo Is Nothing Then
                eventInfo.Status = If(item.Title, String.Empty)
                Evento.Update(eventInfo)
            End If
        End If
    End Sub

    Public Sub Delete(id As Integer)
        If id > 0 Then
            ' Must run before the link is deleted, because its fallback branch reads the link and
            ' its destination port.
            DeleteEvent(id)
            Dim item = DBContext.GetItem(Of Objects.NodeLink)(id)
            If Not item Is Nothing Then
                DBContext.DeleteItem(item)
                DBContext.ClearItemCache(GetType(Objects.NodePort), item.OriginPortId.ToString())
                ' Runs after the deletion, so the scope walk no longer sees the removed link; each
                ' end is checked separately.
                ProcessScopesOnLinkRemoval(item.OriginPortId)
                ProcessScopesOnLinkRemoval(item.DestinationPortId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches one direction only. A link from port 5 to port 7 is not a duplicate of one from 7 to
    ''' 5. Returns the first match's id, or 0 when none is found.
    ''' </summary>
    Public Function GetDuplicated(ByVal fromPort As Integer, ByVal toPort As Integer) As Integer
        Dim f1 As FilterItem
        Dim iLinks As IEnumerable(Of NodeLinkProcess)

        f1 = Filter.CreateFilter(Expressions.CreateFilter("OriginPortId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, fromPort))
        f1.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DestinationPortId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, toPort)))

        iLinks = DBContext.ListItems(Of NodeLinkProcess)(Nothing, f1)
        If iLinks IsNot Nothing AndAlso iLinks.Count > 0 Then
            Return iLinks(0).Id
        Else
            Return 0
        End If
    End Function


    Public Function List(processId As Integer) As IEnumerable(Of NodeLinkProcess)
        Dim filtro = Filter.CreateFilter(
            Expressions.CreateFilter("ProcessId",
                                     DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, processId))
        Return DBContext.ListItems(Of NodeLinkProcess)(Nothing, filtro)
    End Function

    ''' <summary>
    ''' Lists the links that have the port at either end, by joining the two equality tests with OR.
    ''' </summary>
    Private Function ListAllByPort(portid As Integer) As IEnumerable(Of Objects.NodeLink)
        Dim filtro = Filter.CreateFilter(
            Expressions.CreateFilter("OriginPortId",
                                     DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, portid))
        filtro.OrFilter.Add(
            Filter.CreateFilter(
                Expressions.CreateFilter("DestinationPortId",
                                         DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, portid)))
        Return DBContext.ListItems(Of NodeLinkProcess)(Nothing, filtro)
    End Function

    ''' <summary>
    ''' The event is found by PartId, which holds the link id as a string. With no event, a link
    ''' into a Decisao node had instead set that decision's Etapa in CreateEvent, so the Etapa is
    ''' reset here.
    ''' </summary>
    Private Sub DeleteEvent(id As Integer)
        Dim eventInfo = DBContext.FindItem(Of Objects.Evento)("PartId", id.ToString)
        If Not eventInfo Is Nothing Then
            DBContext.DeleteItem(eventInfo)
        Else
            Dim link = DBContext.GetItem(Of Objects.NodeLink)(id)
            If Not link Is Nothing Then
                Dim port2 = DBContext.GetItem(Of Objects.NodePort)(link.DestinationPortId)
                If Not port2 Is Nothing Then
                    Dim nodeInfo = DBContext.GetItem(Of Objects.Node)(port2.NodeId)
                    ' ModuleGuid is compared without regard to letter case, through ToLower on
                    ' both sides.
                    If Not nodeInfo Is Nothing AndAlso nodeInfo.ModuleGuid.ToLower = DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Decisao.ToLower Then
                        Dim decision = Decisao.GetInfo(nodeInfo.ActivityId)
                        If Not decision Is Nothing Then
                            decision.Etapa = EtapaProcesso.GetInfo(1, Nothing)
                            Decisao.Update(decision)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' OrigemId defaults to the origin node's ActivityId and is replaced by the origin port's
    ''' OutputActivityId when that is positive. For example, node activity 10 with port output 25
    ''' gives OrigemId 25.
    ''' </summary>
    Private Sub CreateEvent(ByRef link As Objects.NodeLink)
        Dim originNode = Node.GetByNodePort(link.OriginPortId)
        Dim targetNode = Node.GetByNodePort(link.DestinationPortId)
        Dim originPort = DBContext.GetItem(Of Objects.NodePort)(link.OriginPortId)

        Dim originId = originNode.ActivityId
        If Not originPort Is Nothing AndAlso originPort.OutputActivityId > 0 Then
            originId = originPort.OutputActivityId
        End If

        Dim itemInfo = New Objects.Evento With {.OrigemId = originId, .OrigemTipo = Constantes.ClassIds.RecuperaTipo(originNode.ModuleGuid), .PartId = link.Id,
                    .ProcessoId = originNode.ProcessId, .Status = If(link.Title, String.Empty), .SucessorId = targetNode.ActivityId, .SucessorTipo = Constantes.ClassIds.RecuperaTipo(targetNode.ModuleGuid)}

        ' An Etapa to Decisao link creates no Evento. The decision takes the Etapa instead, and
        ' link.EventId is left unchanged.
        If CType(itemInfo.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.Etapa AndAlso CType(itemInfo.SucessorTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.Decisao Then
            Dim decision = Decisao.GetInfo(itemInfo.SucessorId)
            Dim etapa = EtapaProcesso.GetInfo(itemInfo.OrigemId, Nothing)
            If Not decision Is Nothing Then
                decision.Etapa = etapa
                Decisao.Update(decision)
            End If
        Else
            ' An Atividade origin is recorded as AtividadeSaida and an Inicio origin as Etapa.
            If CType(itemInfo.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.Atividade Then
                itemInfo.OrigemTipo = Constantes.ComponenteProcesso.AtividadeSaida
            ElseIf CType(itemInfo.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.Inicio Then
                itemInfo.OrigemTipo = Constantes.ComponenteProcesso.Etapa
            ElseIf CType(itemInfo.OrigemTipo, Constantes.ComponenteProcesso) = Constantes.ComponenteProcesso.PontoEntrada Then
                Dim entrada = PontoEntrada.GetInfo(itemInfo.OrigemId)
                If entrada Is Nothing OrElse entrada.EtapaID = 0 Then
                    Throw New Exception("Error on event creation - entrypoint not found")
                End If
            End If
            link.EventId = Evento.Create(itemInfo)
        End If
    End Sub

    ''' <summary>
    ''' Equal scopes need nothing; VB string inequality treats Nothing and an empty string as equal.
    ''' If exactly one side is blank, the other side's scope goes to every unscoped node reachable
    ''' from either end. For example, origin "A" and a blank destination give "A" to the
    ''' destination's unscoped component. Two different non-blank scopes throw.
    ''' </summary>
    Private Sub ProcessScopesOnLinkCreation(originPort As Integer, destinationPort As Integer)
        Dim originNode As Objects.Node = Node.GetByNodePort(originPort),
            destinationNode As Objects.Node = Node.GetByNodePort(destinationPort)

        If originNode.Scope <> destinationNode.Scope Then
            If String.IsNullOrWhiteSpace(originNode.Scope) OrElse String.IsNullOrWhiteSpace(destinationNode.Scope) Then
                Dim scope As String = If(String.IsNullOrWhiteSpace(originNode.Scope), destinationNode.Scope, originNode.Scope),
                    linked As IEnumerable(Of Objects.Node) = ListUnscopedConnectedNodes(originNode, destinationNode)

                SetScope(scope, linked)
            Else
                Throw New NodeLink.NodeScopeConflictException(originNode, destinationNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears scopes only when the walk from the port's node never reaches an anchor. A Nothing
    ''' result makes SetScope do nothing.
    ''' </summary>
    Private Sub ProcessScopesOnLinkRemoval(port As Integer)
        Dim disconnected As IEnumerable(Of Objects.Node) = ListScopedConnectedNodesIfIsolated(Node.GetByNodePort(port))

        SetScope(Nothing, disconnected)
    End Sub

    ''' <summary>
    ''' All seeds share one list, which also serves as the visited set. A node reachable from both
    ''' ends is therefore listed once.
    ''' </summary>
    Friend Function ListUnscopedConnectedNodes(ParamArray nodes As Objects.Node()) As IEnumerable(Of Objects.Node)
        Dim linked As New List(Of Objects.Node)

        For Each item In nodes
            GetUnscopedConnectedNodes(item, linked)
        Next

        Return linked
    End Function

    ''' <summary>
    ''' Scoped nodes end the walk and are neither added nor explored. The Contains check stops
    ''' cycles. The recursion depth grows with the length of the unscoped path.
    ''' </summary>
    Private Sub GetUnscopedConnectedNodes(target As Objects.Node, nodes As IList(Of Objects.Node))
        If target IsNot Nothing AndAlso nodes IsNot Nothing AndAlso
                String.IsNullOrWhiteSpace(target.Scope) AndAlso Not nodes.Contains(target) Then
            nodes.Add(target)
            Dim connected As IEnumerable(Of Objects.Node) = GetConnectedNodes(target)

            If connected IsNot Nothing AndAlso connected.Any Then
                For Each child In connected
                    GetUnscopedConnectedNodes(child, nodes)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than a partial list when the component is still anchored.
    ''' </summary>
    Friend Function ListScopedConnectedNodesIfIsolated(origin As Objects.Node) As IEnumerable(Of Objects.Node)
        Dim links As New List(Of Objects.Node)

        If Not GetScopedConnectedNodesIfIsolated(origin, links) Then links = Nothing
        Return links
    End Function

    ''' <summary>
    ''' Returns False for a Nothing or unscoped node, an Inicio or Fim node, or a node whose
    ''' Identifier equals its Scope. Any of these marks the component as anchored. A node already
    ''' visited returns True. Once a child returns False, the children after it are not explored.
    ''' </summary>
    Private Function GetScopedConnectedNodesIfIsolated(target As Objects.Node, nodes As IList(Of Objects.Node)) As Boolean
        If Not String.IsNullOrWhiteSpace(target?.Scope) AndAlso
                Not Node.ClassIds.Inicio.Equals(target.ModuleGuid, StringComparison.InvariantCultureIgnoreCase) AndAlso
                Not Node.ClassIds.Fim.Equals(target.ModuleGuid, StringComparison.InvariantCultureIgnoreCase) AndAlso
                target.Identifier <> target.Scope Then
            If Not nodes.Contains(target) Then
                Dim isolated As Boolean = True

                nodes.Add(target)

                Dim connected As IEnumerable(Of Objects.Node) = GetConnectedNodes(target)

                If connected?.Any Then
                    For Each child In connected
                        If isolated Then isolated = GetScopedConnectedNodesIfIsolated(child, nodes)
                    Next
                End If

                Return isolated
            Else
                Return True
            End If
        End If

        Return False
    End Function

    Private Function GetConnectedNodes(target As Objects.Node) As IEnumerable(Of Objects.Node)
        Dim links As New List(Of Objects.Node)

        ' A Nothing target makes this comparison Nothing, so the block is skipped and an empty
        ' list is returned.
        If target?.Id > 0 Then
            Dim ports As IEnumerable(Of Objects.NodePort) = Node.ListNodePorts(target.Id)

            If ports?.Any Then
                For Each port In ports
                    Dim attached As IEnumerable(Of Objects.NodeLink) = ListAllByPort(port.Id)

                    If attached?.Any Then
                        For Each item In attached
                            ' Adds the node at the other end of each link. The port checks skip
                            ' the current port's own side, so a link from a port to itself adds
                            ' nothing. The same neighbour can appear more than once; callers
                            ' remove repeats with Contains.
                            If port.Id <> item.DestinationPortId Then links.Add(Node.GetByNodePort(item.DestinationPortId))
                            If port.Id <> item.OriginPortId Then links.Add(Node.GetByNodePort(item.OriginPortId))
                        Next
                    End If
                Next
            End If

            If target.ActivityId > 0 Then
                If target.ModuleGuid.Equals(Node.ClassIds.AtalhoOrigem, StringComparison.InvariantCultureIgnoreCase) OrElse
                      target.ModuleGuid.Equals(Node.ClassIds.AtalhoDestino, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim shortcut As Objects.Atalho = Atalho.GetInfo(target.ActivityId)

                    ' A child shortcut links to its parent shortcut's node. A bidirectional
                    ' shortcut with no parent links to the nodes of all its children.
                    If shortcut?.ParentId > 0 Then
                        Dim pai As Objects.Atalho = Atalho.GetInfo(shortcut.ParentId)

                        If pai?.PartId > 0 Then
                            Dim parent As Objects.Node = Node.GetInfo(pai.PartId)

                            If parent IsNot Nothing Then links.Add(parent)
                        End If
                    ElseIf shortcut IsNot Nothing AndAlso shortcut.Direcao = Constantes.DirecaoLink.Bidirecional Then
                        Dim filhos As IEnumerable(Of Objects.Atalho) = Atalho.ListChildren(shortcut.Id)

                        If filhos?.Any Then
                            For Each filho In filhos
                                Dim child As Objects.Node = Node.GetInfo(filho.PartId)

                                If child IsNot Nothing Then links.Add(child)
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return links
    End Function

    ''' <summary>
    ''' Updates and saves only the nodes whose Scope differs, so repeated calls cause no extra
    ''' writes. A Nothing or empty list does nothing.
    ''' </summary>
    Friend Sub SetScope(scope As String, nodes As IEnumerable(Of Objects.Node))
        If nodes?.Any Then
            For Each item In nodes
                If item.Scope <> scope Then
                    item.Scope = scope
                    Node.Update(item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Thrown by ProcessScopesOnLinkCreation. The message names both node titles and their scopes.
    ''' </summary>
    Public Class NodeScopeConflictException
        Inherits InvalidOperationException

        Public Sub New(origin As Objects.Node, destination As Objects.Node)
            MyBase.New($"Scope conflict detected while trying to connect '{origin.Title}', from scope '{origin.Scope}' with '{destination.Title}', from scope '{destination.Scope}'.")
        End Sub
    End Class
End Module
