' Draws a workflow process as a diagram image that shows which steps and connections have already
' run and where the item is currently stopped, then returns it as a bitmap, a JPEG stream or a
' JPEG file. The private bitmap Generate loads the process nodes, the modules, the item's executed
' events and its steps. ExtractLinks then fills shared port and link dictionaries, and
' ProcessElements uses them to place each link and set the executed and stopped flags. Links are
' drawn before nodes, so node shapes cover the line ends. The pens, brushes and font at module
' level are created once and reused by every drawing call.
Imports System.IO
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports DrataVia.WFWorkflow.Objects

Namespace Engine

	''' <summary>
	''' Graphic Process Status
	''' </summary>
	Friend Module GPS

		Private Const lockKey As String = "gpsImageLock"

		''' <summary>
		''' Executed nodes get an opaque border and a mostly transparent fill of the same colour;
		''' ParseColor reads the first two hex digits of an eight-digit string as alpha.
		''' </summary>
		Private hasExecutedBorder As New Pen(ParseColor("FF3b7d06"), 2)
		Private hasExecutedFill As New SolidBrush(ParseColor("3F3b7d06"))

		''' <summary>
		''' Stopped-at colours are applied after the executed colours in DrawNode, so they win when
		''' a node has both flags.
		''' </summary>
		Private isStoppedAtBorder As New Pen(ParseColor("FFE96951"), 2)
		Private isStoppedAtFill As New SolidBrush(ParseColor("66E96951"))

		Private titleFont As New Font("Segoe UI", 8)

		''' <summary>
		''' Generates the Bitmap image showing the GPS of a process
		''' </summary>
		''' <param name="itemProcessoId">Id of the process</param>
		''' <param name="contentPath">Mapped Path of the root folder of the app/website. Can be left empty (null)</param>
		''' <returns>The bitmap image representing the process GPS</returns>
		Private Function Generate(ByVal itemProcessoId As Integer, Optional contentPath As String = Nothing) As System.Drawing.Bitmap
			' Only Nothing falls back to the root path; an empty or blank string passes through
			' and makes the method return Nothing on the next check.
			contentPath = If(contentPath, GPSWriter.GetRootPath())
			If (String.IsNullOrWhiteSpace(contentPath)) Then
				'Antes de carregar, valida se contentPath foi passado
				Return Nothing
			End If

			'Prepara o Processo alvo
			Dim target = ItemProcess.GetInfo(itemProcessoId)
			' When no item info is found, the negated item id is used as the process id for the
			' node lookup.
			Dim processoId = -itemProcessoId
			If target IsNot Nothing Then
				processoId = target.ProcessoId
			End If

			'Carrega 
			Dim nodes = Node.List(processoId, True)
			Dim modules = Modulo.List(Nothing, True, Nothing, True, 0, 0)
			Dim linksList = New Dictionary(Of Integer, NodeLinkViewModel)()
			Dim portsList = New Dictionary(Of Integer, NodeViewModel)()
			Dim history = Listagens.EventosItem.ListaEventosExecutados(itemProcessoId, DrataVia.WFWorkflow.Objects.Constantes.HistoryLogLevel.All)
			Dim etapas = EtapaItem.List(itemProcessoId, -1, False, 0, False)

			' The join compares upper-cased GUIDs, so matching ignores case, and nodes whose
			' module is not found are left out of the drawing. ExtractLinks runs inside Select, so
			' the link and port dictionaries are filled only when ToArray forces the query.
			Dim nodeModules = (
				From n In nodes
				Join m In modules On n.ModuleGuid.ToUpper Equals m.Guid.ToUpper
				Select (New NodeViewModel(n) With {.Icon = Modulo.GetImage($"{Path.Combine(contentPath, "WFWorkflow")}\{m.Icone}")}).ExtractLinks(linksList, portsList)
			).ToArray()

			' The canvas reaches 120 pixels past the right-most and lowest node origin so that
			' icons and titles fit. Max throws on an empty sequence, so at least one node must
			' match a module.
			Dim bitmapWidth = nodeModules.Max(Function(n) n.Node.X + 120)
			Dim bitmapHeight = nodeModules.Max(Function(n) n.Node.Y + 120)
			Dim result As New Bitmap(bitmapWidth, bitmapHeight, Imaging.PixelFormat.Format32bppArgb)

			Using g As Graphics = Graphics.FromImage(result)
				g.PageUnit = GraphicsUnit.Pixel
				g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
				g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
				g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
				g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
				' This second TextRenderingHint assignment replaces the AntiAlias value set above.
				g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
				g.Clear(Color.White)

				' Must run before any drawing, because it sets link endpoints and the executed and
				' stopped flags used by the loops below.
				ProcessElements(g, linksList.Values, portsList, history, nodeModules, etapas)

				' False sorts before True, so links that have not run are drawn first and executed
				' links are painted over them where they overlap.
				For Each link In linksList.Values.OrderBy(Function(lnk) lnk.HasExecuted).ToArray()
					g.DrawLines(link.Pen, link.Points)
				Next

				For Each node In nodeModules
					DrawNode(g, node)
				Next
			End Using

			Return result
		End Function



		''' <summary>
		''' Generates the Bitmap image showing the GPS of a process and returns a MemoryStream to be consumed from code
		''' </summary>
		''' <param name="itemProcessoId">Id of the process</param>
		''' <param name="quality">Quality of the final image: 0 = lowest quality/terrible file compresion to 100 = highest quality/poor file compression. Default is 100</param>
		''' <param name="contentPath">Mapped Path of the root folder of the app/website. Can be left empty (null)</param>
		''' <returns>A Memory Stream containing the image representing the process GPS</returns>
		Friend Function Generate(ByVal itemProcessoId As Integer, Optional quality As Integer = 100, Optional contentPath As String = Nothing) As System.IO.Stream
			' Using disposes the bitmap after encoding; the returned stream stays open and belongs
			' to the caller.
			Using bitmap2 As Bitmap = Generate(itemProcessoId, contentPath)
				If (bitmap2 IsNot Nothing) Then
					Dim stream = New MemoryStream
					Dim jpegCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders().Where(Function(e) e.MimeType = "image/jpeg").Select(Function(e) e).FirstOrDefault()
					Dim jpegParameters As New Imaging.EncoderParameters(1)
					' Quality is clamped to the range 0 to 100 before it is passed to the JPEG
					' encoder, so -5 becomes 0 and 150 becomes 100.
					jpegParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, Math.Min(Math.Max(quality, 0), 100))

					bitmap2.Save(stream, jpegCodecInfo, jpegParameters)
					' The stream is rewound so the caller reads the image from the first byte.
					stream.Position = 0
					Return stream
				End If
			End Using

			Return Nothing
		End Function

		''' <summary>
		''' Generates the Bitmap image showing the GPS of a process and saves it to a file.
		''' </summary>
		''' <param name="itemProcessoId">Id of the process</param>
		''' <param name="contentPath">Mapped Path of the root folder of the app/website</param>
		''' <param name="createFilename">File name/path to be saved</param>
		''' <param name="ignoreFinished">If true, the method will ignore the finished processes and will not generate (eventually delete the image), otherwise the image will be generated for any process</param>
		Friend Sub Generate(ByVal itemProcessoId As Integer, contentPath As String, ByVal createFilename As String, ByVal ignoreFinished As Boolean)
			' The image is skipped only when the item is finished and ignoreFinished is true; in
			' every other case it is generated.
			If Not (ItemProcess.GetInfo(itemProcessoId).Finalizado And ignoreFinished) Then
				Dim bmp As System.Drawing.Bitmap = GPS.Generate(itemProcessoId, contentPath)
				Using ms As New MemoryStream()
					Dim imageCodec = Imaging.ImageCodecInfo.GetImageEncoders().Where(Function(e) e.MimeType = "image/jpeg").Select(Function(e) e).FirstOrDefault()
					Dim ePar = New Imaging.EncoderParameters(1)
					' File output always uses maximum JPEG quality. The image is encoded into
					' memory first and then copied to the file.
					ePar.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 100L)
					bmp.Save(ms, imageCodec, ePar)
					' FileMode.Create overwrites an existing file at that path.
					Using fOutStream As FileStream = New FileStream(createFilename, FileMode.Create)
						'Salva
						ms.WriteTo(fOutStream)
					End Using
				End Using
			End If
		End Sub

		''' <summary>
		''' Uses the ports dictionary to find the nodes at both ends of each link, records each link
		''' on its destination node, and marks links and both end nodes as executed when the history
		''' holds the link's event. A second pass then marks stopped nodes and spreads execution
		''' through decision nodes. The second pass needs the Links lists and flags set by the first
		''' pass.
		''' </summary>
		Private Sub ProcessElements(ByVal g As Graphics, ByVal links As IEnumerable(Of NodeLinkViewModel), ByVal ports As Dictionary(Of Integer, NodeViewModel), ByVal history As IEnumerable(Of ViewModels.ProcessItemHistory), ByVal nodes As IEnumerable(Of NodeViewModel), ByVal etapas As IEnumerable(Of Objects.EtapaItem))
			history = If(history, New ViewModels.ProcessItemHistory() {})
			etapas = If(etapas, New Objects.EtapaItem() {})

			For Each link In links
				' Both port ids must be present in the dictionary, which holds only ports of nodes
				' that matched a module; otherwise the indexer throws.
				Dim origin = ports(link.Link.OriginPortId)
				Dim destination = ports(link.Link.DestinationPortId)
				' The start sits just right of the output arrow tip at X+57, and the end sits
				' beside the input port dot at X-9, both at node mid-height Y+25.
				link.StartPosition = New Point(origin.Node.X + 59, origin.Node.Y + 25)
				link.EndPosition = New Point(destination.Node.X - 8, destination.Node.Y + 25)
				destination.Links.Add(link)
				Dim eventId = link.Link.EventId

				'Marca o Link como disparado
				If history.Where(Function(h) h.EventId = eventId).Any() Then
					link.HasExecuted = True
					origin.HasExecuted = True
					destination.HasExecuted = True
				End If
			Next

			For Each node In nodes
				Dim etapaId = node.Node.ActivityId
				Dim moduleGuid = node.Node.ModuleGuid
				' A node counts as stopped when an open step has the same positive id as its
				' activity and the node is a step module, or when it is a start node that nothing
				' has reached yet. Stopped overrides executed.
				If etapas.Where(Function(e) e.EtapaId = etapaId AndAlso
												e.EtapaId > 0 AndAlso
												moduleGuid.Equals(DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Etapa, StringComparison.OrdinalIgnoreCase)).Any() OrElse
					 (Not node.HasExecuted AndAlso moduleGuid.Equals(DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Inicio, StringComparison.OrdinalIgnoreCase)) Then
					node.IsStoppedAt = True
					node.HasExecuted = False
				End If

				' Node.Links holds the links that arrive at this node, so an executed decision
				' node marks all of its incoming links as executed, even those whose events are
				' not in the history.
				If node.HasExecuted AndAlso node.Node.ModuleGuid.Equals(DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Decisao, StringComparison.OrdinalIgnoreCase) Then
					For Each link In node.Links
						link.HasExecuted = True
					Next
				End If
			Next
		End Sub

		''' <summary>
		''' Draws, in order: the status circle, the input port dot, the output arrow, then either
		''' the comment box or the icon and the title.
		''' </summary>
		Private Sub DrawNode(ByVal g As Graphics, node As NodeViewModel)
			Dim border As Pen = Nothing
			Dim fill As Brush = Nothing

			If node.HasExecuted Then
				border = hasExecutedBorder
				fill = hasExecutedFill
			End If

			If node.IsStoppedAt Then
				border = isStoppedAtBorder
				fill = isStoppedAtFill
			End If

			'#################################################################
			'Desenha o círculo/elipse de fundo
			If border IsNot Nothing AndAlso fill IsNot Nothing Then
				' The 66-pixel circle starts 10 pixels above and left of the node origin, so its
				' centre is at X+23, Y+23, near the centre of the 36-pixel icon drawn at X+7.
				g.FillEllipse(fill, node.Node.X - 10, node.Node.Y - 10, 66, 66)
				g.DrawEllipse(border, node.Node.X - 10, node.Node.Y - 10, 66, 66)
			End If
			'#################################################################

			'#################################################################
			'Input Port
			If node.HasInputPort Then
				g.FillEllipse(Brushes.Black, node.Node.X - 9, node.Node.Y + 21, 7, 7)
			End If
			'#################################################################

			'#################################################################
			'Output Ports
			If node.HasOutputPorts Then
				'Seta
				Dim arrowPath = New Drawing2D.GraphicsPath()
				' A filled triangle whose tip at X+57, Y+25 lies two pixels before the link start
				' point set in ProcessElements.
				Dim arrowPoints = New Point() {
					New Point(node.Node.X + 52, node.Node.Y + 20),
					New Point(node.Node.X + 57, node.Node.Y + 25),
					New Point(node.Node.X + 52, node.Node.Y + 30)
				}
				arrowPath.AddLines(arrowPoints)
				g.FillPath(Brushes.Black, arrowPath)
			End If
			'#################################################################

			If node.Node.ModuleGuid.Equals(DrataVia.WFWorkflow.Objects.Constantes.ClassIds.Comentarios, StringComparison.InvariantCultureIgnoreCase) Then
				' Comment nodes keep their status circle and ports but draw no icon or title.
				DrawComment(g, node)
				Return
			End If

			'#################################################################
			'Desenha o icone do modulo
			If node.Icon IsNot Nothing Then
				g.DrawImage(node.Icon, node.Node.X + 7, node.Node.Y + 7, 36, 36)
			End If
			'#################################################################

			'#################################################################
			'Desenha o texto/título
			Dim format As New StringFormat() With {.Alignment = StringAlignment.Center}

			' The title wraps at 70 pixels wide and is centred on X+25, with its top at Y+53, just
			' below the circle, which ends at Y+56.
			Dim dim2 = g.MeasureString(node.Title, titleFont, 70, format)
			Dim x As Single = node.Node.X + 25 - (dim2.Width / 2)
			Dim y As Single = node.Node.Y + 53
			g.DrawString(node.Title, titleFont, Brushes.Black, New RectangleF(x, y, dim2.Width, dim2.Height), format)
			'#################################################################
		End Sub

		Private Sub DrawComment(ByVal g As Graphics, node As NodeViewModel)
			' Comment boxes appear only when this setting is true; the default is false.
			If Not DrataVia.Library.Settings.GetSetting(Of Boolean)("WFWorkflow.ShowCommentsOnGPS", False) Then
				Return
			End If

			If String.IsNullOrWhiteSpace(node.Node.Description) Then
				Return
			End If

			'Desenha o _/
			Dim location = New Rectangle(node.Node.X - 10, node.Node.Y, 150, 100)

			' A translucent black rectangle one pixel up and left and three pixels larger is drawn
			' first, so it shows as a thin shadow around the yellow box.
			g.FillRectangle(New SolidBrush(Color.FromArgb(150, Color.Black)), location.X - 1, location.Y - 1, location.Width + 3, location.Height + 3)
			g.FillRectangle(New SolidBrush(Color.FromArgb(255, 244, 235, 106)), location)

			' The 10-pixel inset on each side leaves a 130 by 80 area for the text, which is
			' clipped to it.
			Dim padded = New Rectangle(location.X + 10, location.Y + 10, location.Width - 20, location.Height - 20)
			g.DrawString(node.Node.Description, titleFont, Brushes.Black, padded)
		End Sub

		''' <summary>
		''' Accepts 3, 4, 6 or 8 hex digits with an optional leading # and any letter case; the
		''' alpha digits come first when present. Input that does not match returns
		''' Color.Transparent.
		''' </summary>
		Private Function ParseColor(hexa As String) As Color
			Dim result = Color.Transparent
			Dim match = Regex.Match(hexa, "(?i)^#{0,1}((?<a>[a-f0-9]{2}){0,1}(?<r>[a-f0-9]{2})(?<g>[a-f0-9]{2})(?<b>[a-f0-9]{2})|(?<a>[a-f0-9]){0,1}(?<r>[a-f0-9])(?<g>[a-f0-9])(?<b>[a-f0-9]))$")
			If Not match.Success Then
				Return result
			End If

			Dim alpha = 255
			Dim red As Integer, green As Integer, blue As Integer
			Dim rHex As String, gHex As String, bHex As String, aHex As String = Nothing
			rHex = match.Groups("r").Value
			gHex = match.Groups("g").Value
			bHex = match.Groups("b").Value
			If match.Groups.Count > 3 Then
				aHex = match.Groups("a").Value
			End If

			' Short forms double each digit: "ABC" becomes AA, BB, CC with alpha 255.
			If rHex.Length = 1 Then
				rHex += rHex
				gHex += gHex
				bHex += bHex
			End If

			If (Not String.IsNullOrWhiteSpace(aHex)) AndAlso aHex.Length = 1 Then
				aHex += aHex
			End If

			' When the alpha group captured nothing, alpha keeps its default of 255.
			If Not String.IsNullOrWhiteSpace(aHex) Then
				alpha = Integer.Parse(aHex, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
			End If
			red = Integer.Parse(rHex, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
			green = Integer.Parse(gHex, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
			blue = Integer.Parse(bHex, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)

			Return Color.FromArgb(alpha, red, green, blue)
		End Function

		''' <summary>
		''' Busca os links de cada NodePort do Node com o NodeLink.Id
		''' </summary>
		<System.Runtime.CompilerServices.Extension()>
		Private Function ExtractLinks(node As NodeViewModel, linksList As IDictionary(Of Integer, NodeLinkViewModel), portsList As IDictionary(Of Integer, NodeViewModel)) As NodeViewModel
			' Returns the node unchanged so it can be used inside the query's Select.
			If node.Node.Ports Is Nothing Then
				Return node
			End If

			For Each port In node.Node.Ports
				' Maps each port id to the node that owns it; a repeated id is overwritten by the
				' last node processed.
				If Not portsList.ContainsKey(port.Id) Then
					portsList.Add(port.Id, node)
				Else
					portsList(port.Id) = node
				End If

				If port.Links Is Nothing Then
					Continue For
				End If

				For Each link In port.Links
					' A link appears on the ports at both of its ends, so a later port replaces
					' the earlier view model with a new one; only the last one is kept and drawn.
					If Not linksList.ContainsKey(link.Id) Then
						linksList.Add(link.Id, New NodeLinkViewModel() With {.Link = link})
					Else
						linksList(link.Id) = New NodeLinkViewModel() With {.Link = link}
					End If
				Next
			Next

			Return node
		End Function

		Private Class NodeViewModel
			Public Property Title As String
			Public Property HasInputPort As Boolean
			Public Property HasOutputPorts As Boolean
			Public Property HasExecuted As Boolean
			Public Property IsStoppedAt As Boolean
			Public Property Icon As System.Drawing.Image
			Public Property Links As IList(Of NodeLinkViewModel)
			Public Property Node As DrataVia.WFWorkflow.Objects.Node

			Public Sub New(node As DrataVia.WFWorkflow.Objects.Node)
				Me.Title = If(node.Title, String.Empty)
				' A node has an input port when any of its ports is an input, and output ports
				' when any port is not; these flags decide which port markers DrawNode draws.
				Me.HasInputPort = node.Ports.Where(Function(p) p.IsInputPort).Any()
				Me.HasOutputPorts = node.Ports.Where(Function(p) Not p.IsInputPort).Any()
				Me.Links = New List(Of NodeLinkViewModel)()
				Me.Node = node
			End Sub
		End Class

		Private Class NodeLinkViewModel
			Private executedPen As New Pen(GPS.ParseColor("FF3b7d06"), 2) With {
				.StartCap = Drawing2D.LineCap.Round,
				.LineJoin = Drawing2D.LineJoin.Round,
				.EndCap = Drawing2D.LineCap.Triangle
			}

			Private notExecutedPen As New Pen(Color.DarkGray, 2) With {
				.StartCap = Drawing2D.LineCap.Round,
				.LineJoin = Drawing2D.LineJoin.Round,
				.EndCap = Drawing2D.LineCap.Triangle
			}

			Public Property StartPosition As Point
			Public Property EndPosition As Point
			Public Property Link As DrataVia.WFWorkflow.Objects.NodeLink

			''' <summary>
			''' Builds the path of the link. If the end is less than 35 pixels to the right of the
			''' start, the path goes 20 right, to the middle height, across to 20 before the end,
			''' then into the end. For example, start (159,75) and end (92,175) give (159,75),
			''' (179,75), (179,125), (72,125), (72,175), (92,175).
			''' </summary>
			Public ReadOnly Property Points As Point()
				Get
					Dim result = New List(Of Point)()
					result.Add(Me.StartPosition)

					If Me.EndPosition.X < Me.StartPosition.X + 35 Then
						Dim y1 = Me.StartPosition.Y + CInt((Me.EndPosition.Y - Me.StartPosition.Y) / 2)
						result.Add(New Point(Me.StartPosition.X + 20, Me.StartPosition.Y))
						result.Add(New Point(Me.StartPosition.X + 20, y1))
						result.Add(New Point(Me.EndPosition.X - 20, y1))
						result.Add(New Point(Me.EndPosition.X - 20, Me.EndPosition.Y))
					ElseIf Me.EndPosition.Y <> Me.StartPosition.Y Then
						Dim x1 = Me.StartPosition.X + CInt((Me.EndPosition.X - Me.StartPosition.X) / 2)
						result.Add(New Point(Me.StartPosition.X + 20, Me.StartPosition.Y))
						result.Add(New Point(Me.EndPosition.X - 20, Me.EndPosition.Y))
					End If

					result.Add(New Point(Me.EndPosition.X, Me.EndPosition.Y))

					Return result.ToArray()
				End Get
			End Property

			Public Property HasExecuted As Boolean
			Public ReadOnly Property Pen As System.Drawing.Pen
				Get
					' IIf returns Object, so the chosen pen is cast back to Pen; both pens belong
					' to this instance and are reused on every call.
					Return TryCast(IIf(Me.HasExecuted, Me.executedPen, Me.notExecutedPen), System.Drawing.Pen)
				End Get
			End Property
		End Class

	End Module
End Namespace
