' Copies a flow design's nodes, their ports and the links between those ports into the target
' process, driven by the import's execution list, and records each source id against the id it
' ends up with. ImportFlowDesign handles nodes first. While doing so it collects every link
' carried by their ports, then applies link deletes, then link inserts and updates. Those later
' steps rely on the NodePort mappings made in the node pass. UpdateNodeLinkEvents reads the
' NodeLink mappings made here plus EventObserver mappings, so it has to run after both exist.
Imports System.Runtime.CompilerServices
Imports DrataVia.DataMapper
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Execucao.Export.DiagramEditor
Imports DrataVia.WFWorkflow.Objects.Abstractions

Partial Public Module Import

#Region "Public Functions"

#Region "Flow design"
    Private Sub ImportFlowDesign(ByRef importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)

        ' Node and link entries are split up front so that every node, and so every port mapping,
        ' is processed before any link is touched.
        Dim nodeExecutionInfo() As ImportExecution = GetArray((From d As ImportExecution In importDefs.ExecutionData
                                                                Where d.Type = ImportComponent.Node).Select(Function(d) d))
        Dim nodeLinkExecutionInfo() As ImportExecution = GetArray((From d As ImportExecution In importDefs.ExecutionData
                                                              Where d.Type = ImportComponent.NodeLink).Select(Function(d) d))
        Dim portInfo As NodePort = Nothing
        Dim nodePorts As List(Of NodePort) = Nothing
        Dim linkList As New List(Of Objects.NodeLink)
        Dim msgToLog As String
        Dim executionText As String = String.Empty

        Dim currentNodeId As Integer

        If nodeExecutionInfo IsNot Nothing AndAlso nodeExecutionInfo.Any Then

            For Each executionItem In nodeExecutionInfo

                executionText = (String.Format("NODE: {0} [{1}] / {2}", executionItem.Name, executionItem.Id, executionItem.Operation))
                Try


                    Dim nodeInfo As Objects.Node = (From n As Objects.Node In importDefs.ImportedInfo.ImpNodes
                                            Where n.Id = executionItem.Id).Select(Function(n) n).FirstOrDefault

                    ' A delete targets the stored node by the execution id and skips the mapping
                    ' and port handling below.
                    If executionItem.Operation = OperationType.Delete Then
                        DBContext.DeleteItem(Of Objects.Node)(Node.GetInfo(executionItem.Id))
                        Continue For
                    End If

                    ' Only the first node with this module GUID is imported, and it sets
                    ' ImportedStartStepId from its source ActivityId. Any later node with the same
                    ' GUID, or every such node if the id was already nonzero, is skipped with no
                    ' mapping and no ports.
                    If nodeInfo.ModuleGuid.Equals("36d24f1d-15de-47f8-9300-f85057d28737", StringComparison.InvariantCultureIgnoreCase) Then
                        If importDefs.ImportedStartStepId <> 0 Then
                            Continue For
                        End If
                        importDefs.ImportedStartStepId = nodeInfo.ActivityId
                    End If

                    nodeInfo = CloneObject(nodeInfo)
                    ' The source id is kept before Id is overwritten, because it is the key of the
                    ' mapping recorded below.
                    currentNodeId = nodeInfo.Id

                    nodeInfo.ProcessId = importDefs.ProcessId

                    If executionItem.Operation = OperationType.Insert Then
                        ' Zeroing the id makes AddItem insert a new row. The mapping and
                        ' UpdateActivityId then read nodeInfo.Id after the add. For example,
                        ' source node 12 inserted as 57 is mapped 12→57. An operation that is
                        ' neither insert nor update writes nothing and maps 12→12.
                        nodeInfo.Id = 0
                        DBContext.AddItem(Of Objects.Node)(nodeInfo)
                        UpdateActivityId(nodeInfo)
                    ElseIf executionItem.Operation = OperationType.Update Then
                        nodeInfo.Id = executionItem.MappedId
                        DBContext.UpdateItem(Of Objects.Node)(nodeInfo)
                    End If

                    mappingInfo.AddMappedValue(TipoMapeamento.Node, currentNodeId, nodeInfo.Id)

                    nodePorts = Nothing
                    ' Only updates load the stored ports. After an insert nodePorts stays Nothing,
                    ' so every imported port is added as new.
                    If executionItem.Operation = OperationType.Update Then

                        Dim currentNodeInfo = Node.GetInfo(nodeInfo.Id)
                        If currentNodeInfo IsNot Nothing AndAlso currentNodeInfo.Ports?.Any Then
                            nodePorts = currentNodeInfo.Ports.ToList
                        End If

                    End If

                    If nodeInfo.Ports?.Any Then

                        For Each port In nodeInfo.Ports

                            ' currentNodeId is reused here to hold the source port id for the
                            ' NodePort mapping.
                            currentNodeId = port.Id
                            port.NodeId = nodeInfo.Id

                            If port.Links?.Any Then
                                ' Links are gathered with their source port ids and across all
                                ' nodes. The link pass later finds them by id in this list and
                                ' remaps their ports.
                                linkList.AddRange(port.Links)
                            End If

                            portInfo = Nothing
                            If nodePorts?.Any Then

                                Dim moduleInfo = (From p As NodePort In nodePorts
                                                  Where p.Id = port.Id).Select(Function(ep) ep).FirstOrDefault

                                portInfo = moduleInfo

                            End If

                            ' Imported ports are matched to stored ports by id. Matches are
                            ' updated and removed from nodePorts, so whatever remains is deleted
                            ' after the loop. For example, stored ports 3, 4 and 5 with imported
                            ' ports 3 and 9 gives: 3 updated, 9 inserted, 4 and 5 bulk deleted.
                            If portInfo Is Nothing Then
                                port.Id = 0
                                DBContext.AddItem(Of NodePort)(port)
                            Else
                                port.Id = portInfo.Id
                                nodePorts.Remove(portInfo)
                                DBContext.UpdateItem(Of NodePort)(port)
                            End If

                            mappingInfo.AddMappedValue(TipoMapeamento.NodePort, currentNodeId, port.Id)

                        Next

                    End If

                    If nodePorts?.Any Then
                        DBContext.BulkDelete(Of NodePort)(nodePorts)
                    End If

                Catch ex As Exception
                    ' A failure is logged and reported in the result, and the loop moves on to the
                    ' next node.
                    msgToLog = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", executionText, ControlChars.CrLf, ex)
                    Events.Raise(EventTypes.Error, "Process Import", msgToLog, CommonEventCodes.ErrorInfoUnavailable)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format("{0} / {1}", MngGlossary.GetText("impnodeerr"), executionText))

                End Try

            Next

        End If

        If nodeLinkExecutionInfo IsNot Nothing AndAlso nodeLinkExecutionInfo.Any Then

            ' All link deletes run before any link is inserted or updated.
            For Each linkInfo In (From n As ImportExecution In nodeLinkExecutionInfo
                                  Where n.Operation = OperationType.Delete
                                  Select n)
                executionText = (String.Format("NODELINK: {0} [{1}] / {2}", linkInfo.Name, linkInfo.Id, linkInfo.Operation))
                Try
                    NodeLink.Delete(linkInfo.Id)
                Catch ex As Exception
                    msgToLog = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", executionText, ControlChars.CrLf, ex)
                    Events.Raise(EventTypes.Error, "Process Import", msgToLog, CommonEventCodes.ErrorInfoUnavailable)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format("{0} / {1}", MngGlossary.GetText("implinkerr"), executionText))
                End Try

            Next

            For Each executionItem As ImportExecution In (From n As ImportExecution In nodeLinkExecutionInfo
                                                          Where Not n.Operation = OperationType.Delete
                                                          Select n)
                Try

                    executionText = (String.Format("NODELINK: {0} [{1}] / {2}", executionItem.Name, executionItem.Id, executionItem.Operation))

                    ' Only links carried by ports of nodes handled above can be found here.
                    Dim linkInfo = (From nl As Objects.NodeLink In linkList
                                    Where nl.Id = executionItem.Id).Select(Function(nl) nl).FirstOrDefault

                    linkInfo = CloneObject(linkInfo)

                    currentNodeId = linkInfo.Id

                    ' Both ends are translated through the NodePort mappings recorded in the node
                    ' pass.
                    linkInfo.OriginPortId = mappingInfo.GetMappedValue(TipoMapeamento.NodePort, linkInfo.OriginPortId)
                    linkInfo.DestinationPortId = mappingInfo.GetMappedValue(TipoMapeamento.NodePort, linkInfo.DestinationPortId)

                    If executionItem.Operation = OperationType.Insert Then
                        linkInfo.Id = 0
                        DBContext.AddItem(Of Objects.NodeLink)(linkInfo)
                    ElseIf executionItem.Operation = OperationType.Update Then
                        linkInfo.Id = executionItem.MappedId
                        DBContext.UpdateItem(Of Objects.NodeLink)(linkInfo)
                    End If

                    ' The mapping is keyed by the source link id, which UpdateNodeLinkEvents later
                    ' looks up.
                    mappingInfo.AddMappedValue(TipoMapeamento.NodeLink, currentNodeId, linkInfo.Id)

                Catch ex As Exception
                    Dim msgToLogMapping = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", executionText, ControlChars.CrLf, ex)
                    Events.Raise(EventTypes.Error, "Process Import", msgToLogMapping, CommonEventCodes.ErrorInfoUnavailable)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format("{0} / {1}", MngGlossary.GetText("implinkerr"), executionText))

                End Try

            Next

        End If

        ' The OK message is added whether or not errors were reported above.
        returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impnodes"))

    End Sub

    ''' <summary>
    ''' Called only after a node insert. For the listed module GUIDs, the node's ActivityId becomes
    ''' its own newly assigned Id and the node is saved again. Any other module leaves the node
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateActivityId(nodeInfo As Objects.Node)

        Select Case nodeInfo.ModuleGuid.ToLower

            Case "ea6fdb27-e80f-47b0-be22-c9d8036d8764", _
                 "44be0ce3-fbb1-4744-8ad4-279b0a0a68b2", _
                 "ec6b2d08-54bc-40d2-b0f8-97151ef8b3ce", _
                 "f8d5e138-6d74-4e51-968c-e5c596eb3690", _
                 "1fb51cba-5cef-4264-85b8-8e34107c3d79"
                nodeInfo.ActivityId = nodeInfo.Id
                Node.Update(nodeInfo)

            Case Else
                Exit Sub

        End Select
    End Sub

    Private Sub UpdateNodeActivity(nodeId As Integer, activityId As Integer)

        ' A zero node id is ignored without loading anything.
        If nodeId = 0 Then
            Exit Sub
        End If

        Dim nodeInfo As Objects.Node = DBContext.GetItem(Of Objects.Node)(nodeId)

        nodeInfo.ActivityId = activityId

        Node.Update(nodeInfo)

    End Sub

    ''' <summary>
    ''' For each link that was not deleted, the source link id is translated to the stored link.
    ''' That link's EventId is then replaced by its EventObserver mapping and the link is saved. A
    ''' link that cannot be loaded is skipped.
    ''' </summary>
    Private Sub UpdateNodeLinkEvents(ByVal importDefs As ImportParameters, ByRef mappingInfo As ImportMapping)


        Dim linkExecutionInfo() As ImportExecution = GetArray((From d As ImportExecution In importDefs.ExecutionData
                                               Where d.Type = ImportComponent.NodeLink And Not d.Operation = OperationType.Delete).Select(Function(d) d))

        If linkExecutionInfo IsNot Nothing AndAlso linkExecutionInfo.Any Then

            For Each executionItem In linkExecutionInfo

                Dim linkId As Integer = mappingInfo.GetMappedValue(TipoMapeamento.NodeLink, executionItem.Id)
                Dim linkData As Objects.NodeLink = NodeLink.GetInfo(linkId)

                If linkData IsNot Nothing Then

                    linkData.EventId = mappingInfo.GetMappedValue(TipoMapeamento.EventObserver, linkData.EventId)

                    NodeLink.Update(linkData)

                End If

            Next

        End If

    End Sub


#End Region

#End Region

End Module
