' Checks a workflow process for inconsistent node links and events, reports what should be deleted
' or relinked, and can apply those deletions while saving XML copies of the affected records.
' VerifyProcess drives the check. It drops duplicate links and sets aside links that leave nodes
' checked against process steps, along with links whose event still exists. It then tries to match
' each remaining link to an unreferenced event by the types and activities of its end nodes, and
' reports each event left unmatched. Results are VerifyResult rows whose Type and Action strings
' come from the module constants, sorted, with a SUMMARY row appended last. FixProcesses reruns
' the check, deletes the flagged events and links, and writes each record plus the summary under a
' per-process FIX folder.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.Management

Public Module ProcessVerify
    ''' <summary>
    ''' Each constant is both a VerifyResult Type or Action value and a folder name in the paths
    ''' BuildXMLPath builds, so renaming one changes both the report and where FixProcesses writes
    ''' files.
    ''' </summary>
    Private Const DELETE = "DELETE"
    Private Const UPDATE = "UPDATE"
    Private Const [EVENT] = "EVENT"
    Private Const NODELINK = "NODELINK"

    ''' <summary>
    ''' Each pass narrows the link list: RemoveDuplicated and VerifyEvents replace processLinks
    ''' ByRef, so CheckLinks sees only non-step links whose stored event is missing. The order
    ''' matters because eventLinks is taken after deduplication but before VerifyEvents filters.
    ''' </summary>
    Public Function VerifyProcess(ByVal processId As Int32) As List(Of VerifyResult)
        Dim processResult As New List(Of VerifyResult)

        'Initializing events
        Dim processLinks As IEnumerable(Of NodeLinkProcess) = Domain.NodeLink.List(processId)
        RemoveDuplicated(processLinks, processResult)
        ' Taken before VerifyEvents narrows the list, so an event referenced by any link surviving
        ' deduplication, valid or not, stays out of the unlinked-event search below; EventId 0 is
        ' excluded.
        Dim eventLinks() As Int32 = processLinks.Where(Function(l) l.EventId <> 0).Select(Function(l) l.EventId).Distinct.ToArray

        Dim processNodes As IEnumerable(Of Objects.Node) = Node.List(processId)

        ' Ports must be loaded on the nodes before VerifyEvents and CheckLinks, since ContainPort
        ' reads them to find which node owns a port.
        For Each current In processNodes
            current.Ports = Node.ListNodePorts(current.Id)
        Next

        'Events needed to be processed
        Dim processEvents As IEnumerable(Of Objects.Evento) = Evento.List(processId, 0, 0, 0, 0)

        VerifyEvents(processLinks, processResult, processNodes, processEvents)

        'Events not linked (Delete)
        processEvents = processEvents.Where(Function(e) Not eventLinks.Contains(e.Id)).Select(Function(e) e)
        CheckLinks(processLinks, processEvents, processResult, processNodes)

        For Each item In processEvents
            ' Each unmatched event becomes an EVENT DELETE row named by its origin type and origin
            ' id.
            processResult.Add(New VerifyResult With {.Id = item.Id, .Name = String.Format("LORVAVEX EVENT-> TIPO:{0} / ID:{1}", item.OrigemTipo, item.OrigemId), .Type = [EVENT], .Action = DELETE, .Description = String.Format("EVENT WITHOUT LINK {0}!", item.PartId)})
        Next

        ' Sorting by Type then Action puts EVENT rows before NODELINK rows and DELETE before
        ' UPDATE within each; the SUMMARY row is added after sorting so it is always last, which
        ' FixProcesses relies on through statistics.Last.
        processResult = (From r In processResult Select r Order By r.Type, r.Action).ToList
        ' The update count takes every NODELINK row whose Action is not DELETE, so any action text
        ' other than DELETE is counted there.
        Dim nodeLinksDeleted As Int32 = (From r In processResult Where r.Type = NODELINK AndAlso r.Action = DELETE).Count
        Dim nodeLinksUpdated As Int32 = (From r In processResult Where r.Type = NODELINK AndAlso r.Action <> DELETE).Count
        Dim eventsDeleted As Int32 = (From r In processResult Where r.Type = [EVENT] AndAlso r.Action = DELETE).Count

        processResult.Add(New VerifyResult With {.Id = 0, .Name = "SUMMARY", .Type = "SUMMARY", .Action = "NONE", .Description = String.Format("LINKS TO DELETE:{0} / LINKS TO UPDATE:{1} / EVENTS TO DELETE:{2}", nodeLinksDeleted, nodeLinksUpdated, eventsDeleted)})
        Return processResult
    End Function

    ''' <summary>
    ''' Runs VerifyProcess again instead of taking an earlier report, so the fixes follow the
    ''' current state of the store. Rows are split by Type into id-keyed maps; the SUMMARY row
    ''' matches neither case and is used only for the summary file.
    ''' </summary>
    Public Function FixProcesses(processId As Int32) As List(Of VerifyResult)
        Dim statistics As List(Of VerifyResult) = VerifyProcess(processId)
        Dim eventsNeedsFix As New Dictionary(Of String, String)
        Dim linksNeedsFix As New Dictionary(Of String, String)
        Dim sw As StreamWriter = Nothing

        'Classify items that needs fix
        If Not IsNothing(statistics) Then
            For Each r In statistics
                Select Case r.Type
                    Case [EVENT]
                        ' Dictionary.Add throws if an Id repeats under one Type; in the rows
                        ' VerifyProcess builds, each link reaches at most one check that adds a
                        ' NODELINK row for it.
                        eventsNeedsFix.Add(r.Id.ToString, r.Action)
                    Case NODELINK
                        linksNeedsFix.Add(r.Id.ToString, r.Action)
                End Select
            Next
        End If

        'Delete events
        If Not IsNothing(eventsNeedsFix) Then
            For Each item In eventsNeedsFix
                ' The record is read before DeleteEvent runs, so the XML written afterwards is a
                ' copy of the event as it was before deletion.
                Dim info As Objects.Evento = Evento.GetInfo(CType(item.Key, Int32))
                Dim X As New XmlSerializer(GetType(Evento))
                Dim destiny As String = String.Empty
                ' Only DELETE yields a path; any other action leaves destiny empty and nothing is
                ' written.
                If item.Value.Equals(DELETE) Then
                    destiny = DeleteEvent(processId, CType(item.Key, Int32))
                End If
                If Not destiny.Equals(String.Empty) Then
                    SerializeObj(sw, X, destiny, info)
                End If
            Next
        End If

        'Remove links (delete/update)
        If Not IsNothing(linksNeedsFix) Then
            For Each item In linksNeedsFix
                ' The stored link is read before any delete so it can still be serialized
                ' afterwards.
                Dim info As Objects.NodeLink = Domain.NodeLink.GetInfo(CType(item.Key, Int32))
                Dim X As New XmlSerializer(GetType(Objects.NodeLink))
                Dim destiny As String = String.Empty
                If item.Value.Equals(DELETE) Then
                    destiny = DeleteNodeLink(processId, CType(item.Key, Int32))
                End If
                ' An UPDATE row writes the link as currently stored into the UPDATE folder; no
                ' store method is called for it here.
                If item.Value.Equals(UPDATE) Then
                    destiny = BuildXMLPath(processId, NODELINK, UPDATE, item.Key)
                End If
                If Not destiny.Equals(String.Empty) Then
                    SerializeObj(sw, X, destiny, info)
                End If
            Next
        End If

        If Not IsNothing(statistics) Then
            Dim X As New XmlSerializer(GetType(VerifyResult))
            ' The summary row goes to summary.xml under the process folder, because the
            ' two-argument overload passes empty object and action segments.
            SerializeObj(sw, X, BuildXMLPath(processId, "summary"), statistics.Last)
        End If

        If Not IsNothing(sw) Then
            sw.Dispose()
        End If

        Return statistics
    End Function

    ''' <summary>
    ''' Deletes the event in the store first, then returns the path where the caller writes its XML
    ''' copy.
    ''' </summary>
    Private Function DeleteEvent(processId As Int32, eventId As Int32) As String
        Evento.Delete(eventId)
        Return BuildXMLPath(processId, [EVENT], DELETE, eventId.ToString)
    End Function

    Private Function DeleteNodeLink(processId As Int32, id As Int32) As String
        Domain.NodeLink.Delete(id)
        Return BuildXMLPath(processId, NODELINK, DELETE, id.ToString)
    End Function

    ''' <summary>
    ''' Example: processId 42 and fileName "summary" give root\Webservices\FIX\42 followed by the
    ''' empty middle segments' separators and then summary.xml.
    ''' </summary>
    Private Function BuildXMLPath(processId As Int32, fileName As String) As String
        Return BuildXMLPath(processId, String.Empty, String.Empty, fileName)
    End Function

    ''' <summary>
    ''' Example: processId 42, obj NODELINK, action DELETE and id "7" give the folder
    ''' root\Webservices\FIX\42\NODELINK\DELETE\, created here if missing so the later StreamWriter
    ''' can open a file in it, and the file 7.xml inside it.
    ''' </summary>
    Private Function BuildXMLPath(processId As Int32, obj As String, action As String, id As String) As String
        Dim targetFileName As String = String.Empty
        Dim itemType As String = String.Format("\{0}\{1}\", obj, action)

        targetFileName = Settings.AppSettings.Paths.RootContentPhysical + "\Webservices\FIX\" + processId.ToString + itemType
        If Not Directory.Exists(targetFileName) Then
            Directory.CreateDirectory(targetFileName)
        End If
        targetFileName += "\" + id + ".xml"

        Return targetFileName
    End Function

    ''' <summary>
    ''' Each call opens, writes and closes its own writer; StreamWriter(path) overwrites an existing
    ''' file, so a second fix for the same id replaces the earlier copy. The sw parameter is ByVal,
    ''' so the caller's variable is not changed.
    ''' </summary>
    Private Sub SerializeObj(sw As StreamWriter, xmlSe As XmlSerializer, path As String, obj As Object)
        sw = New StreamWriter(path)
        xmlSe.Serialize(sw, obj)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Keeps the first link for each pair of origin and destination ports, in enumeration order,
    ''' and reports every later one for deletion. Example: links 5 (ports 1 to 2), 6 (1 to 2) and 8
    ''' (1 to 3) leave 5 and 8, and 6 is reported. processLinks is replaced ByRef by the kept list.
    ''' </summary>
    Private Sub RemoveDuplicated(ByRef processLinks As IEnumerable(Of NodeLinkProcess), ByRef result As List(Of VerifyResult))
        Dim validLinks As New List(Of NodeLinkProcess)
        For Each l In processLinks
            Dim duplicateds = (From L1 In validLinks Where L1.OriginPortId = l.OriginPortId And L1.DestinationPortId = l.DestinationPortId Select L1)
            If duplicateds.FirstOrDefault Is Nothing Then
                validLinks.Add(l)
            Else
                result.Add(New VerifyResult With {.Id = l.Id, .Name = If(String.IsNullOrWhiteSpace(l.Title), "NO TITLE", l.Title), .Type = NODELINK, .Action = DELETE, .Description = "DUPLICATED LINK (SAME ORIGIN AND DESTINATION)!"})
            End If
        Next
        processLinks = validLinks
    End Sub

    ''' <summary>
    ''' Decides which links still need event matching. Links whose source node has the module GUID
    ''' tested below are checked against process steps and decisions and never passed on; other
    ''' links pass on only when their EventId matches no process event. When processLinks is Nothing
    ''' or empty it is left unchanged.
    ''' </summary>
    Private Sub VerifyEvents(ByRef processLinks As IEnumerable(Of NodeLinkProcess), ByRef result As List(Of VerifyResult), processNodes As IEnumerable(Of Objects.Node), processEvents As IEnumerable(Of Objects.Evento))
        If Not processLinks Is Nothing AndAlso processLinks.Any Then
            Dim validLinks As New List(Of NodeLinkProcess)
            ' Steps and decisions are loaded once, using the process id of the first link, and
            ' then searched in memory for each link.
            Dim processSteps As IEnumerable(Of Objects.EtapaProcesso) = EtapaProcesso.List(processLinks(0).ProcessId, Nothing)
            Dim processDecisions As IEnumerable(Of Objects.Decisao) = Decisao.ListAll(processLinks(0).ProcessId)

            For Each processLink In processLinks
                ' A port id found on no node gives Nothing; a missing source sends the link to the
                ' event check below instead of the step check.
                Dim nodeSource As Objects.Node = processNodes.Where(Function(n) ContainPort(n, processLink.OriginPortId)).Select(Function(n) n).FirstOrDefault
                Dim nodeTarget As Objects.Node = processNodes.Where(Function(n) ContainPort(n, processLink.DestinationPortId)).Select(Function(n) n).FirstOrDefault

                If Not nodeSource Is Nothing AndAlso nodeSource.ModuleGuid.Equals("CA4F303D-F89E-4B92-9D4B-D8071358C57F", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim originActivity As Objects.EtapaProcesso = processSteps.Where(Function(s) s.Id = nodeSource.ActivityId).Select(Function(s) s).FirstOrDefault
                    If originActivity Is Nothing Then
                        result.Add(New VerifyResult With {.Id = processLink.Id, .Name = String.Format("ORIGIN STEP {0}", nodeSource.ActivityId), .Type = NODELINK, .Action = DELETE, .Description = "STEP NOT FOUND!"})
                    Else
                        If nodeTarget Is Nothing Then
                            result.Add(New VerifyResult With {.Id = processLink.Id, .Name = String.Format("STEP {0}[{1}] -> DESTINATIO PORT ID {2}", originActivity.Nome, originActivity.Id, processLink.DestinationPortId), .Type = NODELINK, .Action = DELETE, .Description = "LINK NOT FOUND!"})
                        Else
                            ' A step link is valid only when its target is a node with this module
                            ' GUID whose ActivityId names an existing decision; a valid link adds
                            ' no row and is still left out of validLinks.
                            If nodeTarget.ModuleGuid.Equals("BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3", StringComparison.InvariantCultureIgnoreCase) Then
                                Dim decision As Objects.Decisao = processDecisions.Where(Function(d) d.Id = nodeTarget.ActivityId).Select(Function(d) d).FirstOrDefault
                                If decision Is Nothing Then
                                    result.Add(New VerifyResult With {.Id = processLink.Id, .Name = String.Format("STEP {0}[{1}] -> DECISION {2}", originActivity.Nome, originActivity.Id, nodeTarget.ActivityId), .Type = NODELINK, .Action = DELETE, .Description = "DECISION NOT FOUND!"})
                                End If
                            Else
                                result.Add(New VerifyResult With {.Id = processLink.Id, .Name = String.Format("STEP {0}[{1}] -> MODULE {2}", originActivity.Nome, originActivity.Id, nodeTarget.ModuleGuid), .Type = NODELINK, .Action = DELETE, .Description = "Step not connected to decision!"})
                            End If
                        End If
                    End If
                Else
                    ' Links whose stored event exists are dropped here as correct; those with a
                    ' missing event, including EventId 0 unless some event has Id 0, stay for
                    ' CheckLinks.
                    If Not CheckLinkEvent(processLink, processEvents) Then
                        validLinks.Add(processLink)
                    End If
                End If
            Next
            processLinks = validLinks
        End If
    End Sub

    ''' <summary>
    ''' Requires nodeInfo.Ports to be loaded; VerifyProcess fills it before any lookup.
    ''' </summary>
    Private Function ContainPort(nodeInfo As Objects.Node, portId As Int32) As Boolean
        Return nodeInfo.Ports.Where(Function(p) p.Id = portId).Select(Function(p) p).Any
    End Function

    ''' <summary>
    ''' True when any process event has the link's EventId.
    ''' </summary>
    Private Function CheckLinkEvent(processLink As NodeLinkProcess, processEvents As IEnumerable(Of Objects.Evento)) As Boolean
        Return processEvents.Where(Function(p) p.Id = processLink.EventId).Select(Function(p) p).Any
    End Function

    ''' <summary>
    ''' For each remaining link, finds its end nodes, derives event types for both ends with
    ''' GetEventType, and looks among the unlinked events for one whose origin and successor type
    ''' and activity all match. A match gives an UPDATE row and removes that event from the set to
    ''' delete; no match, or a missing end node, gives a DELETE row. processEvents is replaced ByRef
    ''' by the events still unmatched, but only when there are links.
    ''' </summary>
    Private Sub CheckLinks(ByRef processLinks As IEnumerable(Of NodeLinkProcess), ByRef processEvents As IEnumerable(Of Objects.Evento), ByRef result As List(Of VerifyResult), processNodes As IEnumerable(Of Objects.Node))
        If Not processLinks Is Nothing AndAlso processLinks.Any Then
            Dim eventsToDelete As List(Of Objects.Evento) = processEvents.ToList

            For Each processLink In processLinks
                Dim nodeSource As Objects.Node = processNodes.Where(Function(n) ContainPort(n, processLink.OriginPortId)).Select(Function(n) n).FirstOrDefault
                Dim nodeTarget As Objects.Node = processNodes.Where(Function(n) ContainPort(n, processLink.DestinationPortId)).Select(Function(n) n).FirstOrDefault

                If Not nodeSource Is Nothing AndAlso Not nodeTarget Is Nothing Then
                    Dim sourceEventType As ComponenteProcesso = GetEventType(nodeSource, True)
                    Dim targetEventType As ComponenteProcesso = GetEventType(nodeTarget, False)

                    Dim LinkEvent As Objects.Evento = processEvents.Where(Function(e) e.OrigemTipo = sourceEventType AndAlso e.OrigemId = nodeSource.ActivityId AndAlso e.SucessorTipo = targetEventType AndAlso e.SucessorId = nodeTarget.ActivityId).Select(Function(e) e).FirstOrDefault
                    If Not LinkEvent Is Nothing Then
                        ' The new EventId is set only on the in-memory link object; the report row
                        ' carries it in its description.
                        processLink.EventId = LinkEvent.Id
                        eventsToDelete.Remove(LinkEvent)
                        result.Add(New VerifyResult With {.Id = processLink.Id, .Name = If(String.IsNullOrWhiteSpace(processLink.Title), "NO TITLE", processLink.Title), .Type = NODELINK, .Action = UPDATE, .Description = String.Format("EVENTID={0}", LinkEvent.Id)})
                    Else
                        result.Add(New VerifyResult With {.Id = processLink.Id, .Name = If(String.IsNullOrWhiteSpace(processLink.Title), "NO TITLE", processLink.Title), .Type = NODELINK, .Action = DELETE, .Description = String.Format("EVENT NOT FOUND {0}!", processLink.EventId)})
                    End If
                Else
                    result.Add(New VerifyResult With {.Id = processLink.Id, .Name = If(String.IsNullOrWhiteSpace(processLink.Title), "NO TITLE", processLink.Title), .Type = NODELINK, .Action = DELETE, .Description = String.Format("WITHOUT NODEPORT /ORIGIN:{0} /DESTINATION:{1}!", processLink.OriginPortId, processLink.DestinationPortId)})
                End If
            Next
            processEvents = eventsToDelete
        End If
    End Sub

    ''' <summary>
    ''' Maps a module GUID, compared in lower case, to the component type stored on event origin and
    ''' successor fields. An unlisted GUID gives Cenario on the origin side and Etapa on the target
    ''' side. Some GUIDs map differently here than in GetTypeByGuid, so the two must be changed
    ''' separately.
    ''' </summary>
    Private Function GetEventType(nodeInfo As Objects.Node, isOrigin As Boolean) As ComponenteProcesso
        Dim result As ComponenteProcesso
        Dim moduleGuid As String = nodeInfo.ModuleGuid.ToLower
        Select Case moduleGuid
            Case "36d24f1d-15de-47f8-9300-f85057d28737" 'Escalation
                result = ComponenteProcesso.Escalonamento
            Case "bbbc9b8a-85be-4046-af9b-e5feae6912c3" 'Decision
                result = ComponenteProcesso.Decisao
            Case "770201c8-9e53-43dc-815d-fd1488b80075", "37b6bbd5-491b-4bc1-9a8b-e8769a62bfda" 'CPS
                result = ComponenteProcesso.CPS
            Case "ec6b2d08-54bc-40d2-b0f8-97151ef8b3ce" 'Serviço abstrato
                result = ComponenteProcesso.ServicoAbstrato
            Case "f8d5e138-6d74-4e51-968c-e5c596eb3690" 'Start
                result = ComponenteProcesso.Inicio
            Case "47795c45-c5ed-4085-84f7-c455b8e3939d" 'Completion
                result = ComponenteProcesso.Finalizacao
            Case "6ef3ecbc-8ce5-4674-8f56-8b18eed7e8f1" 'Services
                result = ComponenteProcesso.Servico
            Case "3cbda469-9a77-4c8e-ab36-c594ac38cd07" 'Data
                result = ComponenteProcesso.SaidaDados
            Case "1fb51cba-5cef-4264-85b8-8e34107c3d79" 'Event
                result = ComponenteProcesso.Evento
            Case Else
                If isOrigin Then
                    result = ComponenteProcesso.Cenario
                Else
                    result = ComponenteProcesso.Etapa
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Resolves both end nodes from the store by port id and returns them ByRef. Origin is checked
    ''' first, so when both are missing only the origin row is added; True means both were found.
    ''' </summary>
    Private Function CheckNodes(nodeLinkInfo As NodeLinkProcess, ByRef fromNodeInfo As Objects.Node, ByRef toNodeInfo As Objects.Node, ByRef result As List(Of VerifyResult)) As Boolean
        fromNodeInfo = Node.GetByNodePort(nodeLinkInfo.OriginPortId)
        toNodeInfo = Node.GetByNodePort(nodeLinkInfo.DestinationPortId)
        If fromNodeInfo Is Nothing Then
            result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = nodeLinkInfo.Title, .Type = NODELINK, .Action = DELETE, .Description = "Nodelink origin not found!"})
            Return False
        End If

        If toNodeInfo Is Nothing Then
            result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = nodeLinkInfo.Title, .Type = NODELINK, .Action = DELETE, .Description = "Nodelink destination not found!"})
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A link with a nonzero EventId passes without checks. Otherwise its origin must be an Etapa
    ''' node and its target a Decisao node, compared case-insensitively with the ClassIds constants;
    ''' the first failure adds a DELETE row and returns False.
    ''' </summary>
    Private Function CheckStepLinks(nodeLinkInfo As NodeLinkProcess, fromNodeInfo As Objects.Node, toNodeInfo As Objects.Node, ByRef result As List(Of VerifyResult)) As Boolean
        If nodeLinkInfo.EventId <> 0 Then
            Return True
        End If

        If fromNodeInfo.ModuleGuid.ToLower <> Constantes.ClassIds.Etapa.ToLower Then
            result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = nodeLinkInfo.Title, .Type = NODELINK, .Action = DELETE, .Description = "From link is not a step definition!"})
            Return False
        End If

        If toNodeInfo.ModuleGuid.ToLower <> Constantes.ClassIds.Decisao.ToLower Then
            result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = nodeLinkInfo.Title, .Type = NODELINK, .Action = DELETE, .Description = "To link is not a decision definition!"})
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reports every other link with the same port pair, excluding the given link by Id. Example:
    ''' for three links with identical ports, one call adds two rows; calling it for each of them
    ''' adds six, each link appearing twice.
    ''' </summary>
    Private Sub CheckDuplicated(nodeLinkInfo As NodeLinkProcess, nodeLinks As IEnumerable(Of NodeLinkProcess), ByRef result As List(Of VerifyResult))
        If (From l In nodeLinks Where l.OriginPortId = nodeLinkInfo.OriginPortId AndAlso l.DestinationPortId = nodeLinkInfo.DestinationPortId AndAlso Not l.Id = nodeLinkInfo.Id).Any Then
            For Each l In (From l2 In nodeLinks Where l2.OriginPortId = nodeLinkInfo.OriginPortId AndAlso l2.DestinationPortId = nodeLinkInfo.DestinationPortId AndAlso Not l2.Id = nodeLinkInfo.Id)
                result.Add(New VerifyResult With {.Id = l.Id, .Name = l.Title, .Type = NODELINK, .Action = DELETE, .Description = "This link is duplicated!"})
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when the link's stored event exists. Otherwise a candidate is looked up from the
    ''' end nodes; if none is found a DELETE row is added and 0 is returned.
    ''' </summary>
    Private Function CheckLinkEvent(nodeLinkInfo As NodeLinkProcess, fromNodeInfo As Objects.Node, toNodeInfo As Objects.Node, ByRef result As List(Of VerifyResult)) As Int32
        Dim linkEventInfo As Objects.Evento = Evento.GetInfo(nodeLinkInfo.EventId)
        If Not linkEventInfo Is Nothing Then
            Return -1
        Else
            Dim event1 As Objects.Evento = GetEventFromNodes(nodeLinkInfo, fromNodeInfo, toNodeInfo, result)
            If event1 Is Nothing Then
                result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = If(String.IsNullOrWhiteSpace(nodeLinkInfo.Title), "NO TITLE", nodeLinkInfo.Title), .Type = NODELINK, .Action = DELETE, .Description = "Event definition not found!"})
                Return 0
            End If

            If event1 Is Nothing Then
                event1 = New Objects.Evento With {.Id = 0}
            End If

            If linkEventInfo.Id = 0 AndAlso event1.Id = 0 Then
                Return 0
            ElseIf (linkEventInfo.Id > 0 AndAlso event1.Id = 0) OrElse linkEventInfo.Id = event1.Id Then
                Return -1
            End If

            result.Add(New VerifyResult With {.Id = nodeLinkInfo.Id, .Name = If(String.IsNullOrWhiteSpace(nodeLinkInfo.Title), "NO TITLE", nodeLinkInfo.Title), .Type = NODELINK, .Action = String.Format("EVENTID={0}", event1.Id), .Description = String.Format("UPDATE EVENTID={0}", nodeLinkInfo.EventId)})
            Return event1.Id
        End If
    End Function

    ''' <summary>
    ''' Finds the event connecting two nodes' activities, returning Nothing when either ActivityId
    ''' is 0. An Etapa origin, which includes any unlisted GUID, is searched as Cenario with the
    ''' origin id replaced by one of its output activities.
    ''' </summary>
    Private Function GetEventFromNodes(nodeLinkInfo As NodeLinkProcess, fromNodeInfo As Objects.Node, toNodeInfo As Objects.Node, ByRef result As List(Of VerifyResult)) As Objects.Evento
        If fromNodeInfo.ActivityId = 0 OrElse toNodeInfo.ActivityId = 0 Then
            Return Nothing
        End If
        Dim processId As Int32 = nodeLinkInfo.ProcessId
        Dim originId As Int32 = fromNodeInfo.ActivityId
        Dim sourceTypeId As ComponenteProcesso = GetTypeByGuid(fromNodeInfo.ModuleGuid)

        If sourceTypeId = ComponenteProcesso.Etapa Then 'Has price of origin activity
            sourceTypeId = ComponenteProcesso.Cenario
            Dim originActivities As IEnumerable(Of Objects.AtividadeSaida) = AtividadeSaida.List(originId)
            ' With no output activities there is nothing to match; with exactly one, it is used
            ' without looking at the port.
            If Not originActivities.Any Then
                Return Nothing
            End If
            If originActivities.Count = 1 Then
                originId = originActivities(0).Id
            Else
                ' With several outputs the origin port chooses one, by its OutputActivityId or by
                ' a case-insensitive match of the activity's Valor to the port Title, taking the
                ' first match.
                Dim sourcePort As NodePort = Node.ListNodePorts(fromNodeInfo.Id).Where(Function(p) p.Id = nodeLinkInfo.OriginPortId).Select(Function(p) p).FirstOrDefault

                'No origin activities
                If Not originActivities.Where(Function(a) a.Id = sourcePort.OutputActivityId OrElse a.Valor.ToLower = sourcePort.Title.ToLower).Any Then
                    Return Nothing
                End If

                'first output activitieis
                originId = originActivities.Where(Function(a) a.Id = sourcePort.OutputActivityId OrElse a.Valor.ToLower = sourcePort.Title.ToLower).Select(Function(a) a).FirstOrDefault.Id
            End If
        End If

        'Get events fromNode - toNode
        Dim j As IEnumerable(Of Objects.Evento) = Evento.List(processId, originId, sourceTypeId, toNodeInfo.ActivityId, GetTypeByGuid(toNodeInfo.ModuleGuid))
        ' Extra matches are reported as duplicates only when result already holds rows; with an
        ' empty result the first event is returned and the others go unreported. Example: three
        ' matches and a non-empty result add rows for the second and third and return the first.
        If Not j.Any Then
            Return Nothing
        ElseIf result.Count = 0 Then 'Get fist event in the list
            Return j(0)
        Else
            For i = 1 To j.Count - 1
                result.Add(New VerifyResult With {.Id = j(i).Id, .Name = String.Format("PartId={0}", j(i).PartId), .Type = [EVENT], .Action = DELETE, .Description = "Duplicated Event!"})
            Next
            Return j(0)
        End If
    End Function

    ''' <summary>
    ''' Maps a module GUID, compared in upper case, to a component type for event lookups; any
    ''' unlisted GUID yields Etapa, which GetEventFromNodes treats as an origin needing an output
    ''' activity.
    ''' </summary>
    Private Function GetTypeByGuid(moduleGuid As String) As ComponenteProcesso
        Dim result As ComponenteProcesso
        Select Case moduleGuid.ToUpper
            Case "770201C8-9E53-43DC-815D-FD1488B80075", "37B6BBD5-491B-4BC1-9A8B-E8769A62BFDA" 'CPS
                result = ComponenteProcesso.CPS
            Case "44BE0CE3-FBB1-4744-8AD4-279B0A0A68B2" 'Ações
                result = ComponenteProcesso.Digitacao
            Case "EC6B2D08-54BC-40D2-B0F8-97151EF8B3CE" 'Serviço abstrato
                result = ComponenteProcesso.ServicoAbstrato
            Case "BBBC9B8A-85BE-4046-AF9B-E5FEAE6912C3" 'Decision
                result = ComponenteProcesso.Decisao
            Case "F8D5E138-6D74-4E51-968C-E5C596EB3690" 'Evento final
                result = ComponenteProcesso.Inicio
            Case "9F766967-CA15-42D6-8A42-6BE0C89B301F" 'Finalização
                result = ComponenteProcesso.SubProcesso
            Case "36D24F1D-15DE-47F8-9300-F85057D28737" 'Escalonamento
                result = ComponenteProcesso.EscalonamentoEtapa
            Case "EA6FDB27-E80F-47B0-BE22-C9D8036D8764" 'Mensagem
                result = ComponenteProcesso.Mensagem
            Case "47795C45-C5ED-4085-84F7-C455B8E3939D" 'Cronometro
                result = ComponenteProcesso.Finalizacao
            Case "6EF3ECBC-8CE5-4674-8F56-8B18EED7E8F1"
                result = ComponenteProcesso.Servico
            Case "3CBDA469-9A77-4C8E-AB36-C594AC38CD07"
                result = ComponenteProcesso.SaidaDados
            Case "1FB51CBA-5CEF-4264-85B8-8E34107C3D79" 'evento
                result = ComponenteProcesso.Evento
            Case Else
                result = ComponenteProcesso.Etapa
        End Select
        Return result
    End Function
End Module
