' Keeps shortcut records in step with their workflow nodes, where output items are linked to their
' copies through ParentId. Create and Update first run FixValues, which defaults the color, writes
' the name onto the node at PartId, settles scope between an input copy's node and its origin's
' node, and fills NodeIdentifier from that node. Update on an output item then pushes its name and
' color to every child, re-entering Update for each one. Delete unlinks the children of an output
' item, resetting their fields and marking their nodes unconfigured, before it removes the record.
Imports DrataVia.Library.CacheManagement
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects

Public Module Atalho

    ''' <summary>
    ''' FixValues assigns this color when Cor is empty or whitespace.
    ''' </summary>
    Public Const DEFAULT_COLOR As String = "#7CDD98"

    Public Function GetInfo(itemId As Integer) As DrataVia.WFWorkflow.Objects.Atalho
        Return DBContext.GetItem(Of DrataVia.WFWorkflow.Objects.Atalho)(itemId)
    End Function

    ''' <summary>
    ''' Children are the copies whose ParentId equals the given Id. Delete, Update and the scope
    ''' propagation all use this lookup.
    ''' </summary>
    Public Function ListChildren(parentId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.Atalho)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("ParentId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, parentId))
        Return DBContext.ListItems(Of DrataVia.WFWorkflow.Objects.Atalho)(Nothing, filterItem)
    End Function

    ''' <summary>
    ''' DeleteItem runs even when GetInfo finds nothing. Unlinking happens only for output items.
    ''' </summary>
    Public Sub Delete(ItemId As Integer)
        Dim item = Atalho.GetInfo(ItemId)
        If item IsNot Nothing Then
            ' Verifica se é um item de origem... Se for remove o vínculo das cópias
            If item.Direcao = Objects.Constantes.DirecaoLink.OutPut Then
                Dim subItems = Atalho.ListChildren(item.Id)
                If subItems IsNot Nothing AndAlso subItems.Any Then
                    For Each subItem In subItems
                        ' Tira o vinculo...
                        subItem.Nome = "Atalho Origem"
                        subItem.Cor = "#7cdd98"
                        ' Setting ParentId to 0 makes the former copy a top-level item, so
                        ' ListParents returns it from now on.
                        subItem.ParentId = 0
                        ' Update runs FixValues on the copy. With ParentId now 0, the scope step
                        ' finds no origin.
                        Atalho.Update(subItem)
                        ' Tira o vinculo no Node...
                        Dim nodeInfo = Node.GetInfo(subItem.PartId)
                        ' The Id check skips node records that were returned without an identity.
                        If nodeInfo IsNot Nothing AndAlso nodeInfo.Id > 0 Then
                            nodeInfo.Title = subItem.Nome
                            nodeInfo.IsConfigured = False
                            nodeInfo.NodeColor = subItem.Cor
                            Node.Update(nodeInfo)
                        End If
                    Next
                End If
            End If
        End If

        ' For output items, the children are detached before this point, so no child keeps a
        ' ParentId that points to the deleted record.
        DBContext.DeleteItem(Of DrataVia.WFWorkflow.Objects.Atalho)(ItemId.ToString, String.Empty)
    End Sub

    Public Function List(processoId As Integer) As IEnumerable(Of Objects.Atalho)
        Dim sortList = Sort.CreateSortList("Nome", True)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, processoId))
        Return DBContext.ListItems(Of Objects.Atalho)(sortList, filterItem)
    End Function

    ''' <summary>
    ''' Returns only top-level items of the process: items with ParentId 0, which covers origins and
    ''' unlinked copies.
    ''' </summary>
    Public Function ListParents(ProcessoId As Integer) As IEnumerable(Of Objects.Atalho)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessoId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, ProcessoId))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ParentId", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, 0)))

        Dim sortList = Sort.CreateSortList("Nome", True)
        Return DBContext.ListItems(Of Objects.Atalho)(sortList, filterItem)
    End Function

    ''' <summary>
    ''' FixValues updates the node before AddItem, so the node is changed even if the insert fails.
    ''' The returned Id is read from ItemInfo after AddItem.
    ''' </summary>
    Public Function Create(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Atalho) As Integer
        FixValues(ItemInfo)

        DBContext.AddItem(Of DrataVia.WFWorkflow.Objects.Atalho)(ItemInfo)
        Return ItemInfo.Id
    End Function

    Public Sub Update(ByRef ItemInfo As DrataVia.WFWorkflow.Objects.Atalho)
        FixValues(ItemInfo)

        DBContext.UpdateItem(Of DrataVia.WFWorkflow.Objects.Atalho)(ItemInfo)

        ' Each child's Update runs FixValues again, so the child's node title follows the new
        ' name. The recursion goes deeper only if a child is itself an output item.
        If ItemInfo.Direcao = DrataVia.WFWorkflow.Objects.Constantes.DirecaoLink.OutPut Then
            Dim copias = ListChildren(ItemInfo.Id)
            If copias IsNot Nothing Then
                For Each subItem In copias
                    ' Obriga na cópia a atualizar o mesmo nome e cor
                    subItem.Nome = ItemInfo.Nome
                    subItem.Cor = ItemInfo.Cor
                    Update(subItem)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes item in place and saves the node before the shortcut itself is stored.
    ''' </summary>
    Private Sub FixValues(item As DrataVia.WFWorkflow.Objects.Atalho)
        If item Is Nothing Then Return

        ' Update Color if null
        If String.IsNullOrWhiteSpace(item.Cor) Then item.Cor = DEFAULT_COLOR

        ' If has a part, update it´s values
        Dim part = Node.GetInfo(item.PartId)
        If part IsNot Nothing Then
            part.Title = item.Nome

            ' Scope must be settled before Node.Update below so that a scope copied into part is
            ' saved with it.
            UpdateScopes(item, part)

            ' Da o update também no node
            Node.Update(part)
        End If

        ' Testa se tem NodeIdentifier
        If item.PartId > 0 AndAlso String.IsNullOrWhiteSpace(item.NodeIdentifier) Then
            ' An existing NodeIdentifier is never overwritten. It is filled only when the node has
            ' an identifier.
            If part IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(part.Identifier) Then
                item.NodeIdentifier = part.Identifier
            End If
        End If
    End Sub

    ' update destination node
    Private Sub UpdateScopes(item As DrataVia.WFWorkflow.Objects.Atalho, nodeItem As DrataVia.WFWorkflow.Objects.Node)
        ' if item is a Input
        If item.Direcao = DrataVia.WFWorkflow.Objects.Constantes.DirecaoLink.Input Then
            ' The origin is the shortcut that this input copy points to through ParentId.
            Dim origin = Atalho.GetInfo(item.ParentId)
            If origin IsNot Nothing Then
                Dim nodeOrigin = Node.GetInfo(origin.PartId)
                If nodeOrigin IsNot Nothing Then
                    ' If the input node has no scope, it takes the origin's scope, and the caller
                    ' saves it. If only the origin lacks a scope, the overload copies the input's
                    ' scope back. For example, input scope "A" with an empty origin scope gives
                    ' the origin node and its other empty-scoped children "A".
                    If nodeItem.Scope <> nodeOrigin.Scope Then
                        ' se o scope é diferente e se o node destino não tiver scope,
                        ' o scope toma o valor do scope de origem
                        If String.IsNullOrWhiteSpace(nodeItem.Scope) Then
                            nodeItem.Scope = nodeOrigin.Scope
                        ElseIf String.IsNullOrWhiteSpace(nodeOrigin.Scope) Then
                            UpdateScopes(origin, nodeOrigin, nodeItem)
                        End If
                    ElseIf nodeOrigin.Dependencies?.Any Then
                        ' se o has dependencies
                        Node.Update(nodeOrigin)
                    End If
                Else
                    ' se não tem node de origin
                    If nodeOrigin?.Dependencies IsNot Nothing AndAlso Not nodeOrigin.Dependencies.Any Then
                        Node.Update(nodeOrigin)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless nodeDest's scope is empty and nodeOrigin's is not, so scopes that are
    ''' already set are never overwritten.
    ''' </summary>
    Private Sub UpdateScopes(destination As DrataVia.WFWorkflow.Objects.Atalho, nodeDest As DrataVia.WFWorkflow.Objects.Node, nodeOrigin As DrataVia.WFWorkflow.Objects.Node)
        If String.IsNullOrWhiteSpace(nodeDest.Scope) AndAlso Not String.IsNullOrWhiteSpace(nodeOrigin.Scope) Then
            ' atualiza o scope do destino
            nodeDest.Scope = nodeOrigin.Scope
            Node.Update(nodeDest)

            ' Verifica se tem algum sibling e atualiza o scope...
            Dim items = ListChildren(destination.Id)
            If items?.Any Then
                For Each item In items
                    ' tem que ser um sibiling e ter Scope vazio
                    If nodeOrigin.ActivityId <> item.Id Then
                        Dim nodeInfo = Node.GetInfo(item.PartId)
                        If nodeInfo IsNot Nothing AndAlso String.IsNullOrWhiteSpace(nodeInfo.Scope) Then
                            nodeInfo.Scope = nodeOrigin.Scope
                            Node.Update(nodeInfo)
                        End If
                    End If
                Next
            End If

        End If

    End Sub

End Module
