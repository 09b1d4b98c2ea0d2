Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Xml.Linq
Imports GPS
Imports DrataVia.Api
Imports DrataVia.Diagramming
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Attributes
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Services.ApiViewModels
Imports <xmlns:xlink="http://www.w3.org/1999/xlink">

''' <summary>
''' Default GPS View Provider Implementation
''' </summary>
Friend Class DefaultGPSProvider : Inherits GPSViewProvider

    ''' <summary>
    ''' The SVG namespace
    ''' </summary>
    Private Shared Property ns As XNamespace = "http://www.w3.org/2000/svg"

    ''' <summary>
    ''' Gets or sets the xlink namespace.
    ''' </summary>
    ''' <value>
    ''' The xlink namespace.
    ''' </value>
    Private Shared Property xlink As XNamespace = "http://www.w3.org/1999/xlink"

    ''' <summary>
    '''  Checks whether there's no GPS stored for a given process
    ''' </summary>
    ''' <param name="processid">Process identifier</param>
    ''' <returns>Indication of GPS availability</returns>
    Protected Overrides Function CheckAvailability(processid As Integer) As Boolean
        Dim result As Boolean = False
        If processid > 0 Then
            Dim views = Domain.ProcessGPSView.List(processid)
            ' True means no stored view belongs to this provider. A non-positive id returns
            ' False. So does a null view list, because Not applied to a null Boolean? stays
            ' null and If treats that as False.
            If Not views?.Any(Function(v) v.ProviderIdentifier.Equals(Identifier, StringComparison.InvariantCultureIgnoreCase)) Then
                result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gets the unique identifier of the GPS Provider
    ''' </summary>
    Public Overrides ReadOnly Property Identifier As String
        Get
            ' CheckAvailability compares stored views against this value, ignoring case.
            ' Changing it means views already stored for this provider no longer match.
            Return "BE4FC432-8B7D-444B-BD41-6B2DEC60F119"
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the GPS Provider
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return Domain.ProcessGPSView.GetDefaultGPSName
        End Get
    End Property

    ''' <summary>
    ''' Generates a stream with the GPS view to be rendered
    ''' </summary>
    ''' <param name="info">GPS info</param>
    ''' <param name="view">Process GPS view information</param>
    ''' <returns>Binary stream</returns>
    Public Overrides Function Generate(info As GPSInfo, view As Objects.ProcessGPSView) As IO.Stream
        Domain.Processo.GetInfo(view.ProcessId)
        ' A zero item id becomes the negated process id, so ProcessId 42 gives -42. It is
        ' written back into the caller's info, so both the PNG and the SVG path use it.
        info.ItemProcessId = If(info.ItemProcessId = 0, -view.ProcessId, info.ItemProcessId)
        ' PNG output comes straight from the engine and skips the SVG built below.
        If info.RenderMode = GPS.ViewRenderMode.PNG Then
            Dim gpsStream = Domain.Engine.GPS.Generate(info.ItemProcessId, 100, Nothing)
            Return gpsStream
        End If
        Return ToStream(GenerateSVG(info, view))
    End Function

    ''' <summary>
    ''' Generates an SVG document content for the process gps
    ''' </summary>
    ''' <param name="info">GPS Information</param>
    ''' <param name="view">Process GPS view information</param>
    ''' <returns>Document as XDocument</returns>
    Private Function GenerateSVG(info As GPSInfo, view As Objects.ProcessGPSView) As XElement
        ' The class names in this style sheet are the ones the Draw methods write, so renaming
        ' one means changing both sides. GetUserImage clips user pictures to the user-clip
        ' circle.
        Dim svg = <svg xmlns:xlink="http://www.w3.org/1999/xlink" xmlns="http://www.w3.org/2000/svg">
                          <style type="text/css">
                            text {
                                font-family: "Segoe UI",Verdana,Geneva,"DejaVu Sans",sans-serif;
                                color: #444;
                                cursor: default;
                                -webkit-touch-callout: none;
                                -webkit-user-select: none;
                                -moz-user-select: none;
                                -ms-user-select: none;
                                user-select: none;
                                font-size:14px;
                            }

                            .node > text {
                                text-anchor: middle;
                            }

                            .scope-area{
                                stroke:#059;
                            }

                            .sel-bg{
                                fill:transparent; 
                            }
                            .exec .sel-bg, .current .sel-bg{
                                fill:#fff;
                            }

                            .scope-area rect{
                                fill:rgba(0,85,153,.05); 
                                stroke-dasharray:4,4;
                            }

                            .scope-area polygon{
                                fill:rgba(0,85,153,.15); 
                            }

                            .scope-area text{
                                font-weight: 500;
                                text-anchor: start;
                            }

                            .scope-title[data-scopes], .node.selectable{
                                cursor:pointer;
                            }

                            .scope-area.selected rect{
                                stroke-dasharray:none;
                                stroke-width:2;
                            }

                            .node .detail {
                                display: none;
                            }

                            .node.exec:hover .detail, .node.current:hover .detail {
                                display: block;
                            }
                            .node .sel {
                                stroke-width: 2px;
                                display: none;
                            }
                    
                            .detail .user, .node.selected > text{
                                font-weight:600;
                            }
                    
                            .exec .sel, .exec .detail > rect {
                                fill: rgba(59,125,6,.2 );
                                stroke: #3B7D06;
                                display: inherit;
                            }

                            .exec .detail > rect{
                                fill:#CEDEC1;
                            }

                            .node text.count {
                                stroke: #3B7D06;
                                font-weight: 600;
                                text-anchor: start;
                            }

                            .node.current text.count {
                                stroke: #C20E0E;
                            }

                            .current .sel, .current .detail .box {
                                fill: rgba(194,14,14,.25);
                                stroke: #C20E0E;
                                display: inherit;
                            }

                            .current .detail .box{
                                fill: #F0C3C3;
                            }

                            .user-pic circle {
                                fill: none;
                                stroke:#888;
                                stroke-width: 1px;
                            }

                            .lnk, .dep{
                                stroke: #BBB;
                                stroke-width: 2px;
                                fill:none;
                            }
                            .lnk.exec, .dep.exec{
                                stroke: #3B7D06;
                            }

                             .dep{
                                stroke-dasharray:5;
                                display:none;
                             }

                             .dep.scoped.exec, .dep.selected{
                                    display:inherit;
                             }

                             .selected-info{
                                display:none;
                             }

                             .selected .selected-info{
                                display: inherit;
                             }
                        </style>
                          <clipPath id="user-clip">
                              <circle r="17" cx="17" cy="17"></circle>
                          </clipPath>
                      </svg>
        Dim drawing = svg

        'load modules
        Dim modules = Domain.Modulo.List(Nothing, True, Nothing, True, 0, 0)
        ' Holds the ids already written to this drawing. The first element of each kind
        ' carries the id, and later ones become <use> references. Ports, module icons and user
        ' pictures (user-N) share it, so their ids must not collide, and each drawing needs a
        ' new list.
        Dim reusable As New List(Of String)
        Dim nodes = Domain.Node.List(view.ProcessId, True)
        ' Maps each port id to the node that owns it; NodeViewModel.Create fills it.
        Dim ports As Dictionary(Of Integer, NodeViewModel) = New Dictionary(Of Integer, NodeViewModel)
        ' Keyed by link id, so a link reached through both of its ports is stored once.
        Dim links As New Dictionary(Of Integer, NodeLinkViewModel)

        ' One entry per scope code, filled by ProcessScope during MarkProgress.
        Dim items As Dictionary(Of String, ScopeAreaViewModel) = New Dictionary(Of String, ScopeAreaViewModel)
        ' Sorting by Y then X sets the drawing order to top to bottom, left to right. This
        ' decides which node first writes each reusable definition with its id. ToArray runs
        ' Create for every node now, so ports and links are complete before MarkProgress reads
        ' them.
        Dim mapped = (From n In nodes Order By n.Y, n.X Select NodeViewModel.Create(n, links, ports)).ToArray
        ' This must run before drawing, because it sets states, scope areas, and each link's
        ' Origin and Destination, which StartPoint and EndPoint need.
        MarkProgress(info.ItemProcessId, mapped, links, ports, items)

        ' Paint order is scope boxes at the back, then links sorted by State so executed ones
        ' (1) paint over untouched ones (0), then dependencies, then nodes on top. XElement
        ' ignores Nothing content, so a skipped item leaves no element. DrawScope shifts each
        ' scope's stored X and Y, so it must run only once per scope.
        drawing.Add(New XElement(ns + "g", New XAttribute("id", "gps-zoom"),
                                 New XElement(ns + "g", New XAttribute("transform", "translate(0 50)"),
                                              items.Values.Select(Function(s) DrawScope(s, info.ItemProcessId)).ToArray,
                                              (From l In links.Values Order By l.State Select DrawLink(l)).ToArray,
                                              (From n In mapped, d In n.Dependencies Select DrawLink(d)).ToArray,
                                              mapped.Select(Function(n) DrawNode(n, reusable, modules)).ToArray)))

        ' The canvas is at least 600 by 300; beyond that it reaches past the farthest node. A
        ' greatest X of 800 gives width 950, and a greatest Y of 400 gives height 650. Max
        ' throws on an empty node list, so at least one node is required.
        Dim width = Math.Max(600, nodes.Max(Function(n) n.X) + 150)
        Dim height = Math.Max(300, nodes.Max(Function(n) n.Y) + 250)
        drawing.Add(New XAttribute("viewBox", $"0 0 {width} {height}"))
        drawing.Add(New XAttribute("width", width))
        drawing.Add(New XAttribute("height", height))

        Return drawing
    End Function

    ''' <summary>
    ''' Gets the link connection point based on positioning
    ''' </summary>
    ''' <param name="node">Node in focus</param>
    ''' <param name="position">Connection position</param>
    ''' <returns>Connection point if available</returns>
    Private Shared Function GetLinkPoint(node As NodeViewModel, position As LinkConnectionPosition) As Point?
        ' Right gives (X+50, Y+18), the base of the outport triangle. Left gives (X+5, Y+18),
        ' at the inport circle. Top and a null node give Nothing, and GenerateLinkPath then
        ' draws nothing for that link.
        If node IsNot Nothing Then
            If position = LinkConnectionPosition.Right Then
                Return New Point(node.X + 50, node.Y + 18)
            ElseIf position = LinkConnectionPosition.Left Then
                Return New Point(node.X + 5, node.Y + 18)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Establishes scopes information defining the node positions to remontage it later
    ''' </summary>
    ''' <param name="id">Process item identifier</param>
    ''' <param name="node">Node to be analysed</param>
    ''' <param name="scopes">Scope map</param>
    Private Sub ProcessScope(id As Integer, node As NodeViewModel, scopes As IDictionary(Of String, ScopeAreaViewModel))
        ' Blank scopes and the scope "main" get no area. The first node of a scope creates the
        ' area at its own position and loads the run counts once. Every node then widens the
        ' box; X2 and Y2 start at 0 and end at the largest node position.
        If Not String.IsNullOrWhiteSpace(node?.Scope) AndAlso Not node.Scope.Equals("main", StringComparison.InvariantCultureIgnoreCase) Then
            Dim scope As New ScopeAreaViewModel With {.Code = node.Scope, .X = node.X, .Y = node.Y}
            If scopes.ContainsKey(node.Scope) Then
                scope = scopes(node.Scope)
            Else
                scopes.Add(scope.Code, scope)
                Dim executions = Domain.ItemSubProcess.ListScopeExecutionStatus(id, scope.Code)
                If executions IsNot Nothing Then
                    scope.StartCount = executions.Count
                    scope.FinishedCount = executions.Where(Function(s) s.IsFinished)?.Count
                End If
            End If
            node.ScopeArea = scope

            'microterritory demarcation
            scope.X = Math.Min(scope.X, node.X)
            scope.Y = Math.Min(scope.Y, node.Y)
            scope.X2 = Math.Max(scope.X2, node.X)
            scope.Y2 = Math.Max(scope.Y2, node.Y)
        End If
    End Sub

    ''' <summary>
    ''' Mark nodes, links and ports with execution details
    ''' </summary>
    ''' <param name="id">Process item identifier</param>
    ''' <param name="nodes">Node collection</param>
    ''' <param name="links">Link collection</param>
    ''' <param name="ports">Port collection containing each port in the relation with its respective nodes</param>
    ''' <param name="scopes">Execution data related to multiple scope executions</param>
    Private Sub MarkProgress(id As Integer, nodes As IEnumerable(Of NodeViewModel), links As IDictionary(Of Integer, NodeLinkViewModel),
                             ports As IDictionary(Of Integer, NodeViewModel), scopes As IDictionary(Of String, ScopeAreaViewModel))

        'load execution events
        Dim events = If(Domain.Listagens.EventosItem.ListaEventosExecutados(id, HistoryLogLevel.All), New ProcessItemHistory() {})
        ' Null results from either lookup become empty arrays, so the searches below need no
        ' null checks. A process with no history then draws nothing as executed.
        Dim activities = If(Domain.EtapaItem.List(id, -1, False, 0, False), New EtapaItem() {})
        ' Every link's port ids must be present in ports, or the indexer throws. Each link is
        ' added to both of its end nodes, so NodeViewModel.Links holds incoming as well as
        ' outgoing links.
        For Each link In links.Values
            link.Origin = ports(link.OriginId)
            link.Destination = ports(link.DestinationId)
            link.Destination.Links.Add(link)
            link.Origin.Links.Add(link)
            ' Only the first matching event is used. Each executed link adds one to its
            ' origin's count, so ExecutionCount is the number of executed outgoing links: a
            ' node with three of them counts 3. Each later executed link overwrites the
            ' origin's executor and date. The destination keeps the first value it received,
            ' and an ExecutorId of zero counts as unset.
            Dim history = events.FirstOrDefault(Function(h) link.EventIds.Contains(h.EventId))
            If history IsNot Nothing Then
                link.State = ExecutionState.Executed
                link.Origin.ExecutionCount += 1
                link.Origin.State = ExecutionState.Executed
                link.Origin.ExecutionDate = history.DateExecuted
                link.Origin.Executor = history.Executor.Name
                link.Origin.ExecutorId = history.Executor.Id
                link.Destination.State = ExecutionState.Executed
                link.Destination.ExecutionDate = If(link.Destination.ExecutionDate, link.Origin.ExecutionDate)
                link.Destination.Executor = If(link.Destination.Executor, link.Origin.Executor)
                link.Destination.ExecutorId = If(link.Destination.ExecutorId > 0, link.Destination.ExecutorId, link.Origin.ExecutorId)
            End If
        Next

        For Each node In nodes
            Dim act = activities.FirstOrDefault(Function(e) e.EtapaId = node.ActivityId)
            ' An Etapa node with an activity record, or a start node the link pass left
            ' untouched, is shown as Waiting. For an Etapa node this replaces any Executed
            ' state the link pass gave it.
            If (node.ModuleGuid.Equals(ClassIds.Etapa, StringComparison.InvariantCultureIgnoreCase) AndAlso node.ActivityId > 0 AndAlso act IsNot Nothing) OrElse
                (node.State = ExecutionState.None AndAlso node.ModuleGuid.Equals(ClassIds.Inicio, StringComparison.InvariantCultureIgnoreCase)) Then
                ' started is Nothing when there is no activity record (the start-node case),
                ' and If(started, True) then counts it as started. An activity without a start
                ' date skips the executor lookup but is still marked Waiting.
                Dim started = act?.DataInicio.HasValue
                If If(started, True) Then
                    ' A null UsuVinculado makes the comparison Nothing, which If treats as
                    ' False. The executor therefore comes only from an activity that has a
                    ' start date and a linked user above zero whose full name is not blank.
                    If act?.UsuVinculado > 0 AndAlso started.HasValue Then
                        Dim user = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(act.UsuVinculado)
                        If Not String.IsNullOrWhiteSpace(user?.FullName) Then
                            node.Executor = user.FullName
                            node.ExecutorId = user.Id
                            node.ExecutionDate = act.DataInicio.Value
                        End If
                    End If
                End If
                node.State = ExecutionState.Waiting
            End If

            ' An executed decision marks every link it touches, incoming and outgoing, as
            ' executed. Only links whose origin is an Etapa node pass on the decision's count,
            ' executor and date. For outgoing links the origin is the decision itself, so only
            ' the stages feeding into it receive them.
            If node.State = ExecutionState.Executed AndAlso node.ModuleGuid.Equals(ClassIds.Decisao, StringComparison.InvariantCultureIgnoreCase) Then
                For Each link In node.Links
                    link.State = ExecutionState.Executed
                    Dim origin = ports(link.OriginId)
                    If origin?.ModuleGuid.Equals(ClassIds.Etapa, StringComparison.InvariantCultureIgnoreCase) Then
                        ' The count is added, not replaced, so a stage feeding two executed
                        ' decisions gets the sum of both counts.
                        origin.ExecutionCount += node.ExecutionCount
                        origin.Executor = node.Executor
                        origin.ExecutorId = node.ExecutorId
                        origin.ExecutionDate = node.ExecutionDate
                    End If
                Next
            End If
            ProcessScope(id, node, scopes)
            ProcessDependencies(node, nodes)
        Next
    End Sub

    ''' <summary>
    ''' Finds out a node with a given id
    ''' </summary>
    ''' <param name="id">Node identifier</param>
    ''' <param name="nodes">Node collection</param>
    ''' <returns>Found node element</returns>
    Private Function FindNode(id As Integer, nodes As IEnumerable(Of NodeViewModel)) As NodeViewModel
        Return (From n In nodes Where n.Id = id).FirstOrDefault
    End Function

    ''' <summary>
    ''' Process node dependencies recursively
    ''' </summary>
    ''' <param name="node">Node to be analysed</param>
    ''' <param name="nodes">Nodes collection</param>
    Private Sub ProcessDependencies(node As NodeViewModel, nodes As IEnumerable(Of NodeViewModel))
        If node?.Dependencies?.Any = True Then
            For Each dep In node.Dependencies
                ' The constructor sets only one end of each dependency. The other end is found
                ' here by node id and stays Nothing if no node matches, in which case
                ' GenerateLinkPath draws nothing.
                dep.Origin = If(dep.Origin, FindNode(dep.OriginId, nodes))
                dep.Destination = If(dep.Destination, FindNode(dep.DestinationId, nodes))
                If dep.Origin IsNot Nothing Then
                    ' This takes the event ids of links entering the origin node, so the
                    ' dependency path gets the same event-N classes as those links. It relies
                    ' on the link pass in MarkProgress having filled Links. AddEvents drops
                    ' ids that are already present.
                    Dim events = (From l In dep.Origin.Links
                                  Where l.EventIds.Any AndAlso l.Destination Is dep.Origin).SelectMany(Function(l) l.EventIds).Distinct.ToArray
                    dep.AddEvents(events)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws a MultiScopeArea
    ''' </summary>
    ''' <param name="scope">Scope reference</param>
    ''' <param name="itemid">Instance item identifier</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawScope(scope As ScopeAreaViewModel, itemid As Integer) As XElement
        If scope IsNot Nothing Then
            ' The box is padded 20 to the left of and 50 above the first node, never closer
            ' than 5 to the edge. It reaches 90 past the rightmost node and 120 below the
            ' lowest. Nodes from (100, 200) to (300, 260) give a box at (80, 150) of 310 by
            ' 230. This overwrites X and Y, so a second call would shift the box again.
            scope.X = Math.Max(5, scope.X - 20)
            scope.Y = Math.Max(5, scope.Y - 50)
            Dim width = scope.X2 + 90 - scope.X
            Dim height = scope.Y2 + 120 - scope.Y
            ' Counts of 0 and 1 use the singular wording.
            Dim startage = If(scope.StartCount > 1, MngGlossary.GetText("initialized_plural"), MngGlossary.GetText("initialized"))
            Dim finished = If(scope.FinishedCount > 1, MngGlossary.GetText("finished_plural"), MngGlossary.GetText("finished"))
            Dim title = New XElement(ns + "text", New XAttribute("id", $"scope-{scope.Code}"),
                                     New XAttribute("class", "scope-title"),
                                     New XAttribute("x", "5"),
                                     New XAttribute("y", "15"),
                                     $"{scope.StartCount} {startage} / {scope.FinishedCount} {finished}".ToLowerInvariant)

            ' With more than one run, the title carries the API address the page loads run
            ' details from, plus an empty tspan that the .selected rule shows. With exactly
            ' one run, the subtitle is appended instead when set.
            If scope.StartCount > 1 Then
                title.Add(New XElement(ns + "title", MngGlossary.GetText("clickForDetails")),
                          New XAttribute("data-scopes", ZallavanAppLoader.ApiUrl($"lorvavex/items/{itemid}/scope-executions/{scope.Code}")))
                title.Add(New XElement(ns + "tspan", New XAttribute("class", "selected-info")))
            Else
                If scope.StartCount = 1 AndAlso Not String.IsNullOrWhiteSpace(scope.Subtitle) Then
                    title.Add(New XElement(ns + "tspan", $": {scope.Subtitle}"))
                End If

            End If
            Dim area = New XElement(ns + "g", New XAttribute("class", $"scope-area scope-{scope.Code}"),
                                    New XAttribute("transform", $"translate({scope.X} {scope.Y})"),
                                    New XElement(ns + "rect", New XAttribute("width", width), New XAttribute("height", height)),
                                    title)
            Return area
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a link to be connected and done before
    ''' </summary>
    ''' <param name="link">Node link reference</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawLink(link As NodeLinkViewModel) As XElement
        Dim css As New StringBuilder
        ' Links starting inside a scope that ran more than once stay grey, since one colour
        ' cannot stand for several runs. The leading space keeps "lnk exec" as two classes.
        css.Append(If(link.State = ExecutionState.None OrElse (link.Origin.ScopeArea IsNot Nothing AndAlso link.Origin.ScopeArea.StartCount > 1), String.Empty, " exec"))
        Return GenerateLinkPath(link, $"lnk{css}")
    End Function

    ''' <summary>
    ''' Draws a dependency pointing to an outer space and returning to the actual node
    ''' </summary>
    ''' <param name="link">Dependency reference</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawLink(link As DependencyViewModel) As XElement
        If link IsNot Nothing Then
            ' The style sheet hides dependencies unless they are marked selected or both
            ' scoped and exec. The dep-N class matches the one DrawNode puts on the dependent
            ' node.
            Return GenerateLinkPath(link, $"dep dep-{link.Id}")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Calculates the link inflection points of a link pointing
    ''' </summary>
    ''' <param name="link">Link</param>
    ''' <returns>Describing inflection points</returns>
    Private Function CalcLinkMidpoints(link As LinkViewModel) As String
        Dim inflection As String = String.Empty
        ' An end less than 50 to the right of the start (a backward or tight link) gets a
        ' detour: 25 right, down half the vertical gap, across to 30 short of the end, down
        ' the other half, then 30 right. Start (150, 118) and end (105, 318) give "l 25 0 l 0
        ' 100 l -100 0 l 0 100 l 30 0". A forward link to another row goes 25 right, then
        ' straight to 30 before the end. A link on the same row gets no midpoints. Both points
        ' must be set, since .Value is read without a check.
        If link.EndPoint.Value.X < link.StartPoint.Value.X + 50 Then
            ' CInt rounds halves to even, so an odd gap can miss by one pixel. The absolute L
            ' in GenerateLinkPath still ends the path exactly on the end point.
            Dim yheight = CInt((link.EndPoint.Value.Y - link.StartPoint.Value.Y) / 2)
            Dim w = link.EndPoint.Value.X - 30 - (link.StartPoint.Value.X + 25)
            inflection = $"l 25 0 l 0 {yheight} l {w} 0 l 0 {yheight} l 30 0"
        ElseIf link.EndPoint.Value.Y <> link.StartPoint.Value.Y Then
            inflection = $"l 25 0 L {link.EndPoint.Value.X - 30} {link.EndPoint.Value.Y}"
        End If
        Return inflection
    End Function

    ''' <summary>
    ''' generates a link from an origin to a destination
    ''' </summary>
    ''' <param name="link">Link view model</param>
    ''' <param name="css">Admitted css classes; Some of them might be suppressed depending on the link claracteristics</param>
    ''' <returns>SVG Path Element</returns>
    Private Function GenerateLinkPath(link As LinkViewModel, css As String) As XElement
        ' A link without both ends resolved, including one using Top positions, produces no
        ' element.
        If link?.EndPoint IsNot Nothing AndAlso link?.StartPoint IsNot Nothing Then
            css = If(css, String.Empty)
            'does aggregate all events from links pointing to the same node to get a sorted execution to begin;
            Dim lnk As LinkViewModel = link
            ' Only exact NodeLinkViewModel instances borrow ids. A node link without events of
            ' its own takes those of the first link at its destination that has some, so it
            ' highlights together with it. Dependencies keep only their own ids.
            If lnk.GetType() Is GetType(NodeLinkViewModel) AndAlso Not link?.EventIds?.Any Then
                lnk = (From l In link.Destination.Links Where l.EventIds.Any).FirstOrDefault
            End If
            If lnk?.EventIds?.Any Then
                css = $"{css} {String.Join(" ", lnk.EventIds.Select(Function(i) $"event-{i}").ToArray)}"
            End If

            Dim scope = String.Empty
            ' The origin's scope wins, and the destination's is used only when the origin has
            ' none. A link entering a scope is therefore tagged with that scope.
            If Not String.IsNullOrWhiteSpace(link.Origin?.ScopeArea?.Code) Then
                scope = link.Origin.ScopeArea.Code
            End If

            If String.IsNullOrWhiteSpace(scope) Then
                If Not String.IsNullOrWhiteSpace(link.Destination?.ScopeArea?.Code) Then
                    scope = link.Destination.ScopeArea.Code
                End If
            End If

            If Not String.IsNullOrWhiteSpace(scope) Then
                css = $"{css} scoped scope-{scope}"
            End If
            Dim inflection = CalcLinkMidpoints(link)
            Dim path = New XElement(ns + "path", New XAttribute("class", css),
                                    New XAttribute("d", $"M {link.StartPoint.Value.X} {link.StartPoint.Value.Y} {inflection} L {link.EndPoint.Value.X} {link.EndPoint.Value.Y}"))
            Return path
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a module Node
    ''' </summary>
    ''' <param name="node">Node link reference</param>
    ''' <param name="reusable">Reusable definitions collection</param>
    ''' <param name="modules">List of project modules</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawNode(node As NodeViewModel, reusable As IList(Of String), modules As IEnumerable(Of Modulo)) As XElement
        ' Comment nodes are not drawn. The parent XElement drops the Nothing returned.
        If Not node.ModuleGuid.Equals(ClassIds.Comentarios, StringComparison.InvariantCultureIgnoreCase) Then

            Dim state As String = String.Empty
            ' Nodes in a scope that ran two or more times get the scope classes instead of
            ' exec or current, matching the grey links from DrawLink.
            If node.ScopeArea Is Nothing OrElse node.ScopeArea.StartCount < 2 Then
                If node.State = ExecutionState.Executed Then
                    state = "exec"
                ElseIf node.State = ExecutionState.Waiting Then
                    state = "current"
                End If
            Else
                state = $"scoped scope-{node.ScopeArea.Code}"
            End If


            Dim links As String = String.Empty
            If node.Links?.Any() = True Then
                ' The event-N classes come from every link touching the node, so the page can
                ' highlight a node together with its links.
                links = String.Join(" ", (From l In node.Links Where l.EventIds.Any Select String.Join(" ", l.EventIds.Select(Function(i) $"event-{i}").ToArray)).ToArray).Trim
            End If
            Dim deps As String = String.Empty
            If node.Dependencies?.Any = True Then
                Dim classes = String.Join(" ", (From d In node.Dependencies Select $"dep-{d.Id}").ToArray)
                ' selectable gives the pointer cursor, and each dep-N names a dependency path
                ' the page can show.
                deps = $"selectable {classes}"
            End If
            Dim activityStyle As String = String.Empty
            If node.ModuleGuid.Equals(ClassIds.Etapa, StringComparison.InvariantCultureIgnoreCase) AndAlso node.ActivityId > 0 Then
                activityStyle = $"stage-{node.ActivityId}"
            End If
            Dim css = $"node {state} {links} {activityStyle} {deps}".Trim
            ' Child order is paint order: the selection circles sit behind the icon, and the
            ' details box is drawn last, above everything.
            Dim graphic = New XElement(ns + "g", New XAttribute("class", css),
                                       New XAttribute("transform", $"translate({node.X} {node.Y})"),
                                       New XElement(ns + "title", node.Title),
                                       DrawExecutionVisual(node),
                                       DrawInport(node, reusable),
                                       DrawIcon(node, reusable, modules),
                                       DrawOutport(node, reusable),
                                       DrawCounter(node.ExecutionCount),
                                       DrawTitle(node.Title),
                                       DrawDetails(node, reusable))
            Return graphic
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the icon representing the module
    ''' </summary>
    ''' <param name="node">Node view model</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawIcon(node As NodeViewModel, reusable As IList(Of String), modules As IEnumerable(Of Modulo)) As XElement
        Dim guid As String = node?.ModuleGuid?.ToLowerInvariant
        Dim iconservice = ModuleIconService.GetIconService(guid)
        ' An icon already written is reused only when the module has no icon service, since
        ' service icons are generated per node and can differ.
        If iconservice Is Nothing AndAlso reusable.Contains(guid) Then
            Return New XElement(ns + "use", New XAttribute(xlink + "href", $"#{guid}"))
        Else
            Dim image = String.Empty
            If iconservice IsNot Nothing Then
                Try
                    ' Any exception from the icon service is swallowed, and the node then
                    ' falls back to the module icon.
                    Dim nodeicon = iconservice?.GenerateIcon(node.Id)
                    If nodeicon IsNot Nothing Then
                        image = LorvavexIcon.EncodeImage(nodeicon)
                    End If
                Catch ex As Exception

                End Try
            End If
            If String.IsNullOrWhiteSpace(image) Then
                ' Only this fallback path registers the guid. A missing module gives a null
                ' icon name, and so the default picture.
                Dim module1 = modules.FirstOrDefault(Function(item) item.Guid.Equals(guid, StringComparison.InvariantCultureIgnoreCase))
                reusable.Add(guid)
                image = GetModuleIcon(module1?.Icone)
            End If
            Return New XElement(ns + "image", New XAttribute("id", guid),
                                New XAttribute("x", 10),
                                New XAttribute("width", 36),
                                New XAttribute("height", 36),
                                New XAttribute("href", image))
        End If
    End Function

    ''' <summary>
    ''' Gets an image from module icon; For default files an SVG content will be used. For third-party icons, 
    ''' the file will be converted to base-64 data type.
    ''' </summary>
    ''' <param name="filename">Filename or full path</param>
    ''' <returns>Image source</returns>
    Private Function GetModuleIcon(filename As String) As String
        ' A blank name, or a name with no file, falls back to atividade.png. If that file is
        ' also missing, or its type is not supported, the result is an empty string.
        filename = If(String.IsNullOrWhiteSpace(filename), "atividade.png", filename)
        Dim root As String = HostingEnvironment.MapPath("~" & Settings.AppSettings.Paths.RootContent & "WFWorkflow/")
        Dim file As String = IO.Path.Combine(root, filename)
        If Not IO.File.Exists(file) Then
            If IO.File.Exists(IO.Path.Combine(root, "atividade.png")) Then
                file = IO.Path.Combine(root, "atividade.png")
            End If
        End If

        Return If(Base64Image(file), String.Empty)
    End Function

    ''' <summary>
    ''' Gets the image type
    ''' </summary>
    ''' <param name="filename">Filename to be checked</param>
    ''' <returns>Image type</returns>
    Private Shared Function GetImageType(filename As String) As String
        Dim type As String = String.Empty
        Dim extension = IO.Path.GetExtension(filename)
        ' Only .png, .jpg, .jpeg and .gif are recognised, ignoring case. Any other extension
        ' yields an empty type and no image.
        If extension.Equals(".png", StringComparison.InvariantCultureIgnoreCase) Then
            type = "png"
        ElseIf extension.Equals(".jpg", StringComparison.InvariantCultureIgnoreCase) OrElse
            extension.Equals(".jpeg", StringComparison.InvariantCultureIgnoreCase) Then
            type = "jpeg"
        ElseIf extension.Equals(".gif", StringComparison.InvariantCultureIgnoreCase) Then
            type = "gif"
        End If
        Return type
    End Function

    ''' <summary>
    ''' Gets the image as a base-64 safe string
    ''' </summary>
    ''' <param name="filename">Full path to the image file</param>
    ''' <returns>Safe base64 string</returns>
    Private Shared Function Base64Image(filename As String) As String
        If IO.File.Exists(filename) Then
            Dim extension = GetImageType(filename)
            If Not String.IsNullOrWhiteSpace(extension) Then
                ' The whole file is read and inlined. Base64 adds a third, so 3 000 bytes
                ' become 4 000 characters. Base64 text holds no braces, so String.Format
                ' leaves the string as built.
                Dim imageBytes = IO.File.ReadAllBytes(filename)
                Dim source = String.Format($"data:image/{extension};base64,{Convert.ToBase64String(imageBytes)}")
                Return source
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a counter
    ''' </summary>
    ''' <param name="count">Number of times the node was executed for the current instance</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawCounter(count As Integer) As XElement
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the element title
    ''' </summary>
    ''' <param name="text">Element title</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawTitle(text As String) As XElement
        Dim size = 12
        If Not String.IsNullOrWhiteSpace(text) Then
            Dim subtitles As New List(Of Object)
            ' Titles wrap at about 12 characters per line, 16 px apart. "Approve purchase
            ' order" gives three lines, because no two of its words fit together. A word
            ' longer than 12 is cut to fit and ends with "...", so "Administration" becomes
            ' "Administr...". On the third line, a line that cannot take the next word is also
            ' cut and given "...".
            Dim terms = Regex.Split(text.Trim, "\s+")
            Dim buffer As String = String.Empty
            Dim line As Integer = 0
            For n = 0 To terms.Length - 1
                buffer &= terms(n) & " "
                If buffer.Length > size OrElse (line = 2 AndAlso n < terms.Length - 1 AndAlso buffer.Length + terms(n + 1).Length > size - 1) Then
                    buffer = buffer.Substring(0, Math.Max(Math.Min(size, buffer.Trim.Length + 3) - 3, 0)) & "..."
                End If
                If String.IsNullOrWhiteSpace(buffer) Then
                    Continue For
                End If
                If buffer.Trim.Length >= size OrElse n = terms.Length - 1 OrElse (n < terms.Length AndAlso buffer.Length + terms(n + 1).Length > size - 1) Then
                    subtitles.Add(New XElement(ns + "tspan", New XAttribute("x", "0"), New XAttribute("y", 16 * line), buffer))
                    line += 1
                    buffer = String.Empty
                End If


            Next
            ' x 28 is the node centre used by the selection circles, and the style sheet
            ' centres .node > text, so each tspan at x 0 is centred under the icon. A blank
            ' title returns Nothing.
            Return New XElement(ns + "text", New XAttribute("transform", "translate(28 60)"),
                                New XElement(ns + "title", text),
                                subtitles.ToArray)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a port as a node input
    ''' </summary>
    ''' <param name="node">Node view model</param>
    ''' <param name="reusable">Reusable definitions collection</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawInport(node As NodeViewModel, reusable As IList(Of String)) As XElement
        ' The first input port drawn carries id inport, and later ones are <use> references to
        ' it. Left links end at this circle at (3, 18).
        If node.HasInput Then
            If reusable.Contains("inport") Then
                Return <use xmlns="http://www.w3.org/2000/svg" xlink:href="#inport"/>
            Else
                reusable.Add("inport")
                Return <circle xmlns="http://www.w3.org/2000/svg" id="inport" cx="3" cy="18" r="3"/>
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws an port as a node output
    ''' </summary>
    ''' <param name="node">Node view model</param>
    ''' <param name="reusable">Reusable definitions collection</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawOutport(node As NodeViewModel, reusable As IList(Of String)) As XElement
        ' The first output port drawn carries id outport, and later ones reuse it. Right links
        ' start at this triangle's base, x 50, y 18.
        If node.HasOutput Then
            If reusable.Contains("outport") Then
                Return <use xmlns="http://www.w3.org/2000/svg" xlink:href="#outport"/>
            Else
                reusable.Add("outport")
                Return <polygon xmlns="http://www.w3.org/2000/svg" id="outport" points="50,13 55,18 50,23"/>
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws selected visual
    ''' </summary>
    ''' <param name="node">Node view model</param>
    ''' <returns>SVG Elements</returns>
    Private Function DrawExecutionVisual(node As NodeViewModel) As XElement()
        ' Both circles surround the icon. sel-bg fills white behind it, and sel draws the
        ' state ring, which the style sheet shows only for exec and current nodes.
        If node.State <> ExecutionState.None Then
            Return {<circle class="sel-bg" cx="28" cy="18" r="30" xmlns="http://www.w3.org/2000/svg"></circle>, <circle class="sel" cx="28" cy="18" r="30" xmlns="http://www.w3.org/2000/svg"></circle>}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the user image from the respective user identifier
    ''' </summary>
    ''' <param name="id">User identifier</param>
    ''' <param name="reusable">Reusable definitions collection</param>
    ''' <returns>User image element</returns>
    Friend Shared Function GetUserImage(id As Integer, reusable As IList(Of String)) As XElement
        ' Call this with the drawing's reusable list: the first picture of a user carries id
        ' user-N and later ones reuse it. A user without a picture file is not recorded, so
        ' each call looks them up again and returns Nothing. Pictures are read from
        ' Users/{id}/.
        Dim userid = $"user-{id}"
        If reusable.Contains(userid) Then
            Return New XElement(ns + "use", New XAttribute(xlink + "href", $"#{userid}"))
        Else
            Dim root As String = HostingEnvironment.MapPath("~" & Settings.AppSettings.Paths.RootContent & "Users/")
            Dim user = AccessManagement.AdvancedManagement.UserInfoManager.GetUser(id)
            If Not String.IsNullOrWhiteSpace(user?.Image1) Then
                Dim file As String = IO.Path.Combine(root, id.ToString, user.Image1)
                If IO.File.Exists(file) Then
                    Dim image = Base64Image(file)
                    If image Is Nothing Then Return Nothing
                    reusable.Add(userid)
                    Return New XElement(ns + "g", New XAttribute("id", userid),
                                        New XAttribute("class", "user-pic"),
                                        New XAttribute("transform", "translate(10 10)"),
                                        New XElement(ns + "image", New XAttribute("clip-path", "url(#user-clip)"),
                                                     New XAttribute("width", 35),
                                                     New XAttribute("height", 35),
                                                     New XAttribute("href", image)),
                                        <circle r="17" cx="17" cy="17" xmlns="http://www.w3.org/2000/svg"></circle>)
                End If
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Draws execution details on the node
    ''' </summary>
    ''' <param name="node">Node view model</param>
    ''' <param name="reusable">Reusable definitions collection</param>
    ''' <returns>SVG Element</returns>
    Private Function DrawDetails(node As NodeViewModel, reusable As IList(Of String)) As XElement
        ' The box is shown only for a marked node that has an executor or a date. It sits 70
        ' above the node, and the style sheet reveals it on hover over exec and current nodes.
        If node.State <> ExecutionState.None AndAlso Not (String.IsNullOrWhiteSpace(node.Executor) AndAlso node.ExecutionDate Is Nothing) Then
            Dim detail = <g class="detail" transform="translate(0 -70)" xmlns="http://www.w3.org/2000/svg"></g>
            Dim box = <rect class="box" height="55" rx="2" xmlns="http://www.w3.org/2000/svg"></rect>
            Dim date1 = node.ExecutionDate.ToString
            ' The width allows 8 px per character of the longer text plus 15, so a
            ' 19-character date gives 167. A user picture adds 50 and moves the text right by
            ' 50. ToString on a missing date gives an empty string; otherwise it uses the
            ' current culture format.
            Dim boxwidth As Integer = Math.Max(node.Executor.Length, date1.Length) * 8 + 15
            Dim boxx As Integer = 10
            Dim userimage As XElement = Nothing
            ' Nodes inside a scope area get no picture.
            If node.ScopeArea Is Nothing Then
                userimage = GetUserImage(node.ExecutorId, reusable)
            End If
            detail.Add(box)
            If userimage IsNot Nothing Then
                boxwidth += 50
                boxx += 50
                detail.Add(userimage)
            End If
            box.Add(New XAttribute("width", boxwidth))
            detail.Add(New XElement(ns + "text", New XAttribute("transform", $"translate({boxx} 23)"),
                                    New XElement(ns + "tspan", New XAttribute("class", "user"), node.Executor),
                                    New XElement(ns + "tspan", New XAttribute("class", "date"), New XAttribute("x", "0"), New XAttribute("y", "20"), date1)))
            Return detail
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Basic node link class representing the link data
    ''' </summary>
    Friend Interface LinkViewModel
        ''' <summary>
        ''' Gets the origin port identifier
        ''' </summary>
        ReadOnly Property OriginId As Integer

        ''' <summary>
        ''' Gets the destination port identifier
        ''' </summary>
        ReadOnly Property DestinationId As Integer

        ''' <summary>
        ''' Gets relevant event identifiers related to the link
        ''' </summary>
        ReadOnly Property EventIds As IEnumerable(Of Integer)

        ''' <summary>
        ''' Defines the origin connection position
        ''' </summary>
        ReadOnly Property OriginPosition As LinkConnectionPosition

        ''' <summary>
        ''' Defines the destination connection position
        ''' </summary>
        ReadOnly Property DestinationPosition As LinkConnectionPosition

        ''' <summary>
        ''' Defines the start point of the connection
        ''' </summary>
        ReadOnly Property StartPoint As Point?

        ''' <summary>
        ''' Defines the end point of the connection
        ''' </summary>
        ReadOnly Property EndPoint As Point?

        ''' <summary>
        ''' Gets or sets the origin node
        ''' </summary>
        Property Origin As NodeViewModel

        ''' <summary>
        ''' Gets or sets the destination node
        ''' </summary>
        Property Destination As NodeViewModel
    End Interface

    ''' <summary>
    ''' Represents a node and its characteristics related to gps analysis and execution
    ''' </summary>
    Friend Class NodeViewModel
        ''' <summary>
        ''' Only Create builds instances, so the port and link dictionaries stay in step with
        ''' the nodes.
        ''' </summary>
        Private Sub New(n As Node)
            Id = n.Id
            X = n.X
            Y = n.Y
            ModuleGuid = n.ModuleGuid
            ActivityId = n.ActivityId
            Title = n.Title
            _HasOutput = n.Ports.Where(Function(p) Not p.IsInputPort).Any
            _HasInput = n.Ports.Where(Function(p) p.IsInputPort).Any
            Scope = n.Scope
            _Links = New List(Of NodeLinkViewModel)
            _Dependencies = New List(Of DependencyViewModel)
        End Sub

        ''' <summary>
        ''' Gets or sets the scope area reference
        ''' </summary>
        Public Property ScopeArea As ScopeAreaViewModel

        ''' <summary>
        ''' Gets the node identifier
        ''' </summary>
        Public ReadOnly Property Id As Integer

        ''' <summary>
        ''' Gets the node horizontal position
        ''' </summary>
        Public ReadOnly Property X As Integer

        ''' <summary>
        ''' Gets the node vertical position
        ''' </summary>
        Public ReadOnly Property Y As Integer

        ''' <summary>
        ''' Gets the respective module unique identifier for the node
        ''' </summary>
        Public ReadOnly Property ModuleGuid As String

        ''' <summary>
        ''' Gets the activity identifier (for stage-related modules)
        ''' </summary>
        Public ReadOnly Property ActivityId As Integer

        ''' <summary>
        ''' Gets the node title
        ''' </summary>
        Public ReadOnly Property Title As String

        ''' <summary>
        ''' Checked whether the node has input ports
        ''' </summary>
        Public ReadOnly Property HasInput As Boolean

        ''' <summary>
        ''' Checks whether the node has output ports
        ''' </summary>
        Public ReadOnly Property HasOutput As Boolean

        ''' <summary>
        ''' Gets the outgoing node links
        ''' </summary>
        Public ReadOnly Property Links As IList(Of NodeLinkViewModel)

        ''' <summary>
        ''' Gets the node defined dependencies
        ''' </summary>
        Public ReadOnly Property Dependencies As IList(Of DependencyViewModel)

        ''' <summary>
        ''' Gets or sets the current execution state
        ''' </summary>
        Public Property State As ExecutionState

        ''' <summary>
        ''' Gets or sets the node's execution date
        ''' </summary>
        Public Property ExecutionDate As Date?

        ''' <summary>
        ''' Gets or sets the node or respective stage executor
        ''' </summary>
        Public Property Executor As String

        ''' <summary>
        ''' Gets the node or respective executor identifier
        ''' </summary>
        Public Property ExecutorId As Integer

        ''' <summary>
        ''' Gets or sets the node execution count
        ''' </summary>
        Public Property ExecutionCount As Integer

        ''' <summary>
        ''' Gets the node scope
        ''' </summary>
        Public Property Scope As String

        ''' <summary>
        ''' Creates a Node view model contained the larger set of information to be exported as a SVG
        ''' </summary>
        ''' <param name="node">Node object reference</param>
        ''' <param name="links">Links dictionary reference, containing, as key, the port identifier</param>
        ''' <param name="ports">Ports dictionary reference, containing the port-node allied, using its unique identifier as key</param>
        ''' <returns>Allying node and its connections and vice-versa</returns>
        Public Shared Function Create(node As Node, links As IDictionary(Of Integer, NodeLinkViewModel),
                                      ports As IDictionary(Of Integer, NodeViewModel)) As NodeViewModel
            Dim n As New NodeViewModel(node)

            If node.Ports?.Any() = True Then
                'Load both Origin and Destination dictionaries by the port
                For Each port In node.Ports
                    ' A port id seen again is reassigned to this node, and a link id seen
                    ' again is replaced. Both ends of a link list it, so it is kept once.
                    If ports.ContainsKey(port.Id) Then
                        ports(port.Id) = n
                    Else
                        ports.Add(port.Id, n)
                    End If
                    If port.Links?.Any = True Then
                        For Each link In port.Links
                            If links.ContainsKey(link.Id) Then
                                links(link.Id) = New NodeLinkViewModel(link)
                            Else
                                links.Add(link.Id, New NodeLinkViewModel(link))
                            End If
                        Next
                    End If
                Next
            End If
            'If dependency is available select node dependencies
            If node.Dependencies?.Any() = True Then
                For Each dep In node.Dependencies
                    n.Dependencies.Add(New DependencyViewModel(n, dep))
                Next
            End If
            Return n
        End Function
    End Class

    ''' <summary>
    ''' Defines the inflection points for either a node and included variables
    ''' </summary>
    Friend Enum LinkConnectionPosition
        ''' <summary>
        ''' Stored dependency positions are cast to these values, so the numbers must stay as
        ''' they are. Top has no link point.
        ''' </summary>
        Top = 0
        Left = 1
        Right = 2
    End Enum

    ''' <summary>
    ''' Defined execution state for common or stage modules
    ''' </summary>
    Friend Enum ExecutionState
        ''' <summary>
        ''' Links are sorted by this value before drawing, so a higher state paints over a lower
        ''' one.
        ''' </summary>
        None = 0
        Executed = 1
        Waiting = 2
    End Enum

    ''' <summary>
    ''' Represents the dependency connecting two or more nodes to a specific node
    ''' </summary>
    Friend Class DependencyViewModel : Implements LinkViewModel

        Public Sub New(node As NodeViewModel, dependency As NodeDependency)
            Id = dependency.Id
            ' With Right, the dependency node starts the path and this node ends it; otherwise
            ' the reverse. ProcessDependencies fills in the end left unset here.
            If dependency.DependencyPosition = LinkConnectionPosition.Right Then
                OriginId = dependency.DependencyNodeId
                OriginPosition = CType(dependency.DependencyPosition, LinkConnectionPosition)
                Destination = node
                DestinationId = dependency.DependentNodeId
                DestinationPosition = CType(dependency.DependentPosition, LinkConnectionPosition)
            Else
                DestinationId = dependency.DependencyNodeId
                DestinationPosition = CType(dependency.DependencyPosition, LinkConnectionPosition)
                Origin = node
                OriginId = dependency.DependentNodeId
                OriginPosition = CType(dependency.DependentPosition, LinkConnectionPosition)
            End If
            _eventIds = New List(Of Integer)
        End Sub

        ''' <summary>
        ''' Gets the link unique identifier
        ''' </summary>
        Public ReadOnly Property Id As Integer

        ''' <summary>
        ''' Gets the origin port identifier
        ''' </summary>
        Public ReadOnly Property OriginId As Integer Implements LinkViewModel.OriginId

        ''' <summary>
        ''' Gets the destination port identifier
        ''' </summary>
        Public ReadOnly Property DestinationId As Integer Implements LinkViewModel.DestinationId

        ''' <summary>
        ''' Defines the origin connection position
        ''' </summary>
        Public ReadOnly Property OriginPosition As LinkConnectionPosition Implements LinkViewModel.OriginPosition

        ''' <summary>
        ''' Defines the destination connection position
        ''' </summary>
        Public ReadOnly Property DestinationPosition As LinkConnectionPosition Implements LinkViewModel.DestinationPosition

        ''' <summary>
        ''' Defines the start point of the connection
        ''' </summary>
        Public ReadOnly Property StartPoint As Point? Implements LinkViewModel.StartPoint
            Get
                ' A null point is not cached, so a read before Origin is set is retried later.
                ' Once a point is cached, later changes to Origin are ignored.
                If Not _start.HasValue Then
                    _start = GetLinkPoint(Origin, OriginPosition)
                End If
                Return _start
            End Get
        End Property
        Private _start As Point?

        ''' <summary>
        ''' Defines the end point of the connection
        ''' </summary>
        Public ReadOnly Property EndPoint As Point? Implements LinkViewModel.EndPoint
            Get
                If Not _end.HasValue Then
                    _end = GetLinkPoint(Destination, DestinationPosition)
                End If
                Return _end
            End Get
        End Property
        Private _end As Point?

        ''' <summary>
        ''' Gets or sets the origin node
        ''' </summary>
        Public Property Origin As NodeViewModel Implements LinkViewModel.Origin

        ''' <summary>
        ''' Gets or sets the destination node
        ''' </summary>
        Public Property Destination As NodeViewModel Implements LinkViewModel.Destination

        ''' <summary>
        ''' Gets relevant event identifiers related to the link
        ''' </summary>
        Public ReadOnly Property EventIds As IEnumerable(Of Integer) Implements LinkViewModel.EventIds
            Get
                Return _eventIds
            End Get
        End Property
        Private ReadOnly _eventIds As List(Of Integer)

        ''' <summary>
        ''' Adds events to the events list, avoiding duplications
        ''' </summary>
        ''' <param name="ids">Events to be dded</param>
        Public Sub AddEvents(ParamArray ids As Integer())
            ' Ids already present are skipped, so each event gets only one event-N class.
            For Each i In ids
                If Not _eventIds.Contains(i) Then
                    _eventIds.Add(i)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Represents a link between a node and another
    ''' </summary>
    Friend Class NodeLinkViewModel : Implements LinkViewModel
        Public Sub New(link As NodeLink)
            _OriginId = link.OriginPortId
            _DestinationId = link.DestinationPortId
            _eventIds = New List(Of Integer)
            ' Zero and negative event ids mean no event and are left out.
            If link.EventId > 0 Then
                _eventIds.Add(link.EventId)
            End If
        End Sub

        ''' <summary>
        ''' Gets the origin port identifier
        ''' </summary>
        Public ReadOnly Property OriginId As Integer Implements LinkViewModel.OriginId

        ''' <summary>
        ''' Gets the destination port identifier
        ''' </summary>
        Public ReadOnly Property DestinationId As Integer Implements LinkViewModel.DestinationId

        ''' <summary>
        ''' Gets relevant event identifiers related to the link
        ''' </summary>
        Public ReadOnly Property EventIds As IEnumerable(Of Integer) Implements LinkViewModel.EventIds
            Get
                Return _eventIds
            End Get
        End Property
        Private ReadOnly _eventIds As List(Of Integer)

        ''' <summary>
        ''' Gets or sets the link execution state information
        ''' </summary>
        Public Property State As ExecutionState

        ''' <summary>
        ''' Defines the origin connection position
        ''' </summary>
        Public ReadOnly Property OriginPosition As LinkConnectionPosition Implements LinkViewModel.OriginPosition
            Get
                ' Node links always run from the right side of the origin to the left side of
                ' the destination.
                Return LinkConnectionPosition.Right
            End Get
        End Property

        ''' <summary>
        ''' Defines the destination connection position
        ''' </summary>
        Public ReadOnly Property DestinationPosition As LinkConnectionPosition Implements LinkViewModel.DestinationPosition
            Get
                Return LinkConnectionPosition.Left
            End Get
        End Property


        ''' <summary>
        ''' Defines the start point of the connection
        ''' </summary>
        Public ReadOnly Property StartPoint As Point? Implements LinkViewModel.StartPoint
            Get
                ' Computed on the first read after MarkProgress sets Origin. A null result is
                ' retried on the next read.
                If Not _start.HasValue Then
                    _start = GetLinkPoint(Origin, OriginPosition)
                End If
                Return _start
            End Get
        End Property
        Private _start As Point?

        ''' <summary>
        ''' Defines the end point of the connection
        ''' </summary>
        Public ReadOnly Property EndPoint As Point? Implements LinkViewModel.EndPoint
            Get
                If Not _end.HasValue Then
                    _end = GetLinkPoint(Destination, DestinationPosition)
                End If
                Return _end
            End Get
        End Property
        Private _end As Point?

        ''' <summary>
        ''' Gets or sets the origin node
        ''' </summary>
        Public Property Origin As NodeViewModel Implements LinkViewModel.Origin

        ''' <summary>
        ''' Gets or sets the destination node
        ''' </summary>
        Public Property Destination As NodeViewModel Implements LinkViewModel.Destination
    End Class

    ''' <summary>
    ''' Represents an area that contains a group of stages that can have multiple executions
    ''' </summary>
    Friend Class ScopeAreaViewModel
        ''' <summary>
        ''' Gets the scope code
        ''' </summary>
        Public Property Code As String

        ''' <summary>
        ''' Horizontal start point for the scope area
        ''' </summary>
        Public Property X As Integer

        ''' <summary>
        ''' Vertical start point for the scope area
        ''' </summary>
        Public Property Y As Integer

        ''' <summary>
        ''' Horizontal end point for the scope area
        ''' </summary>
        Public Property X2 As Integer

        ''' <summary>
        ''' Vertical end pont for the scope area
        ''' </summary>
        Public Property Y2 As Integer

        ''' <summary>
        ''' Gets the number of started activities on the scope. In case of structure created stages must rely on the scope to the multiscope.
        ''' </summary>
        Public Property StartCount As Integer

        ''' <summary>
        ''' Gets the number of closed activities on the scope
        ''' </summary>
        Public Property FinishedCount As Integer

        ''' <summary>
        ''' Gets or sets the subtitle content for the scope area.
        ''' </summary>
        Public Property Subtitle As String
    End Class
End Class
