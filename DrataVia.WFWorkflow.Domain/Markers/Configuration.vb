' Stores and loads marker-list settings as XML text under the "MARKERLIST" config type, keyed by
' content id, and builds the fields a user can pick for a set of processes. Loading goes through
' GetConfig(String), which reads root attributes and the CAMPO, FILTRO and PROCESSO elements with
' forgiving Read* helpers. Saving goes the other way through GetConfig(Configuracao) and the
' ToXElement(s) overloads, so attribute names must match on both sides. SaveInfo and DeleteInfo
' update ItemCache.Observers before they touch the store. The Marcador region joins three field
' sets: markers shared by every process, fixed item fields, and context data paths shared by every
' process.
#Region "Imports"

Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports DrataVia.Library.ContextManagement

#End Region

Namespace Markers

    ''' <summary>
    ''' The module keeps no fields of its own, so all state lives in the LorvavexConfig store and in
    ''' ItemCache.Observers.
    ''' </summary>
    Friend Module Configuration

#Region "Configuração"

        ''' <summary>
        ''' A missing record or blank ConfigData gives the default config instead of Nothing. Stored
        ''' text that is not valid XML makes XElement.Parse throw, and the error reaches the caller.
        ''' </summary>
        Public Function GetInfo(contentId As Integer) As Configuracao
            Dim zc = LorvavexConfig.GetInfo("MARKERLIST", contentId)
            If zc Is Nothing OrElse String.IsNullOrWhiteSpace(zc.ConfigData) Then
                Return GetEmptyConfig()
            Else
                Return GetConfig(zc.ConfigData)
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty sequence, when no marker-list configs exist. Otherwise it
        ''' returns one parsed Configuracao per stored item, in the order the store gives them.
        ''' </summary>
        Public Function List() As IEnumerable(Of Configuracao)
            Dim items = LorvavexConfig.List("MARKERLIST")
            If items Is Nothing OrElse Not items.Any Then
                Return Nothing
            Else
                Dim configs As New List(Of Configuracao)
                For Each item In items
                    configs.Add(GetConfig(item.ConfigData))
                Next
                Return configs
            End If
        End Function

        ''' <summary>
        ''' Returns the raw XML exactly as stored, or an empty string when there is none.
        ''' DeserializeConfig turns that empty string back into the default config.
        ''' </summary>
        Public Function GetSerializedConfig(contentId As Integer) As String
            Dim zc = LorvavexConfig.GetInfo("MARKERLIST", contentId)
            If zc Is Nothing OrElse String.IsNullOrWhiteSpace(zc.ConfigData) Then
                Return String.Empty
            Else
                Return zc.ConfigData
            End If
        End Function

        ''' <summary>
        ''' Blank text follows the same default path as GetInfo, so a round trip through
        ''' GetSerializedConfig gives the same result as GetInfo.
        ''' </summary>
        Public Function DeserializeConfig(configInfo As String) As Configuracao
            If String.IsNullOrWhiteSpace(configInfo) Then
                Return GetEmptyConfig()
            Else
                Return GetConfig(configInfo)
            End If
        End Function

        ''' <summary>
        ''' Default config: no processes, no filters and the three built-in columns. Every other
        ''' property keeps whatever value a new Configuracao has.
        ''' </summary>
        Private Function GetEmptyConfig() As Configuracao
            Dim cfg As New Configuracao
            cfg.Processos = New List(Of Integer)
            cfg.Campos = GetCampos()
            cfg.Filtros = New List(Of FiltroListagem)
            Return cfg
        End Function

        ''' <summary>
        ''' The observer cache is updated before the XML is written. ConfigId and the ContentId
        ''' attribute inside the XML both come from configInfo.ContentId, so the record key and the
        ''' embedded id agree.
        ''' </summary>
        Public Sub SaveInfo(configInfo As Configuracao)
            ItemCache.Observers.Update(configInfo)
            Dim zc = New Objects.LorvavexConfig With {
                .ConfigType = "MARKERLIST",
                .ConfigData = GetConfig(configInfo),
                .ConfigId = configInfo.ContentId
            }
            LorvavexConfig.SaveInfo(zc)
        End Sub

        ''' <summary>
        ''' The observer cache entry is removed first, then the stored record under the same type
        ''' and id.
        ''' </summary>
        Public Sub DeleteInfo(contentId As Integer)
            ItemCache.Observers.Delete(contentId)
            LorvavexConfig.DeleteInfo("MARKERLIST", contentId)
        End Sub

#End Region

#Region "Campos"

        Private Function GetText(itemKey As String) As String
            Return MngGlossary.GetText(itemKey)
        End Function

        ''' <summary>
        ''' Labels are looked up in the glossary on each call. Ordem values are 1, 2 and 5, and the
        ''' process id column has Mostrar False, so it is part of the config but hidden.
        ''' </summary>
        Private Function GetCampos() As List(Of CampoListagem)
            Dim campos As New List(Of CampoListagem)
            campos.Add(New CampoListagem With {.Identificador = "ITEM:ITEMID", .NomeCampo = $"ITEM:{GetText("id")}", .Ordem = 1, .Default = True, .TituloCampo = GetText("id"), .Tooltip = GetText("itemid")})
            campos.Add(New CampoListagem With {.Identificador = "ITEM:ITEMNAME", .NomeCampo = $"ITEM:{GetText("name")}", .Ordem = 2, .Default = True, .TituloCampo = GetText("name"), .Tooltip = GetText("itemname")})
            campos.Add(New CampoListagem With {.Identificador = "ITEM:PROCESSOID", .NomeCampo = $"ITEM:{GetText("processid")}", .Ordem = 5, .Default = True, .Mostrar = False, .TituloCampo = GetText("processid"), .Tooltip = GetText("processid")})
            Return campos
        End Function

#End Region

#Region "Mapeamento"

        ''' <summary>
        ''' Each root attribute is read on its own, so a missing or invalid one takes the helper
        ''' default (0, False or empty) rather than failing. For example, &lt;MARKERLIST
        ''' PageSize="20" SortField="Nome"/&gt; gives PageSize 20, SortField "Nome", AllowSort False
        ''' and, through the check below, TituloGrafico True. MostrarTabela is read from the
        ''' attribute "MostrarListagem", the same name the writer uses.
        ''' </summary>
        Private Function GetConfig(configValues As String) As Configuracao
            Dim xconfig As XElement = XElement.Parse(configValues)
            If xconfig IsNot Nothing Then
                Dim cfg = New Configuracao With {
                    .TabelaTotais = ReadBoolean(xconfig, "TabelaTotais"),
                    .AddPct = ReadBoolean(xconfig, "AddPct"),
                    .AllowExport = ReadBoolean(xconfig, "AllowExport"),
                    .AllowSort = ReadBoolean(xconfig, "AllowSort"),
                    .AlturaGrafico = ReadInteger(xconfig, "AlturaGrafico"),
                    .BindListOnLoad = ReadBoolean(xconfig, "BindListOnLoad"),
                    .BindOnLoad = ReadBoolean(xconfig, "BindOnLoad"),
                    .CarregarAgrupamento = ReadBoolean(xconfig, "CarregarAgrupamento"),
                    .Grafico = ReadInteger(xconfig, "Grafico"),
                    .LarguraGrafico = ReadInteger(xconfig, "LarguraGrafico"),
                    .TituloGrafico = ReadBoolean(xconfig, "TituloGrafico"),
                    .MostrarTabela = ReadBoolean(xconfig, "MostrarListagem"),
                    .PageSize = ReadInteger(xconfig, "PageSize"),
                    .PopUpType = ReadInteger(xconfig, "PopUpType"),
                    .TipoListagem = ReadString(xconfig, "TipoListagem"),
                    .ExibicaoAgrupamento = ReadString(xconfig, "ExibicaoAgrupamento"),
                    .SortField = ReadString(xconfig, "SortField"),
                    .SortAscending = ReadBoolean(xconfig, "SortAscending"),
                    .IncludeFinished = ReadBoolean(xconfig, "IncludeFinished"),
                    .ExibirHistoricoItem = ReadBoolean(xconfig, "ExibirHistoricoItem"),
                    .Key = ReadString(xconfig, "Key"),
                    .UseTitleAsPropertyName = ReadBoolean(xconfig, "UseTitleAsPropertyName"),
                    .UserId = ReadInteger(xconfig, "UserId")
                }
                ' Descendants matches elements at any depth, not only direct children. With no
                ' matching elements, each list is empty rather than Nothing.
                cfg.Campos = xconfig.Descendants("CAMPO").Select(Function(c) ToCampo(c)).ToList
                cfg.ContentId = ReadInteger(xconfig, "ContentId")
                cfg.Filtros = xconfig.Descendants("FILTRO").Select(Function(c) ToFiltro(c)).ToList
                cfg.Processos = xconfig.Descendants("PROCESSO").Select(Function(c) ToProcesso(c)).ToList

                ' Having an ITEM:FINALIZADO column forces IncludeFinished on. For example,
                ' IncludeFinished="false" plus a CAMPO with Identificador="ITEM:FINALIZADO" loads
                ' as True, and the next SaveInfo writes True.
                If Not cfg.IncludeFinished Then
                    cfg.IncludeFinished = cfg.Campos.Where(Function(c) c.Identificador = "ITEM:FINALIZADO").Select(Function(c) c).Any
                End If

                ' An absent or blank TituloGrafico means True, while ReadBoolean alone would give
                ' False. An explicit "false" still stays False.
                If Not HasConfiguration(xconfig, "TituloGrafico") Then
                    cfg.TituloGrafico = True
                End If

                Return cfg
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Mirror of ToXElement(CampoListagem). Agrupamento, Busca and Formato are written with
        ''' CInt and read back as integers.
        ''' </summary>
        Private Function ToCampo(item As XElement) As CampoListagem
            Return New CampoListagem With {
                .Agrupamento = ReadInteger(item, "Agrupamento"),
                .ValoresAgrupamento = ReadString(item, "ValoresAgrupamento"),
                .Busca = ReadInteger(item, "Busca"),
                .Formato = ReadInteger(item, "Formato"),
                .Identificador = ReadString(item, "Identificador"),
                .Mostrar = ReadBoolean(item, "Mostrar"),
                .Unico = ReadBoolean(item, "Unico"),
                .NomeCampo = ReadString(item, "NomeCampo"),
                .Ordem = ReadInteger(item, "Ordem"),
                .Default = ReadBoolean(item, "Default"),
                .TituloCampo = ReadString(item, "TituloCampo"),
                .MarcadorPrincipal = ReadBoolean(item, "MarcadorPrincipal"),
                .Tooltip = ReadString(item, "Tooltip")
            }
        End Function

        Private Function ToFiltro(item As XElement) As FiltroListagem
            Return New FiltroListagem With {
                .Identificador = ReadString(item, "Identificador"),
                .NomeCampo = ReadString(item, "NomeCampo"),
                .Operacao = ReadString(item, "Operacao"),
                .Operador1 = ReadString(item, "Operador1"),
                .Operador2 = ReadString(item, "Operador2")
            }
        End Function

        ''' <summary>
        ''' A PROCESSO element with no valid ProcessoId gives process id 0.
        ''' </summary>
        Private Function ToProcesso(item As XElement) As Integer
            Return ReadInteger(item, "ProcessoId")
        End Function

        ''' <summary>
        ''' Returns 0 for a missing, blank or non-numeric attribute, and for one outside the Int32
        ''' range. For example, "12" gives 12, "abc" gives 0 and "3000000000" gives 0.
        ''' </summary>
        Private Function ReadInteger(item As XElement, name As String) As Integer
            Dim intValue As Integer = 0
            Dim attr = item.Attribute(name)
            Dim value As Integer = 0
            If attr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attr.Value) AndAlso Integer.TryParse(attr.Value, value) Then
                intValue = value
            End If
            Return intValue
        End Function

        ''' <summary>
        ''' Tells an absent or blank attribute apart from one holding any value, even an invalid
        ''' one. This lets a caller choose a default other than the one ReadBoolean gives.
        ''' </summary>
        Private Function HasConfiguration(item As XElement, name As String) As Boolean
            Dim attr = item.Attribute(name)
            Return Not (attr Is Nothing OrElse String.IsNullOrWhiteSpace(attr.Value))
        End Function

        ''' <summary>
        ''' Boolean.TryParse ignores case, so the lowercase "true" and "false" that XAttribute
        ''' writes for Boolean values read back correctly. Values such as "1" or "yes" give False.
        ''' </summary>
        Private Function ReadBoolean(item As XElement, name As String) As Boolean
            Dim boolValue As Boolean = False
            Dim attr = item.Attribute(name)
            Dim value As Boolean = False
            If attr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attr.Value) AndAlso Boolean.TryParse(attr.Value, value) Then
                boolValue = value
            End If
            Return boolValue
        End Function

        ''' <summary>
        ''' A missing attribute gives an empty string, so string properties loaded here are never
        ''' Nothing.
        ''' </summary>
        Private Function ReadString(item As XElement, name As String) As String
            Dim strValue As String = String.Empty
            Dim attr = item.Attribute(name)
            If attr IsNot Nothing Then
                strValue = If(attr.Value, String.Empty)
            End If
            Return strValue
        End Function

        ''' <summary>
        ''' This overload is chosen by its parameter type; it builds the XML that GetConfig(String)
        ''' parses. XAttribute throws on a Nothing value, so TipoListagem, ExibicaoAgrupamento,
        ''' SortField and Key must be set. A config loaded by the parser meets this, because
        ''' ReadString returns empty strings. Grafico is written with CInt so it is stored as a
        ''' number.
        ''' </summary>
        Private Function GetConfig(configInfo As Configuracao) As String
            Dim listConfig As XElement
            listConfig = New XElement("MARKERLIST",
                                       New XAttribute("ContentId", configInfo.ContentId),
                                       New XAttribute("AllowExport", configInfo.AllowExport),
                                       New XAttribute("TabelaTotais", configInfo.TabelaTotais),
                                       New XAttribute("AddPct", configInfo.AddPct),
                                       New XAttribute("AllowSort", configInfo.AllowSort),
                                       New XAttribute("AlturaGrafico", configInfo.AlturaGrafico),
                                       New XAttribute("BindListOnLoad", configInfo.BindListOnLoad),
                                       New XAttribute("BindOnLoad", configInfo.BindOnLoad),
                                       New XAttribute("CarregarAgrupamento", configInfo.CarregarAgrupamento),
                                       New XAttribute("ExibicaoAgrupamento", configInfo.ExibicaoAgrupamento),
                                       New XAttribute("Grafico", CInt(configInfo.Grafico)),
                                       New XAttribute("LarguraGrafico", configInfo.LarguraGrafico),
                                       New XAttribute("TituloGrafico", configInfo.TituloGrafico),
                                       New XAttribute("MostrarListagem", configInfo.MostrarTabela),
                                       New XAttribute("PageSize", configInfo.PageSize),
                                       New XAttribute("PopUpType", configInfo.PopUpType),
                                       New XAttribute("TipoListagem", configInfo.TipoListagem),
                                       New XAttribute("SortField", configInfo.SortField),
                                       New XAttribute("SortAscending", configInfo.SortAscending),
                                       New XAttribute("IncludeFinished", configInfo.IncludeFinished),
                                       New XAttribute("ExibirHistoricoItem", configInfo.ExibirHistoricoItem),
                                       New XAttribute("Key", configInfo.Key),
                                       New XAttribute("UseTitleAsPropertyName", configInfo.UseTitleAsPropertyName),
                                       New XAttribute("UserId", configInfo.UserId),
                                       ToXElements(configInfo.Processos),
                                       ToXElements(configInfo.Campos),
                                       ToXElements(configInfo.Filtros)
                                  )
            ' XElement.ToString produces indented XML text, which the parser reads the same way.
            Return listConfig.ToString
        End Function

        ''' <summary>
        ''' ToArray builds the elements at once, so the XML holds finished children and not a
        ''' deferred query. A Nothing list simply adds no children. The next two overloads follow
        ''' the same pattern.
        ''' </summary>
        Private Function ToXElements(items As IEnumerable(Of Integer)) As IEnumerable(Of XElement)
            Dim xitems As IEnumerable(Of XElement) = Enumerable.Empty(Of XElement)()
            If items IsNot Nothing Then
                xitems = items.Select(Function(p) ToXElement(p))
            End If
            Return xitems.ToArray
        End Function

        Private Function ToXElements(items As IEnumerable(Of CampoListagem)) As IEnumerable(Of XElement)
            Dim xitems As IEnumerable(Of XElement) = Enumerable.Empty(Of XElement)()
            If items IsNot Nothing Then
                xitems = items.Select(Function(p) ToXElement(p))
            End If
            Return xitems.ToArray
        End Function

        Private Function ToXElements(items As IEnumerable(Of FiltroListagem)) As IEnumerable(Of XElement)
            Dim xitems As IEnumerable(Of XElement) = Enumerable.Empty(Of XElement)()
            If items IsNot Nothing Then
                xitems = items.Select(Function(p) ToXElement(p))
            End If
            Return xitems.ToArray
        End Function

        Private Function ToXElement(item As Integer) As XElement
            Return New XElement("PROCESSO",
                                New XAttribute("ProcessoId", item))
        End Function

        ''' <summary>
        ''' Only ValoresAgrupamento is turned from Nothing into empty. Identificador, NomeCampo,
        ''' TituloCampo and Tooltip must not be Nothing, or the XAttribute constructor throws.
        ''' </summary>
        Private Function ToXElement(item As CampoListagem) As XElement
            Return New XElement("CAMPO",
                                New XAttribute("Agrupamento", CInt(item.Agrupamento)),
                                New XAttribute("ValoresAgrupamento", If(item.ValoresAgrupamento, String.Empty)),
                                New XAttribute("MarcadorPrincipal", item.MarcadorPrincipal),
                                New XAttribute("Busca", CInt(item.Busca)),
                                New XAttribute("Formato", CInt(item.Formato)),
                                New XAttribute("Identificador", item.Identificador),
                                New XAttribute("Mostrar", item.Mostrar),
                                New XAttribute("Unico", item.Unico),
                                New XAttribute("Default", item.Default),
                                New XAttribute("NomeCampo", item.NomeCampo),
                                New XAttribute("Ordem", item.Ordem),
                                New XAttribute("TituloCampo", item.TituloCampo),
                                New XAttribute("Tooltip", item.Tooltip))
        End Function

        ''' <summary>
        ''' Operador1 and Operador2 may be Nothing and are stored as empty strings. Identificador,
        ''' NomeCampo and Operacao must be set.
        ''' </summary>
        Private Function ToXElement(item As FiltroListagem) As XElement
            Return New XElement("FILTRO",
                                New XAttribute("Identificador", item.Identificador),
                                New XAttribute("NomeCampo", item.NomeCampo),
                                New XAttribute("Operacao", item.Operacao),
                                New XAttribute("Operador1", If(item.Operador1, String.Empty)),
                                New XAttribute("Operador2", If(item.Operador2, String.Empty)))
        End Function

#End Region

#Region "Marcador"

        ''' <summary>
        ''' Keeps the markers of the first process whose names, ignoring case, also appear in every
        ''' later process. For example, process 10 has {Valor, Prazo} and process 20 has {valor,
        ''' Data}: one pass leaves {Valor}, the object from process 10. The loop stops as soon as
        ''' the set is empty. processos must not be Nothing, since Count is called on it directly.
        ''' </summary>
        Public Function ListCommonMarkers(processos As IEnumerable(Of Integer)) As IEnumerable(Of Objects.Marker)
            Dim mgrmkrout As New List(Of Objects.Marker)
            If processos.Count = 0 Then
                Return mgrmkrout
            Else
                Dim marcadores = Marker.List(processos(0))
                For mkr = 1 To processos.Count - 1
                    Dim marcadoresProcesso = Marker.List(processos(mkr))
                    marcadores = marcadores.Where(Function(m) MarcadorComum(m, marcadoresProcesso)).Select(Function(m) m).ToList
                    If marcadores.Count = 0 Then
                        Exit For
                    End If
                Next
                ' The result is sorted by name, and a marker is dropped when one with the exact
                ' same Nome is already added. This check is case-sensitive, so two names that
                ' differ only in case are both kept.
                For Each marcador In marcadores.Select(Function(m) m).OrderBy(Function(m) m.Nome)
                    If Not mgrmkrout.Where(Function(r) r.Nome = marcador.Nome).Any Then
                        mgrmkrout.Add(marcador)
                    End If
                Next
                Return mgrmkrout
            End If
        End Function

        ''' <summary>
        ''' Compares upper-cased names, so "Prazo" matches "PRAZO". Note that Nome must not be
        ''' Nothing on either side.
        ''' </summary>
        Private Function MarcadorComum(marcadorOrigem As Objects.Marker, marcadores As IEnumerable(Of Objects.Marker)) As Boolean
            Return marcadores.Where(Function(m) m.Nome.ToUpper = marcadorOrigem.Nome.ToUpper).Select(Function(m) m).Any
        End Function

        ''' <summary>
        ''' Returns Nothing when there are no processes or the processes share no marker, even
        ''' though item fields would exist. Otherwise the order is: marker fields, then item fields,
        ''' then shared context data fields.
        ''' </summary>
        Public Function ListFields(processos As IEnumerable(Of Integer)) As IEnumerable(Of CampoMarcador)
            If processos Is Nothing OrElse processos.Count = 0 Then
                Return Nothing
            Else
                Dim marcadores As List(Of CampoMarcador) = GetMarkers(processos).ToList
                If marcadores Is Nothing OrElse marcadores.Count = 0 Then
                    Return Nothing
                Else
                    marcadores.AddRange(GetItemInfo())
                    marcadores.AddRange(GetValues(processos))
                    Return marcadores
                End If
            End If
        End Function

        ''' <summary>
        ''' Fixed item fields, all with the same icon. The ten item parameters pass their index to
        ''' the glossary text. The result is sorted by the translated Nome, so its order follows the
        ''' glossary wording.
        ''' </summary>
        Private Function GetItemInfo() As IEnumerable(Of CampoMarcador)
            Dim campos As New List(Of CampoMarcador)
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemname"), "ITEM:ITEMNAME", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemid"), "ITEM:ITEMID", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("finished"), "ITEM:FINALIZADO", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("startdate"), "ITEM:INICIO", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("enddate"), "ITEM:FINAL", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("processid"), "ITEM:PROCESSOID", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("process"), "ITEM:PROCESSO", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("wfstep"), "ITEM:ETAPA", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("subprocess"), "ITEM:SUBPROCESSO", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("status"), "ITEM:STATUS", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemcreator"), "ITEM:OWNER", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("attacheduser"), "ITEM:ATTACHED", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("stepstart"), "ITEM:STEPSTART", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "1"), "ITEM:ITEMPARAM1", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "2"), "ITEM:ITEMPARAM2", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "3"), "ITEM:ITEMPARAM3", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "4"), "ITEM:ITEMPARAM4", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "5"), "ITEM:ITEMPARAM5", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "6"), "ITEM:ITEMPARAM6", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "7"), "ITEM:ITEMPARAM7", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "8"), "ITEM:ITEMPARAM8", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "9"), "ITEM:ITEMPARAM9", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemparam", "10"), "ITEM:ITEMPARAM10", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemprocessdeadline"), "ITEM:PROCESSODEADLINE", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemprocesssla"), "ITEM:PROCESSOSLA", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("processtime"), "ITEM:TEMPOPROCESSO", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemstepdeadline"), "ITEM:ETAPADEADLINE", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("itemstepsla"), "ITEM:ETAPASLA", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("steptime"), "ITEM:TEMPONAETAPA", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("stepend"), "ITEM:TERMINOETAPA", "zuriitem.png"))
            campos.Add(New CampoMarcador(MngGlossary.GetText("stepstatus"), "ITEM:ETAPAFINALIZADA", "zuriitem.png"))
            Return campos.Select(Function(r) r).OrderBy(Function(r) r.Nome)
        End Function

        ''' <summary>
        ''' Each shared marker becomes four fields, whose values use the upper-cased name. For
        ''' example, "Prazo" gives MKR:PRAZOVALUE, MKR:PRAZODATE, MKR:PRAZOEXEC and MKR:PRAZOCOUNT.
        ''' The glossary texts mkrdate, mkrexec and mkrcount are format strings that take the marker
        ''' name as {0}.
        ''' </summary>
        Private Function GetMarkers(processos As IEnumerable(Of Integer)) As IEnumerable(Of CampoMarcador)
            Dim mgrmkrout As New List(Of CampoMarcador)
            Dim marcadores = ListCommonMarkers(processos)
            If marcadores Is Nothing OrElse marcadores.Count = 0 Then
                Return mgrmkrout
            Else
                For Each marcador In marcadores
                    mgrmkrout.Add(New CampoMarcador(marcador.Nome, $"MKR:{marcador.Nome.ToUpper}VALUE", "marker.png"))
                    mgrmkrout.Add(New CampoMarcador(String.Format(MngGlossary.GetText("mkrdate"), marcador.Nome), $"MKR:{marcador.Nome.ToUpper}DATE", "markerexec.png"))
                    mgrmkrout.Add(New CampoMarcador(String.Format(MngGlossary.GetText("mkrexec"), marcador.Nome), $"MKR:{marcador.Nome.ToUpper}EXEC", "markeruser.png"))
                    mgrmkrout.Add(New CampoMarcador(String.Format(MngGlossary.GetText("mkrcount"), marcador.Nome), $"MKR:{marcador.Nome.ToUpper}COUNT", "markeruser.png"))
                Next
                Return mgrmkrout
            End If
        End Function

        ''' <summary>
        ''' Intersects context variables across processes by Path. The first process that returns a
        ''' non-Nothing list sets the starting fields. After that, a process with Nothing or no
        ''' variables ends the method with an empty list. For example, paths {a, b} and {b, c} give
        ''' the single field DATA:b.
        ''' </summary>
        Private Function GetValues(processos As IEnumerable(Of Integer)) As IEnumerable(Of CampoMarcador)
            Dim lista As List(Of CampoMarcador) = Nothing
            For pr = 0 To processos.Count - 1
                Dim campos As IEnumerable(Of ContextVariable) = DrataVia.WFWorkflow.Domain.Context.ContextManager.ListProcessContextData(processos(pr))
                If lista Is Nothing Then
                    If campos IsNot Nothing Then
                        lista = New List(Of CampoMarcador)
                        For Each ctx In campos
                            lista.Add(New CampoMarcador(ctx.Name, $"DATA:{ctx.Path}", ctx.Icon))
                        Next
                    End If
                Else
                    If campos?.Any Then
                        lista = lista.Where(Function(d) CampoComum(d, campos)).
                                      Select(Function(d) d).ToList
                        ' Once nothing is common, later processes cannot add fields back, so the
                        ' loop stops early.
                        If lista.Count = 0 Then
                            Exit For
                        End If
                    Else
                        Return New List(Of CampoMarcador)
                    End If
                End If
            Next
            Return If(lista, New List(Of CampoMarcador))
        End Function

        ''' <summary>
        ''' Removes "DATA:" from the field value and compares the rest with each variable's Path,
        ''' exact and case-sensitive.
        ''' </summary>
        Private Function CampoComum(campoOrigem As CampoMarcador, listaCampos As IEnumerable(Of ContextVariable)) As Boolean
            Return listaCampos.Where(Function(c) c.Path = campoOrigem.Valor.Replace("DATA:", String.Empty)).
                               Select(Function(c) c).
                               Any
        End Function

#End Region

    End Module

End Namespace
