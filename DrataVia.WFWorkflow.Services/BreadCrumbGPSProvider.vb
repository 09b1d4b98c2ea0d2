' Renders a process's steps as a horizontal breadcrumb trail of circles, either as SVG or as a PNG
' image, and reports whether the provider can offer another view for a process. Generate calls
' GenerateSVG, which lays out one group per step returned by GetPoints. For each step it calls
' DrawTitle, which wraps the name through BreakLines, and DrawDetails, which builds a hidden box
' with the executor and date. Styling comes from CSS classes: every step group gets "stage", plus
' "exec" when executed, and sibling selectors on executed groups style the step that follows them.
Imports System.IO
Imports System.Drawing
Imports GPS
Imports DrataVia.WFWorkflow.Objects
Imports System.Linq
Imports System.Xml.Linq

Class BreadCrumbGPSProvider
    Inherits MarkerGPSProviderBase

    ''' <summary>
    ''' SVG namespace used by DrawTitle and DrawDetails, so that the elements they create match the
    ''' literal elements in GenerateSVG.
    ''' </summary>
    Private ns As XNamespace = XNamespace.Get("http://www.w3.org/2000/svg")
    Private xlink As XNamespace = XNamespace.Get("http://www.w3.org/1999/xlink")

    ''' <summary>
    ''' Available only while the process has at least one distinct marker name that no existing view
    ''' of this provider is configured for. A processid of zero or less is never available.
    ''' </summary>
    Protected Overrides Function CheckAvailability(processid As Integer) As Boolean
        Dim result = False

        If processid > 0 Then
            ' Views are matched to this provider by Identifier, ignoring case.
            Dim existingViews = Domain.ProcessGPSView.List(processid).Where(Function(v) v.ProviderIdentifier.Equals(Me.Identifier, StringComparison.InvariantCultureIgnoreCase))
            ' Names are lowercased and de-duplicated, so the removals below work on one entry per
            ' name regardless of casing.
            Dim markers = Domain.Marker.List(processid).Select(Function(m) m.Nome.ToLowerInvariant()).Distinct().ToList()

            If existingViews IsNot Nothing AndAlso existingViews.Any() Then
                For Each v In existingViews
                    Dim config = DeserializeConfiguration(v.Configuration)
                    Dim name = config?.Marker?.ToLowerInvariant()

                    If Not String.IsNullOrWhiteSpace(name) Then
                        ' Each configured marker name is removed from the list, and whatever
                        ' remains is still free for a new view.
                        If markers?.Contains(name) Then
                            markers.Remove(name)
                        End If
                    End If
                Next
            End If

            If markers IsNot Nothing AndAlso markers.Any() Then
                result = True
            End If
        End If

        Return result
    End Function

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "126F706B-9C25-41BB-BE3B-C3B1ABF779EB"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Breadcrumbs"
        End Get
    End Property

    Public Overrides Function Generate(info As GPSInfo, view As Objects.ProcessGPSView) As System.IO.Stream
        Dim svg As XElement = GenerateSVG(info, view)
        If (info.RenderMode = ViewRenderMode.SVG) Then
            ' The extra rules are added only for SVG output. They grey the circle of the first
            ' non-executed step after an executed one, and reveal a step's detail box on hover.
            svg.AddFirst(<style xmlns="http://www.w3.org/2000/svg" type="text/css">
                            g.exec + g.stage:not(.exec) > circle{
                                fill:#aaa;
                            }
                            g.exec:hover .detail {
                                display: inherit;
                            }
                        </style>)
            Return GPSViewProvider.ToStream(svg)
        ElseIf (info.RenderMode = ViewRenderMode.PNG) Then
            Return GPSViewProvider.ToImage(svg)
        Else
            ' Any render mode other than SVG or PNG yields no stream.
            Return Nothing
        End If
    End Function

    Private Function GenerateSVG(info As GPSInfo, view As Objects.ProcessGPSView) As XElement
        Dim ns As XNamespace = XNamespace.Get("http://www.w3.org/2000/svg")

        ' Minimum drawing width; the loop below only ever widens it.
        Dim width As Integer = 600

        Dim Svg As XElement = _
    <svg xmlns="http://www.w3.org/2000/svg">
            <style type="text/css">

        text {
            font-family: "Segoe UI",Verdana,Geneva,"DejaVu Sans",sans-serif;
            fill: #444;
            cursor: default;
            -webkit-touch-callout: none;
            -webkit-user-select: none;
            -moz-user-select: none;
            -ms-user-select: none;
            user-select: none;
            font-size: 16px;
            cursor: default;
        }

        line{
            pointer-events: none;
        }

        g.stage > text {
            font-weight: 600;
        }

        g.stage > circle {
            fill: #ccc;
        }

        g.stage > line {
            stroke: #ccc;
            stroke-width: 4;
            stroke-linecap: round;
            stroke-dasharray: .5 7;
        }

        g.exec + g.stage > path {
            stroke-width: 0;
            fill: #fff;
            fill-rule: evenodd;
            clip-rule: evenodd;
        }

        g.exec > path, g.exec + g.stage.exec > path {
            stroke: #fff;
            stroke-width: 8;
            stroke-linecap: round;
            stroke-linejoin: round;
            fill: none;
        }

        g.exec > circle {
            fill: #3B7D06;
        }

        g.exec > line {
            stroke: #3B7D06;
        }

        .detail {
            display: none;
        }

        .detail .user {
            font-weight: 600;
        }

        .detail .box {
            fill: #ccc;
        }

        .user-pic circle {
            stroke: #444;
            stroke-width: 1px;
        }

        .stage > text {
            text-anchor: middle;
        }

        .user-pic circle {
            fill: none;
        }
    </style>
            <clipPath id="user-clip">
                <circle r="17" cx="17" cy="17"/>
            </clipPath>
        </svg>

        'REPOSIT MARKERS
        Dim marks = GetPoints(info.ItemProcessId, info.SubProcessId, view)
        ' Carries the previous mark's Executed flag into the next iteration to decide which icon
        ' to draw.
        Dim lastStepDone = False

        If marks IsNot Nothing Then
            ' Steps are spaced 140 units apart starting at 30, so i = 0, 1, 2 give x = 30, 170,
            ' 310. Each 80-wide circle leaves a gap of 60 before the next one.
            For i = 0 To marks.Length - 1

                'calculates the position of the points
                Dim x = (i * 140) + 30

                'fetch the reusable users
                Dim reusable As New List(Of String)

                ' Connector drawn inside the step's own group, spanning x - 57 to x - 3 to bridge
                ' the gap from the previous circle. The first step has no predecessor and gets
                ' none.
                Dim LinePointer = _
       <line xmlns="http://www.w3.org/2000/svg" x1="-57" x2="-3" y1="40" y2="40"/>

                If i = 0 Then LinePointer = Nothing

                Dim CirclePointer = _
      <path xmlns="http://www.w3.org/2000/svg"
                d="M0.923,14.033c-0.272,-0.934 -0.419,-1.922 -0.419,-2.943c0,-5.793 4.703,-10.496 10.496,-10.496c5.793,0 10.496,4.703 10.496,10.496c0,0.852 -0.102,1.68 -0.294,2.473l0.006,0l-0.03,0.096c-0.106,0.422 -0.238,0.834 -0.394,1.233c-1.875,5.606 -4.399,9.455 -9.784,15.698c-5.131,-5.97 -9.135,-13.194 -10.077,-16.557Zm10.077,-10.301c4.04,0 7.32,3.28 7.32,7.32c0,4.04 -3.28,7.321 -7.32,7.321c-4.04,0 -7.32,-3.281 -7.32,-7.321c0,-4.04 3.28,-7.32 7.32,-7.32Zm0,3.243c2.271,0 4.115,1.844 4.115,4.115c0,2.271 -1.844,4.115 -4.115,4.115c-2.271,0 -4.115,-1.844 -4.115,-4.115c0,-2.271 1.844,-4.115 4.115,-4.115Z"
                transform="translate(29 25)"/>

                ' An executed step gets a check mark. A pending step keeps the pin icon only when
                ' the previous step was executed, so the pin marks the current step. For example,
                ' Executed = T, T, F, F draws check, check, pin, nothing.
                If marks(i).Executed Then
                    CirclePointer = _
        <path xmlns="http://www.w3.org/2000/svg" d="M10 40 l15 0 l0 -30 " transform="translate(45 5) rotate(45)"/>
                ElseIf Not lastStepDone Then
                    CirclePointer = Nothing
                End If

                ' Must be updated after the icon choice, because the check above reads the
                ' previous step's state.
                lastStepDone = marks(i).Executed

                'Draw the mark
                Svg.Add(New XElement(ns + "g",
                                     New XAttribute("transform", $"translate({x},25)"),
                                     New XAttribute("class", $"stage{If(marks(i).Executed, " exec", String.Empty)}"),
                                     LinePointer,
                                     New XElement(ns + "circle",
                                                  New XAttribute("r", "40"),
                                                  New XAttribute("cx", "40"),
                                                  New XAttribute("cy", "40")),
                                     CirclePointer,
                                     DrawTitle(marks(i).Name),
                                     DrawDetails(marks(i), reusable)))

                'Fix the svg width based on the end of the last circle
                width = Math.Max(width, x + 161)
            Next
        End If


        ' The viewBox matches the width attribute, so the drawing is not scaled. The height is
        ' fixed at 200 for circle, title and detail box.
        Svg.Add(New XAttribute("viewBox", $"0 0 {width} 200"))
        Svg.Add(New XAttribute("width", width))
        Svg.Add(New XAttribute("height", "200"))

        Return Svg
    End Function

    ''' <summary>
    ''' Wraps a title into lines that measure at most 230 wide, measured with GDI+ at Segoe UI 20 on
    ''' a scratch bitmap. Text that already fits is returned as a single-element array.
    ''' </summary>
    Private Function BreakLines(text As String) As String()
        Dim width As Integer = 230
        Dim result As String() = {text}
        Using bmp As New Bitmap(50, 50)
            Using font As New Drawing.Font("Segoe UI", 20)
                Using g As Graphics = Graphics.FromImage(bmp)
                    Dim size As Single = g.MeasureString(text, font).Width

                    If size > width Then
                        'break the text in words
                        Dim words As String() = System.Text.RegularExpressions.Regex.Split(text.Trim(), "\s+")

                        'a list of lines
                        Dim lines As New List(Of String)

                        'walk through the words
                        For i = 0 To words.Length - 1

                            'the current line
                            Dim Line As String = words(i)

                            'size of the line
                            size = g.MeasureString(Line, font).Width
                            ' A single word wider than the limit is cut one character at a time
                            ' until it measures 200 or less, then gets "..." and takes a line of
                            ' its own.
                            If size > width Then
                                While g.MeasureString(Line, font).Width > (width - 30)
                                    Line = Line.Substring(0, Line.Length - 1)
                                End While
                                lines.Add($"{Line}...")
                                Continue For
                            End If

                            'add more words 
                            While size < (width - 50) AndAlso
                        i < words.Length - 1 AndAlso
                        (g.MeasureString(" " & words(i + 1), font).Width + size) < width
                                ' Greedy fill: the next word is appended while the line is under
                                ' 180 wide and adding it would stay under 230. Advancing i here
                                ' consumes that word, so the For loop skips it.
                                i += 1
                                Line &= $" {words(i)}"
                                size = g.MeasureString(Line, font).Width
                            End While
                            lines.Add(Line)
                        Next

                        ' Replaces the single-element default only when wrapping was needed.
                        result = lines.ToArray()
                    End If
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Builds the step title below its circle. A null or blank name yields an empty text element.
    ''' </summary>
    Private Function DrawTitle(text As String) As XElement
        Dim lines As New List(Of XElement)

        If Not String.IsNullOrWhiteSpace(text) Then
            Dim _lines = BreakLines(text)
            For i = 0 To _lines.Length - 1
                ' Each line restarts at x 0 and sits 20 units lower than the previous one. With
                ' the CSS text-anchor middle and the translate of 40, the lines are centred under
                ' the circle's centre.
                lines.Add(New XElement(ns + "tspan",
                                    New XAttribute("x", "0"),
                                    New XAttribute("y", $"{i * 20}"),
                                    _lines(i)))
            Next
        End If

        'draw the text
        Return New XElement(ns + "text",
                            New XAttribute("transform", "translate(40,95)"),
                            lines)
    End Function

    ''' <summary>
    ''' Returns the detail box only for executed steps that have an executor or an execution date;
    ''' all other steps get Nothing. The box is hidden by the .detail CSS rule unless the hover rule
    ''' added in Generate applies.
    ''' </summary>
    Private Function DrawDetails(mark As StepInfo, reusable As IList(Of String)) As XElement
        If mark.Executed AndAlso (Not String.IsNullOrWhiteSpace(mark.Executor) OrElse mark.ExecutionDate IsNot Nothing) Then
            Dim result = _
            <g xmlns="http://www.w3.org/2000/svg" class="detail" transform="translate(13 120)">
                    <rect class="box" width="10" height="10" transform="translate(21,-2) rotate(45, 5, 5)"/>
                </g>
            Dim box = <rect xmlns="http://www.w3.org/2000/svg" class="box" height="55"/>

            Dim date_ = mark.ExecutionDate.ToString()
            ' Box width is estimated at 8 units per character of the longer string, plus 15. For
            ' example, a 12-character executor and a 19-character date give 19 * 8 + 15 = 167.
            Dim width = Math.Max(If(mark.Executor, String.Empty).Length, date_.Length) * 8 + 15
            Dim moveUserRightBy = 10
            Dim user = DefaultGPSProvider.GetUserImage(mark.ExecutorId, reusable)

            result.Add(box)

            ' When a user image is returned, the box widens by 50 and the text shifts right by 50
            ' to make room for it.
            If user IsNot Nothing Then
                width += 50
                moveUserRightBy += 50
                result.Add(user)
            End If

            ' The width is set after the box has been added, because it depends on whether a user
            ' image was found; the box already in the group receives the attribute.
            box.Add(New XAttribute("width", width))

            result.Add(New XElement(ns + "text",
                                    New XAttribute("transform", $"translate({moveUserRightBy} 23)"),
                                    New XElement(ns + "tspan",
                                                 New XAttribute("class", "user"),
                                                 mark.Executor),
                                    New XElement(ns + "tspan",
                                                 New XAttribute("x", "0"),
                                                 New XAttribute("y", "20"),
                                                 date_)))

            Return result
        End If

        ' Returning Nothing means the XElement constructor in GenerateSVG simply adds no detail
        ' content for this step.
        Return Nothing
    End Function
End Class
