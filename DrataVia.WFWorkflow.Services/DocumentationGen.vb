' Builds an HTML documentation page for one workflow process. LoadContent stores the process in
' ProcessoInfo, then appends sections in a fixed order: header, steps, roles, images, markers and
' dependencies. Each section is a self-contained table, and every section builder reads the shared
' ProcessoInfo field, so LoadContent has to set it before any of them run. Activity modules that
' implement IWFLDocumentation are loaded by reflection and cached in loadedModules, so the marker
' and dependency sections reuse one instance per module id. The assembled text is finally
' re-parsed by HtmlAgilityPack and serialized again, and that serialization is what callers
' receive.
Imports HtmlAgilityPack
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports DrataVia.Objects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Estatisticas
Imports DrataVia.WFWorkflow.Objects.ViewModels

Public Class DocumentationGen

    ''' <summary>
    ''' Role aggregate used only by GetRolesInfo: one entry per access identifier, with Papeis
    ''' collecting every responsibility message in which that identifier was found.
    ''' </summary>
    Private Class FuncoesGrupo
        ''' <summary>
        ''' Raw identifier taken from a ';'-separated access list; it is the merge key in
        ''' AddRoleDescription, the first sort key, and the input GetRoleType classifies by prefix.
        ''' </summary>
        Public Identificador As String
        ''' <summary>
        ''' Display name produced by GetAccessListNames, so it is already HTML-encoded and is
        ''' written without further encoding.
        ''' </summary>
        Public Nome As String
        ''' <summary>
        ''' Holds already formatted messages whose step names were encoded when built, so
        ''' GetRoleNames writes them raw.
        ''' </summary>
        Public Papeis As New List(Of String)
    End Class

    ''' <summary>
    ''' Set by LoadContent and read by every private section builder; those builders assume it is
    ''' non-null with a nonzero Id, which LoadContent guarantees before calling them.
    ''' </summary>
    Private Property ProcessoInfo As Objects.Processo
    ''' <summary>
    ''' Keyed by module id; a Nothing value records that the module's type does not implement
    ''' IWFLDocumentation, so later activities of that module skip reflection entirely. The cache
    ''' lives as long as this instance.
    ''' </summary>
    Private loadedModules As New Dictionary(Of Integer, Object)

    ''' <summary>
    ''' Gera a documentação do processo em HTML com informações automáticas
    ''' </summary>
    Public Function LoadContent(processId As Integer) As String
        ' A missing process, or one returned with Id 0, produces only the not-found glossary text
        ' and none of the sections.
        ProcessoInfo = Processo.GetInfo(processId)
        Dim docBuilder As New StringBuilder
        If ProcessoInfo Is Nothing OrElse ProcessoInfo.Id = 0 Then
            docBuilder.AppendLine(MngGlossary.GetText("docnofound"))
            Return docBuilder.ToString
        End If

        ' The order of these appends is the order of the sections in the final page.
        docBuilder.AppendLine(GetProcessInfo())
        docBuilder.AppendLine(GetStepInfo())
        docBuilder.AppendLine(GetRolesInfo())
        docBuilder.AppendLine(GetProcessImages())
        docBuilder.AppendLine(GetProcessMarkers())
        docBuilder.AppendLine(GetProcessDependencies())

        'Sanity Check
        Dim oHDoc As New HTMLAgilityPack.HtmlDocument
        ' These options make the parser correct badly nested tags and close tags still open at the
        ' end, so the saved output is normalized markup.
        oHDoc.OptionCheckSyntax = True
        oHDoc.OptionWriteEmptyNodes = True
        oHDoc.OptionFixNestedTags = True
        oHDoc.OptionAutoCloseOnEnd = True
        ' The assembled text goes through the library's HTMLEncodeChars before parsing, so the
        ' parser sees that transformed text rather than the raw builder contents.
        oHDoc.LoadHtml(DrataVia.Library.Text.HTMLEncodeChars(docBuilder.ToString))
        Dim teste = oHDoc.ToString()

        ' The result is the parser's serialization of the repaired DOM, not the text assembled
        ' above.
        Dim output As New StringBuilder()
        Using writer As New StringWriter(output)
            oHDoc.Save(writer)
        End Using
        Return output.ToString()
        'Fim da checagem.
    End Function

    ''' <summary>
    ''' Header table with the title (name and id), an optional description, the process managers (a
    ''' label row, then the same names in a full-width row), and the creator and last editor with
    ''' their dates. A blank value gets a red border and a red label as a visible gap marker.
    ''' </summary>
    Private Function GetProcessInfo() As String
        Dim infoVal As String = String.Empty
        Dim docBuilder As New StringBuilder

        docBuilder.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        docBuilder.AppendLine("<colgroup><col /><col /></colgroup>")
        docBuilder.AppendLine("<tbody>")

        docBuilder.AppendLine("<tr style=""height:30px;background-color:dimgray;color:#ffffff;text-align:center;font-size:20pt;"">")
        docBuilder.AppendFormat("<td colspan=""2""><h1 style=""background-color:dimgray;color:#ffffff;text-align:center;font-size:20pt;width:100%;"">{0} - [{1}]</h1></td>", HtmlText(ProcessoInfo.Nome), ProcessoInfo.Id)
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        If Not String.IsNullOrWhiteSpace(ProcessoInfo.Descricao) Then
            docBuilder.AppendLine("<tr>")
            docBuilder.AppendFormat("<td colspan=""2""><span style=""margin-left:10px;"">{0}</span></td>", HtmlText(ProcessoInfo.Descricao))
            docBuilder.AppendLine()
            docBuilder.AppendLine("</tr>")
        End If

        docBuilder.AppendLine("<tr>")
        ' infoVal is reused by the next row, so both manager rows show the same value and share
        ' the same red or normal styling.
        infoVal = GetAccessListNames(ProcessoInfo.Gestores)
        If String.IsNullOrWhiteSpace(infoVal) Then
            docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;border: 1px red solid;""><span style=""margin-left:10px;color:red;"">{1}:</span></td><td>{0}</td>", String.Empty, MngGlossary.GetText("managers"))
        Else
            docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:10px;"">{1}:</span></td><td>{0}</td>", infoVal, MngGlossary.GetText("managers"))
        End If
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        docBuilder.AppendLine("<tr>")
        If String.IsNullOrWhiteSpace(infoVal) Then
            docBuilder.AppendFormat("<td colspan=""2"" style=""border: 1px red solid;""><div style=""margin-left:20px;"">{0}</div></td>", String.Empty)
        Else
            docBuilder.AppendFormat("<td colspan=""2""><div style=""margin-left:20px;"">{0}</div></td>", infoVal)
        End If
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        docBuilder.AppendLine("<tr>")
        ' GetUserName returns "N/A" for an unknown user, so the red branch is reached only when
        ' the user exists but the encoded full name is blank.
        infoVal = GetUserName(ProcessoInfo.UsuCriador)
        If String.IsNullOrWhiteSpace(infoVal) Then
            docBuilder.AppendFormat("<td colspan=""2"" style=""border: 1px red solid;""><span style=""margin-left:10px;color:red;"">{0}</span></td>", String.Format(MngGlossary.GetText("doccreate"), String.Empty, ProcessoInfo.Criacao.Value.ToShortDateString))
        Else
            docBuilder.AppendFormat("<td colspan=""2""><span style=""margin-left:10px;"">{0}</span></td>", String.Format(MngGlossary.GetText("doccreate"), infoVal, ProcessoInfo.Criacao.Value.ToShortDateString))
        End If
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        docBuilder.AppendLine("<tr>")
        infoVal = GetUserName(ProcessoInfo.UsuAlterador)
        If String.IsNullOrWhiteSpace(infoVal) Then
            docBuilder.AppendFormat("<td colspan=""2"" style=""border: 1px red solid;""><span style=""margin-left:10px;color:red;"">{0}</span></td>", String.Format(MngGlossary.GetText("docalter"), String.Empty, ProcessoInfo.Alteracao.Value.ToShortDateString))
        Else
            docBuilder.AppendFormat("<td colspan=""2""><span style=""margin-left:10px;"">{0}</span></td>", String.Format(MngGlossary.GetText("docalter"), infoVal, ProcessoInfo.Alteracao.Value.ToShortDateString))
        End If
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        docBuilder.AppendLine("</tbody>")
        docBuilder.AppendLine("</table>")
        docBuilder.AppendLine("<br />")
        Return docBuilder.ToString()
    End Function

    ''' <summary>
    ''' Steps section with one block per step in the order Domain.EtapaProcesso.List returns them.
    ''' Each block holds the name, the node description, stats and SLA, responsible access with its
    ''' expanded users, managers with their users, and the decision names.
    ''' </summary>
    Private Function GetStepInfo() As String
        Dim infoVal As String = String.Empty
        Dim docBuilder As New StringBuilder

        docBuilder.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        docBuilder.AppendLine("<colgroup><col /><col /></colgroup>")
        docBuilder.AppendLine("<tbody>")

        docBuilder.AppendLine("<tr>")
        docBuilder.AppendFormat("<td colspan=""2""><h2 style=""border:1px solid dimgray;text-align:center;font-size:16pt;"">{0}</h2></td>", MngGlossary.GetText("wfsteps"))
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        Dim itemStyle As String = String.Empty
        ' Starts at 0 and is advanced once per step by GetItemStyle, so the first step is white,
        ' the second grey, and so on.
        Dim rowCounter As Integer
        For Each etapaProc As Objects.EtapaProcesso In Domain.EtapaProcesso.List(ProcessoInfo.Id, Nothing)
            ' The style is computed once per step, so every row of that step shares one
            ' background.
            itemStyle = GetItemStyle(rowCounter)
            docBuilder.Append(GetTRTag(itemStyle))
            docBuilder.AppendFormat("<td colspan=""2""><h3 style=""margin-left:10px;font-size:14pt;{1};"">{0}</h3></td>", HtmlText(etapaProc.Nome), itemStyle)
            docBuilder.AppendLine("</tr>")

            Dim nodeInfo As Objects.Node = Domain.Node.GetInfo(etapaProc.PartId)
            ' The description row is left out when the node is not found or its description is
            ' blank.
            If nodeInfo Is Nothing = False AndAlso Not String.IsNullOrWhiteSpace(nodeInfo.Description) Then
                docBuilder.Append(GetTRTag(itemStyle))
                docBuilder.AppendFormat("<td colspan=""2""><span style=""margin-left:20px;"">{0}</span></td>", HtmlText(nodeInfo.Description))
                docBuilder.AppendLine("</tr>")
            End If

            ' Adds an average-time row only when statistics exist; the SLA row is always added,
            ' showing the undefined text when no SLA applies.
            docBuilder.Append(LoadStatsAndSLA(etapaProc.Id, itemStyle))

            docBuilder.Append(GetTRTag(itemStyle))
            ' Acesso may be a step reference such as "ET42", which GetAccessListNames renders as
            ' "executors of step X" text instead of group names.
            infoVal = GetAccessListNames(etapaProc.Acesso)
            If String.IsNullOrWhiteSpace(infoVal) Then
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;border: 1px red solid;""><span style=""margin-left:20px;color:red;"">{1}:</span></td><td>{0}</td>", String.Empty, MngGlossary.GetText("docresp"))
            Else
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{1}:</span></td><td>{0}</td>", infoVal, MngGlossary.GetText("docresp"))
            End If
            docBuilder.AppendLine("</tr>")

            docBuilder.Append(GetTRTag(itemStyle))
            ' Expands the access list into the individual users behind it, shown as a bulleted
            ' list.
            infoVal = GetAllUsers(etapaProc.Acesso)
            If String.IsNullOrWhiteSpace(infoVal) Then
                docBuilder.AppendFormat("<td colspan=""2""><div style=""margin-left:30px;"">{0}</div></td>", String.Empty)
            Else
                docBuilder.AppendFormat("<td colspan=""2""><div style=""margin-left:30px;"">{0}</div></td>", infoVal)
            End If
            docBuilder.AppendLine("</tr>")

            docBuilder.Append(GetTRTag(itemStyle))
            infoVal = GetAccessListNames(etapaProc.Gestores)
            If String.IsNullOrWhiteSpace(infoVal) Then
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;border: 1px red solid;""><span style=""margin-left:20px;color:red;"">{1}:</span></td><td>{0}</td>", String.Empty, MngGlossary.GetText("managers"))
            Else
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{1}:</span></td><td>{0}</td>", infoVal, MngGlossary.GetText("managers"))
            End If
            docBuilder.AppendLine("</tr>")

            docBuilder.Append(GetTRTag(itemStyle))
            infoVal = GetAllUsers(etapaProc.Gestores)
            If String.IsNullOrWhiteSpace(infoVal) Then
                docBuilder.AppendFormat("<td colspan=""2"" style=""border: 1px red solid;""><div style=""margin-left:30px;"">{0}</div></td>", String.Empty)
            Else
                docBuilder.AppendFormat("<td colspan=""2""><div style=""margin-left:30px;"">{0}</div></td>", infoVal)
            End If
            docBuilder.AppendLine("</tr>")

            docBuilder.Append(GetTRTag(itemStyle))
            ' The decisions row is always emitted, even when the step has no decisions and the
            ' list is empty.
            docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{1}:</span></td><td>{0}</td>", GetStepDecisions(etapaProc.Id), MngGlossary.GetText("decisions"))
            docBuilder.AppendLine("</tr>")
        Next

        docBuilder.AppendLine("</tbody>")
        docBuilder.AppendLine("</table>")
        docBuilder.AppendLine("<br />")

        Return docBuilder.ToString
    End Function

    ''' <summary>
    ''' Roles section: gathers identifiers from the process managers and from each step's access and
    ''' managers lists, merges them per identifier, and emits one block per identifier listing every
    ''' responsibility it holds.
    ''' </summary>
    Private Function GetRolesInfo() As String
        'Avalia cada uma das etapas e verifica as funções/grupos envolvidos no Acesso/Gestão
        Dim rolesList As New List(Of FuncoesGrupo)
        Dim groupList As New List(Of String)

        ' Splitting "12;U5;" gives "12", "U5" and "", and AddRoleDescription skips the blank piece
        ' left by the trailing separator.
        groupList.AddRange(ProcessoInfo.Gestores.Split(";"))
        ' The process-owner message is added first, so each role's Papeis lists ownership before
        ' any step responsibilities, which follow in step listing order.
        AddRoleDescription(rolesList, groupList, MngGlossary.GetText("processowner"))

        For Each etapaProc As Objects.EtapaProcesso In Domain.EtapaProcesso.List(ProcessoInfo.Id, Nothing)
            groupList = New List(Of String)
            groupList.AddRange(etapaProc.Acesso.Split(";"))
            ' The step name is encoded here because Papeis messages are later written without
            ' encoding.
            AddRoleDescription(rolesList, groupList, String.Format(MngGlossary.GetText("docrespstep"), HtmlText(etapaProc.Nome)))

            groupList = New List(Of String)
            groupList.AddRange(etapaProc.Gestores.Split(";"))
            AddRoleDescription(rolesList, groupList, String.Format(MngGlossary.GetText("docstepman"), HtmlText(etapaProc.Nome)))
        Next

        Dim docBuilder As New StringBuilder
        docBuilder.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        docBuilder.AppendLine("<colgroup><col /><col /></colgroup>")
        docBuilder.AppendLine("<tbody>")
        docBuilder.AppendLine("<tr>")
        docBuilder.AppendFormat("<td colspan=""2""><h2 style=""border:1px solid dimgray;text-align:center;font-size:16pt;"">{0}</h2></td>", MngGlossary.GetText("docroles"))
        docBuilder.AppendLine()
        docBuilder.AppendLine("</tr>")

        Dim itemStyle As String = String.Empty
        Dim rowCounter As Integer
        Dim infoVal As String = String.Empty
        ' Sorts by identifier string and then by name; for example "12", "2", "P3" and "U5" come
        ' out in that order, so groups, role groups and users cluster by prefix.
        For Each etapaProc In rolesList.Select(Function(f) f).OrderBy(Function(f) f.Identificador).ThenBy(Function(f) f.Nome)
            itemStyle = GetItemStyle(rowCounter)
            docBuilder.Append(GetTRTag(itemStyle))
            ' Nome was encoded in AddRoleDescription, so it is not encoded again here.
            docBuilder.AppendFormat("<td><h3 style=""margin-left:10px;font-size:14pt;{1};"">{0}</h3></td>", etapaProc.Nome, itemStyle)
            ' Second column shows the identifier's category in parentheses, or nothing when no
            ' prefix rule matches.
            docBuilder.AppendFormat("<td><span style=""font-size:9pt;{1};"">{0}</span></td>", GetRoleType(etapaProc.Identificador), itemStyle)
            docBuilder.AppendLine("</tr>")

            docBuilder.Append(GetTRTag(itemStyle))
            infoVal = GetRoleNames(etapaProc.Papeis)
            If String.IsNullOrWhiteSpace(infoVal) Then
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;border: 1px red solid;""><span style=""margin-left:20px;color:red;"">{1}:</span></td><td>{0}</td>", String.Empty, MngGlossary.GetText("docactions"))
            Else
                docBuilder.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{1}:</span></td><td>{0}</td>", infoVal, MngGlossary.GetText("docactions"))
            End If
            docBuilder.AppendLine("</tr>")
        Next

        docBuilder.AppendLine("</tbody>")
        docBuilder.AppendLine("</table>")
        docBuilder.AppendLine("<br />")

        Return docBuilder.ToString
    End Function

    ''' <summary>
    ''' Merges identifiers into listaFuncoes. The first occurrence creates an entry and resolves its
    ''' display name once; later occurrences only append the message.
    ''' </summary>
    Private Sub AddRoleDescription(ByRef listaFuncoes As List(Of FuncoesGrupo), gruposAcesso As List(Of String), mensagem As String)
        For Each grupoAcesso In gruposAcesso
            If String.IsNullOrWhiteSpace(grupoAcesso) Then
                Continue For
            End If

            ' Matching is on the raw identifier, so a group that appears in several lists
            ' accumulates all their messages, and a group listed twice in one list gets the same
            ' message twice.
            Dim etapaRole = listaFuncoes.Where(Function(f) f.Identificador = grupoAcesso).Select(Function(f) f).FirstOrDefault
            If etapaRole Is Nothing Then
                etapaRole = New FuncoesGrupo()
                etapaRole.Identificador = grupoAcesso
                ' Called with a single identifier, so an "ET" reference produces the
                ' step-execution wording rather than a group name.
                etapaRole.Nome = GetAccessListNames(grupoAcesso)
                etapaRole.Papeis.Add(mensagem)
                listaFuncoes.Add(etapaRole)
            Else
                etapaRole.Papeis.Add(mensagem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Images section with a literal heading. Each preview from GPS.ListPreviewURLs contributes its
    ''' name and its first link's URL as an image; previews with no links or a blank first URL are
    ''' skipped.
    ''' </summary>
    Private Function GetProcessImages() As String
        Dim result As New StringBuilder
        result.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        result.AppendLine("<colgroup><col /><col /></colgroup>")
        result.AppendLine("<tbody>")
        result.AppendLine("<tr>")
        result.AppendLine("<td colspan=""2""><h2 style=""border:1px solid dimgray;text-align:center;font-size:16pt;"">Imagens</h2></td>")
        result.AppendLine("</tr>")

        For Each refImgView As GPSView In GPS.ListPreviewURLs(ProcessoInfo.Id, 0, True)
            If refImgView.Links Is Nothing = False AndAlso refImgView.Links.Count <> 0 AndAlso Not String.IsNullOrWhiteSpace(refImgView.Links(0).Url) Then
                result.AppendFormat("<tr><td><h3 style=""text-align:center;font-size:14pt;"">{0}</h3></td></tr>", HtmlText(refImgView.Name))
                result.AppendLine()
                ' The URL is HTML-encoded because it sits inside an attribute; an encoded "&amp;"
                ' is decoded back to "&" by the browser when it reads the src.
                result.AppendFormat("<tr><td><img src=""{0}"" /></td></tr>", HtmlText(refImgView.Links(0).Url))
                result.AppendLine()
                result.AppendLine("<tr><td>&nbsp;</td></tr>")
            End If
        Next

        result.AppendLine("</tbody>")
        result.AppendLine("</table>")
        result.AppendLine("<br />")

        Return result.ToString
    End Function

    ''' <summary>
    ''' Markers section grouped by marker name and then by value, with the described actions listed
    ''' under each value. When there are no markers it returns an empty string, so no table or
    ''' heading appears.
    ''' </summary>
    Private Function GetProcessMarkers() As String
        Dim markerInfos As IEnumerable(Of Objects.Marker) = Domain.Marker.List(ProcessoInfo.Id)
        If markerInfos Is Nothing OrElse markerInfos.Count = 0 Then
            Return String.Empty
        End If

        Dim result As New StringBuilder
        result.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        result.AppendLine("<colgroup><col /><col /></colgroup>")
        result.AppendLine("<tbody>")
        result.AppendLine("<tr>")
        result.AppendFormat("<td colspan=""2""><h2 style=""border:1px solid dimgray;text-align:center;font-size:16pt;"">{0}</h2></td>", MngGlossary.GetText("docmarkers"))
        result.AppendLine()
        result.AppendLine("</tr>")

        Dim itemStyle As String = String.Empty
        Dim rowCounter As Integer
        ' Names are sorted and then made distinct; each name takes the next alternating style, and
        ' its value rows reuse it.
        For Each mkrName In markerInfos.Select(Function(f) f.Nome).OrderBy(Function(f) f).Distinct
            itemStyle = GetItemStyle(rowCounter)
            result.Append(GetTRTag(itemStyle))
            result.AppendFormat("<td colspan=""2""><h3 style=""margin-left:10px!important;font-weight:bold;font-size:14pt;{1};"">{0}</h3></td>", HtmlText(mkrName), itemStyle)
            result.AppendLine("</tr>")

            ' With markers (A,1), (A,1), (A,2) and (B,1), name A shows values 1 and 2, B shows
            ' value 1, and A/1 lists two actions.
            For Each mkrValue In markerInfos.Where(Function(f) f.Nome = mkrName).Select(Function(f) f.Valor).OrderBy(Function(f) f).Distinct
                result.Append(GetTRTag(itemStyle))
                result.AppendFormat("<td colspan=""2""><h4 style=""margin-left:20px!important;font-size:12pt;{1};"">{0}</h4></td>", HtmlText(mkrValue), itemStyle)
                result.AppendLine("</tr>")

                result.Append(GetTRTag(itemStyle))
                result.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{0}:</span></td><td><ul>", MngGlossary.GetText("docactions"))
                result.AppendLine()
                ' Every marker matching both name and value adds one list item, so duplicate
                ' markers produce repeated lines.
                For Each mkrInfo In markerInfos.Where(Function(f) f.Nome = mkrName And f.Valor = mkrValue).Select(Function(f) f)
                    result.AppendFormat("<li>{0}</li>", GetMarkerDescription(mkrInfo))
                    result.AppendLine()
                Next
                result.AppendLine("</ul></td></tr>")

                result.Append(GetTRTag(itemStyle))
                ' Spacer row whose dashed bottom border separates one value group from the next.
                result.AppendFormat("<td colspan=""2"" style=""border-bottom:1px dashed dimgray;"">&nbsp;</td>", mkrValue, itemStyle)
                result.AppendLine("</tr>")
            Next
        Next

        result.AppendLine("</tbody>")
        result.AppendLine("</table>")
        result.AppendLine("<br />")

        Return result.ToString
    End Function

    ''' <summary>
    ''' Describes what a marker's component does. Atividade markers first ask the activity's module
    ''' through IWFLDocumentation; every other type uses a glossary template, most of them filled
    ''' with the node title.
    ''' </summary>
    Private Function GetMarkerDescription(markerInfo As Objects.Marker) As String
        'Caso seja um marker de componente do tipo ComponenteProcesso.Atividade , avalia se o componente implementa a IWFLDocumentation
        'se implementar irá aceitar a customização da descrição da ação, se não será usada a descrição padrão.
        Dim result As String
        ' The node is looked up by the marker's NodeId; its Title fills the templates in most
        ' branches below.
        Dim stepNode As Objects.Node = Domain.Node.GetInfo(markerInfo.NodeId)
        Select Case markerInfo.Componente
            Case ComponenteProcesso.Atividade
                ' Any exception from the activity lookup, module loading or GetDescription falls
                ' back to the default activity text, so one failing module does not stop the page.
                Try
                    Dim atvInfo As Objects.Atividade = Processo.Configuration.Atividade.GetInfo(markerInfo.IdComponente)
                    Dim loadedModule As Object = GetLoadedModule(atvInfo.ModuloId)
                    If loadedModule Is Nothing = False Then
                        ' The module's text is used as returned, without HTML encoding, so a
                        ' module may supply its own markup.
                        Dim tmpStepDesc As String = DirectCast(loadedModule, WFWorkflow.Objects.Interfaces.IWFLDocumentation).GetDescription(markerInfo.IdComponente)
                        If Not String.IsNullOrWhiteSpace(tmpStepDesc) Then
                            result = tmpStepDesc
                            ' Exit Select skips the default assignment below once the module has
                            ' supplied a non-blank description.
                            Exit Select
                        End If
                    End If
                    result = String.Format(MngGlossary.GetText("docatvexec"), HtmlText(stepNode.Title))
                Catch ex As Exception
                    result = String.Format(MngGlossary.GetText("docatvexec"), HtmlText(stepNode.Title))
                End Try
            Case ComponenteProcesso.Cancelar
                result = MngGlossary.GetText("doccancel")
            Case ComponenteProcesso.Decisao
                result = String.Format(MngGlossary.GetText("docdec"), HtmlText(stepNode.Title))
            Case ComponenteProcesso.Etapa
                result = String.Format(MngGlossary.GetText("docstep"), HtmlText(stepNode.Title))
            Case ComponenteProcesso.FimProcesso
                result = MngGlossary.GetText("docended")
            Case ComponenteProcesso.InicioProcesso
                result = MngGlossary.GetText("docstarted")
            Case ComponenteProcesso.Ligacao
                result = MngGlossary.GetText("docendpoint")
            Case ComponenteProcesso.ProcessoInicio
                result = String.Format(MngGlossary.GetText("docentry"), HtmlText(stepNode.Title))
            Case ComponenteProcesso.Retorno
                result = MngGlossary.GetText("docnoret")
            Case Else
                result = String.Format(MngGlossary.GetText("docexec"), HtmlText(stepNode.Title))
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Returns the cached documentation instance for a module, loading it on first use.
    ''' AssemblyInfo is split on '|': for "Mod.dll | Ns.Type" it loads bin\Mod.dll under the root
    ''' physical path and takes type Ns.Type, with both parts trimmed.
    ''' </summary>
    Private Function GetLoadedModule(moduloId As Integer) As Object
        If loadedModules.ContainsKey(moduloId) Then
            Return loadedModules.Item(moduloId)
        End If

        Dim moduloInfo As Objects.Modulo = Domain.Modulo.GetInfo(moduloId)
        Dim baseType As Type = System.Reflection.Assembly.LoadFrom(ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical + "bin\" + moduloInfo.AssemblyInfo.Split("|")(0).Trim).GetType(moduloInfo.AssemblyInfo.Split("|")(1).Trim)

        ' The interface is checked by name, and callers then cast the instance with DirectCast to
        ' WFWorkflow.Objects.Interfaces.IWFLDocumentation.
        If baseType.GetInterface("IWFLDocumentation") Is Nothing = False Then
            'Module loaded as expected.
            Dim result As Object = Activator.CreateInstance(baseType)
            loadedModules.Add(moduloId, result)
        Else
            ' Caching Nothing keeps later lookups from reloading a module known not to implement
            ' the interface. An exception thrown while loading adds nothing to the cache, so the
            ' next call tries again.
            loadedModules.Add(moduloId, Nothing)
        End If

        Return loadedModules.Item(moduloId)
    End Function

    ''' <summary>
    ''' Dependencies section: asks each activity's module for its external dependencies and shows
    ''' each distinct list once, headed by module title and activity name. When nothing is shown, a
    ''' placeholder row says there are no dependencies.
    ''' </summary>
    Private Function GetProcessDependencies() As String
        Dim result As New StringBuilder
        result.AppendLine("<table style=""border:none;padding:4px;width:100%;"">")
        result.AppendLine("<colgroup><col /><col /></colgroup>")
        result.AppendLine("<tbody>")
        result.AppendLine("<tr>")
        result.AppendFormat("<td colspan=""2""><h2 style=""border:1px solid dimgray;text-align:center;font-size:16pt;"">{0}</h2></td>", MngGlossary.GetText("docdep"))
        result.AppendLine()
        result.AppendLine("</tr>")

        Dim itemStyle As String = String.Empty
        Dim rowCounter As Integer

        Dim uniqueActions As New List(Of Integer)
        For Each atvInfo As Objects.Atividade In Domain.Atividade.List(ProcessoInfo.Id, "", "", Nothing)
            ' An exception for one activity is caught and swallowed, so that activity is simply
            ' left out.
            Try
                Dim loadedModule As Object = GetLoadedModule(atvInfo.ModuloId)
                If loadedModule Is Nothing = False Then
                    Dim listDep As List(Of String) = DirectCast(loadedModule, WFWorkflow.Objects.Interfaces.IWFLDocumentation).GetExternalDependencies(atvInfo.Id)
                    If listDep Is Nothing = False AndAlso listDep.Count > 0 Then
                        ' The dedup key is the hash of the items joined by "-": {"A","B"} becomes
                        ' "A-B". An identical list from another activity is skipped, while
                        ' {"B","A"} counts as a different list.
                        Dim uniqueCode As Integer = String.Join("-", listDep).GetHashCode
                        If uniqueActions.Contains(uniqueCode) Then
                            Continue For
                        Else
                            uniqueActions.Add(uniqueCode)
                        End If

                        ' The module is fetched again only to show its title in the heading.
                        Dim refModuleInfo As Objects.Modulo = Domain.Modulo.GetInfo(atvInfo.ModuloId)

                        ' rowCounter advances only here, so after the loop it equals the number of
                        ' dependency blocks emitted.
                        itemStyle = GetItemStyle(rowCounter)
                        result.Append(GetTRTag(itemStyle))
                        result.AppendFormat("<td colspan=""2""><h3 style=""margin-left:10px;font-size:14pt;{2};"">{1} :: {0}</h3></td>", HtmlText(atvInfo.Nome), HtmlText(refModuleInfo.Titulo), itemStyle)
                        result.AppendLine("</tr>")

                        result.Append(GetTRTag(itemStyle))
                        result.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{0}:</span></td><td><ul style=""list-style:none;"">", MngGlossary.GetText("docdep"))
                        result.AppendLine()
                        For i As Integer = 0 To listDep.Count - 1
                            result.AppendFormat("<li>{0}</li>", HtmlText(listDep.Item(i)))
                            result.AppendLine()
                        Next
                        result.AppendLine("</ul></td></tr>")
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        ' Zero means no activity produced a block, so the no-dependencies row is shown instead.
        If rowCounter = 0 Then
            result.AppendLine("<tr>")
            result.AppendFormat("<td colspan=""2""><h3 style=""margin-left:10px;font-size:14pt;"">{0}</h3></td>", MngGlossary.GetText("docnodep"))
            result.AppendLine()
            result.AppendLine("</tr>")
        End If

        result.AppendLine("</tbody>")
        result.AppendLine("</table>")
        result.AppendLine("<br />")

        Return result.ToString
    End Function

    ''' <summary>
    ''' Even counts give white and odd counts grey; the caller's counter is then incremented through
    ''' ByRef. A counter of 0 returns the white style and leaves 1, so the next call returns grey.
    ''' </summary>
    Private Function GetItemStyle(ByRef rowCount As Integer) As String
        Dim result As String
        If (rowCount Mod 2) = 0 Then
            result = "background-color:#FFFFFF;margin:5px;"
        Else
            result = "background-color:#EFEFEF;margin:5px;"
        End If
        rowCount += 1
        Return result
    End Function

    ''' <summary>
    ''' Looks the user up by the id's string form; an unknown user yields the literal "N/A",
    ''' otherwise the encoded full name.
    ''' </summary>
    Private Function GetUserName(userId As Integer) As String
        Dim refUser As User = AccessManagement.UserManager.GetUser(userId.ToString, False)
        If refUser Is Nothing Then
            Return "N/A"
        Else
            Return HtmlText(refUser.FullName)
        End If
    End Function

    ''' <summary>
    ''' A value starting with "ET" is a step reference: "ET42" loads step 42 and returns the
    ''' step-execution template with the encoded step name. Any other value is resolved by
    ''' Security.GetListNames and joined as "A / B". This prefix check is case-sensitive, unlike
    ''' GetRoleType.
    ''' </summary>
    Private Function GetAccessListNames(accessList As String) As String
        'Only activities are allowed setting an access as step on the process. But who uses this usefull feature are the developers.
        If accessList.StartsWith("ET") Then
            Dim tmpItem As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(CInt(accessList.Replace("ET", String.Empty)), Nothing)
            If tmpItem Is Nothing OrElse tmpItem.Id = 0 Then
                ' When the referenced step cannot be found, red italic error text is returned in
                ' place of a name.
                Return String.Format(String.Format("<span style=""color:red;font-style:italic;text-decoration: underline;"">{0}</span>", MngGlossary.GetText("docstepexecerr")))
            Else
                Return String.Format(MngGlossary.GetText("docstepexec"), String.Format("<span style=""font-style:italic;text-decoration: underline;"">{0}</span>", HtmlText(tmpItem.Nome)))
            End If
        End If
        ' Each name is encoded on its own before joining, so the " / " separators stay literal.
        Return String.Join(" / ", AccessManagement.Security.GetListNames(accessList).Select(Function(n) HtmlText(n)))
    End Function

    ''' <summary>
    ''' Decision names for one step, sorted by name, in an unbulleted list; a step without decisions
    ''' gives an empty list element.
    ''' </summary>
    Private Function GetStepDecisions(stepId As Integer) As String
        Dim result As New StringBuilder
        result.Append("<ul style=""list-style:none;"">")
        For Each deciInfo As Objects.Decisao In Domain.Decisao.List(stepId).Select(Function(d) d).OrderBy(Function(d) d.Nome)
            result.AppendFormat("<li><span style=""font-style:italic;text-decoration: underline;"">{0}</span></li>", HtmlText(deciInfo.Nome))
        Next
        result.Append("</ul>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Users come keyed by id, so each appears once; the list follows the dictionary's enumeration
    ''' order.
    ''' </summary>
    Private Function GetAllUsers(accessList As String) As String
        Dim result As New StringBuilder
        result.Append("<ul>")
        Dim userList As Dictionary(Of Integer, String) = Domain.Tools.Dados.GetAllUsers(accessList)
        For Each userId In userList.Keys
            result.AppendFormat("<li>{0}</li>", HtmlText(userList.Item(userId)))
        Next
        result.Append("</ul>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Messages are written raw because their dynamic parts were encoded when they were built.
    ''' </summary>
    Private Function GetRoleNames(roles As List(Of String)) As String
        Dim result As New StringBuilder
        result.Append("<ul>")
        For Each tmpRole In roles
            result.AppendFormat("<li>{0}</li>", tmpRole)
        Next
        result.Append("</ul>")
        Return result.ToString
    End Function

    ''' <summary>
    ''' Classifies an identifier in this order: numeric means group, a leading "u" means user, "p"
    ''' means role group, and "et" means step executors, all case-insensitive. "U17" gives the
    ''' lowercased user label in parentheses; an identifier matching none gives an empty string.
    ''' </summary>
    Private Function GetRoleType(identificador As String) As String
        If IsNumeric(identificador) Then Return String.Format("({0})", MngGlossary.GetText("attgroup").ToLower)
        If identificador.ToLower.StartsWith("u") Then Return String.Format("({0})", MngGlossary.GetText("docuser").ToLower)
        If identificador.ToLower.StartsWith("p") Then Return String.Format("({0})", MngGlossary.GetText("docrolegroup").ToLower)
        If identificador.ToLower.StartsWith("et") Then Return String.Format("({0})", MngGlossary.GetText("docstepusr").ToLower)
        Return String.Empty
    End Function

    ''' <summary>
    ''' The stats row appears only when statistics exist, while an SLA row is always produced,
    ''' falling back to the undefined text.
    ''' </summary>
    Private Function LoadStatsAndSLA(stepId As Integer, itemStyle As String) As String
        Dim result As New StringBuilder
        Dim tmpInfo As String

        tmpInfo = GetExecStats(stepId)
        If Not String.IsNullOrWhiteSpace(tmpInfo) Then
            result.Append(GetTRTag(itemStyle))
            result.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">{1}:</span></td><td>{0}</td>", tmpInfo, MngGlossary.GetText("docavgtime"))
            result.AppendLine("</tr>")
        End If

        tmpInfo = GetSLAInfo(stepId)
        If Not String.IsNullOrWhiteSpace(tmpInfo) Then
            result.Append(GetTRTag(itemStyle))
            result.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">SLA:</span></td><td>{0}</td>", tmpInfo)
            result.AppendLine("</tr>")
        Else

            result.Append(GetTRTag(itemStyle))
            result.AppendFormat("<td style=""font-weight:bold;width:230px;""><span style=""margin-left:20px;"">SLA:</span></td><td>{0}</td>", MngGlossary.GetText("docundef"))
            result.AppendLine("</tr>")

        End If

        Return result.ToString
    End Function

    ''' <summary>
    ''' A stepId of 0 means the whole process and uses process statistics; any other id uses that
    ''' step's detail. Both cover the last 400 days up to now and return Nothing when there is no
    ''' data.
    ''' </summary>
    Private Function GetExecStats(stepId As Integer) As String
        If stepId = 0 Then
            ' Takes the first statistics entry for the single process id passed.
            Dim processStats As Objects.Estatisticas.Processos = Listagens.Estatisticas.Processos(New List(Of Integer) From {ProcessoInfo.Id}, Now.AddDays(-400), Now).FirstOrDefault
            If processStats Is Nothing Then
                Return Nothing
            Else
                Return processStats.AverageFullFormatted
            End If
        Else
            Dim stepStats As Objects.Estatisticas.EtapaDetalhe = Listagens.Estatisticas.EtapasDetail(ProcessoInfo.Id, stepId, Now.AddDays(-400), Now).FirstOrDefault
            If stepStats Is Nothing Then
                Return Nothing
            Else
                Return stepStats.AverageFullFormatted
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses one SLA definition: among those with GeraAtraso set, the one with the lowest Ordem. It
    ''' reads the step config keys "SLA_{id}" (value) and "SLA_{id}_TYPE" (numeric TipoPrazo); for
    ''' an SLA with Id 3 these are "SLA_3" and "SLA_3_TYPE".
    ''' </summary>
    Private Function GetSLAInfo(stepId As Integer) As String
        'Avalia SLA apenas para a maior prioridades
        Dim slaBase As Objects.EtapaSla = Domain.EtapaSla.List.Where(Function(s) s.GeraAtraso).OrderBy(Function(s) s.Ordem).Select(Function(s) s).FirstOrDefault
        If slaBase Is Nothing Then
            Return Nothing
        End If
        If stepId = 0 Then
            ' Process-level calls (stepId 0) read the SLA configured on the process's initial
            ' step.
            stepId = ProcessoInfo.EtaInicial
        End If
        Dim tmpEtapa As Objects.EtapaProcesso = Domain.EtapaProcesso.GetInfo(stepId, Nothing)
        Dim slaListing As String = tmpEtapa.GetConfig(String.Format("SLA_{0}", slaBase.Id), String.Empty)
        Dim slaType As String = tmpEtapa.GetConfig(String.Format("SLA_{0}_TYPE", slaBase.Id), String.Empty)
        ' A missing value or type returns Nothing, which LoadStatsAndSLA shows as undefined.
        If String.IsNullOrWhiteSpace(slaListing) OrElse String.IsNullOrWhiteSpace(slaType) Then
            Return Nothing
        End If

        Dim slaTypeStr As String = String.Empty
        ' A leading "%%" marks a dynamic context expression; it selects the glossary variants for
        ' dynamic deadlines and triggers the formula lookup below.
        Dim useDynData = slaListing.StartsWith("%%")
        ' The type must be numeric for CShort. A value matching no case leaves slaTypeStr empty,
        ' the final String.Format then returns an empty string, and the caller shows the undefined
        ' SLA text.
        Select Case CType(CShort(slaType), TipoPrazo)
            Case TipoPrazo.Data
                If useDynData Then
                    slaTypeStr = MngGlossary.GetText("docddate")
                Else
                    slaTypeStr = MngGlossary.GetText("docdate")
                End If
            Case TipoPrazo.DataHoraCorte
                ' For DataHoraCorte, the glossary text depends on whether the value contains ":".
                If slaListing.Contains(":") Then
                    If useDynData Then
                        slaTypeStr = MngGlossary.GetText("docddue")
                    Else
                        slaTypeStr = MngGlossary.GetText("docdue")
                    End If
                ElseIf useDynData Then
                    slaTypeStr = MngGlossary.GetText("docddued")
                Else
                    slaTypeStr = MngGlossary.GetText("docdued")
                End If
            Case TipoPrazo.DiasCorridos
                If useDynData Then
                    slaTypeStr = MngGlossary.GetText("docddays")
                Else
                    slaTypeStr = MngGlossary.GetText("docdays")
                End If
            Case TipoPrazo.DiasUteis
                If useDynData Then
                    slaTypeStr = MngGlossary.GetText("docdwdays")
                Else
                    slaTypeStr = MngGlossary.GetText("docwdays")
                End If
            Case TipoPrazo.HorasCorridas
                If useDynData Then
                    slaTypeStr = MngGlossary.GetText("docdhours")
                Else
                    slaTypeStr = MngGlossary.GetText("dochours")
                End If
            Case TipoPrazo.HorasUteis
                If useDynData Then
                    slaTypeStr = MngGlossary.GetText("docdwhours")
                Else
                    slaTypeStr = MngGlossary.GetText("docwhours")
                End If
        End Select

        If useDynData Then
            'Is a dynamic formula, convert and be a happy body again!
            Dim formulaRes As String = Domain.Context.ContextManager.GetContextValueDescription(ProcessoInfo.Id, slaListing)
            If Not String.IsNullOrWhiteSpace(formulaRes) Then
                slaListing = formulaRes
            End If
            ' Dynamic values are italic and underlined to set them apart from fixed ones.
            slaListing = String.Format("<span style=""font-style:italic;text-decoration: underline;"">{0}</span>", HtmlText(slaListing))
        Else
            slaListing = HtmlText(slaListing)
        End If

        ' The glossary template receives the value as {0}; a DiasCorridos SLA with "5" fills the
        ' days template with "5".
        Return String.Format(slaTypeStr, slaListing)
    End Function

    ''' <summary>
    ''' Builds an opening row tag, adding the missing surrounding quotes to the style.
    ''' "background-color:#FFFFFF;margin:5px;" becomes &lt;tr
    ''' style="background-color:#FFFFFF;margin:5px;"&gt;, and a blank style gives a plain
    ''' &lt;tr&gt;.
    ''' </summary>
    Public Function GetTRTag(itemStyle As String) As String
        If String.IsNullOrWhiteSpace(itemStyle) Then
            Return "<tr>"

        ElseIf Not itemStyle.StartsWith("""") Then
            itemStyle = """" + itemStyle
        End If

        If Not itemStyle.EndsWith("""") Then
            itemStyle += """"
        End If

        Return String.Format("<tr style={0}>", itemStyle)
    End Function

    ''' <summary>
    ''' Used for text coming from data; glossary templates, prebuilt role messages and
    ''' module-supplied descriptions are inserted without it.
    ''' </summary>
    Private Shared Function HtmlText(value As String) As String
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function
End Class
