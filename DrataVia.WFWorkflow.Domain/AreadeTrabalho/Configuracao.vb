' Loads, caches, saves and deletes the workspace settings of one content id, stored as a single
' XML string through LorvavexConfig under the type "AREATRABALHO". A read goes from GetInfo to the
' cache, then on a miss to LorvavexConfig. GetConfig(String) then reads each attribute through
' ReadInfo with a per-setting default, and AtualizaCampos rebuilds the column list from
' CarregaValoresPadrao while carrying over the saved per-column choices. A write goes from
' SaveInfo through GetConfig(Configuracao), ToXElements and ToXElement. The shared state is the
' cache entry keyed "AREATRABALHO.CFG.<contentId>": GetInfo fills it, and SaveInfo and DeleteInfo
' remove it after changing storage so the next read reloads from storage.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Globalization
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects

Namespace AreadeTrabalho

   ''' <summary>
   ''' Holds no fields of its own; the only state kept between calls is the cache entry and the
   ''' stored config row.
   ''' </summary>
   Public Module Configuracao

#Region " Publics "

      ''' <summary>
      ''' Both paths return a new object produced by Clone, so edits made by a caller never reach
      ''' the cached instance that later calls will copy from.
      ''' </summary>
      Public Function GetInfo(contentId As Integer) As Objects.AreadeTrabalho.Configuracao
         ' For contentId 42 the key is "AREATRABALHO.CFG.42". DeleteInfo and SaveInfo build the
         ' same string, so the format must stay identical in all three places.
         Dim key As String = String.Format("{0}.{1}", "AREATRABALHO.CFG", contentId)
         ' A cache miss gives Nothing and falls through to storage; DirectCast throws
         ' InvalidCastException if an object of another type was stored under this key.
         Dim resultInfo As Objects.AreadeTrabalho.Configuracao = DirectCast(CacheManagement.GetFromCache(key), Objects.AreadeTrabalho.Configuracao)

         If resultInfo IsNot Nothing Then
            ' retorna um clone...
            Return Clone(resultInfo)
         End If

         Dim configData As String = Nothing
         ' The row is looked up by the pair ("AREATRABALHO", contentId), the same pair SaveInfo
         ' writes as ConfigType and ConfigId.
         Dim configInfo = LorvavexConfig.GetInfo("AREATRABALHO", contentId)

         If configInfo IsNot Nothing Then
            configData = configInfo.ConfigData
         End If

         ' With no saved row, the parsed result is all defaults and is cached as well. Its
         ' ContentId is set to the requested contentId, which is also the cache key.
         ' Malformed saved XML makes XElement.Parse throw here, and nothing is cached.
         resultInfo = GetConfig(configData)
         ' Any ContentId attribute present in the stored XML is overridden here, so on read it has
         ' no effect.
         resultInfo.ContentId = contentId
         ' The entry stays cached until SaveInfo or DeleteInfo removes this key.
         CacheManagement.SaveToCache(key, resultInfo)

         ' retorna um clone...
         Return Clone(resultInfo)
      End Function

      ''' <summary>
      ''' Deep-copies by round-tripping through BinaryFormatter, so the whole graph, including every
      ''' Campos entry, comes back as new instances. Every type reached must be serializable, or
      ''' Serialize throws SerializationException.
      ''' </summary>
      Public Function Clone(baseItem As Objects.AreadeTrabalho.Configuracao) As Objects.AreadeTrabalho.Configuracao
         ' Deep clone via serialization
         Using guestBookStream As New MemoryStream()
            Dim binaryFormatter As New BinaryFormatter()

            binaryFormatter.Serialize(guestBookStream, baseItem)
            ' Rewinds to the start before Deserialize; without it the reader would begin at the
            ' end of what was just written and fail.
            guestBookStream.Position = 0

            Return DirectCast(binaryFormatter.Deserialize(guestBookStream), Objects.AreadeTrabalho.Configuracao)
         End Using
      End Function

      ''' <summary>
      ''' Deletes the stored row, then the cache entry, so the next GetInfo finds no row and builds,
      ''' caches and returns the all-default settings.
      ''' </summary>
      Public Sub DeleteInfo(contentId As Integer)
         Dim key As String = String.Format("{0}.{1}", "AREATRABALHO.CFG", contentId)

         LorvavexConfig.DeleteInfo("AREATRABALHO", contentId)
         CacheManagement.RemoveFromCache(key)
      End Sub

      ''' <summary>
      ''' Stores the XML under ConfigType "AREATRABALHO" with ConfigId equal to ContentId. It then
      ''' drops the cache entry instead of caching configInfo, so the next GetInfo reparses the
      ''' saved XML and merges its columns with the current defaults.
      ''' </summary>
      Public Sub SaveInfo(configInfo As Objects.AreadeTrabalho.Configuracao)
         ' ContentId picks both the stored row that is written and the cache key that is cleared.
         Dim key As String = String.Format("{0}.{1}", "AREATRABALHO.CFG", configInfo.ContentId)
         Dim info As New Objects.LorvavexConfig With {.ConfigType = "AREATRABALHO", .ConfigData = GetConfig(configInfo), .ConfigId = configInfo.ContentId}

         LorvavexConfig.SaveInfo(info)
         CacheManagement.RemoveFromCache(key)
      End Sub

      ''' <summary>
      ''' Builds a new default list on every call, with Ordem 1 to 30, so callers can change it
      ''' without affecting anyone else.
      ''' </summary>
      Friend Function GetFieldsInfo() As IEnumerable(Of CampoListagem)
         Return CarregaValoresPadrao()
      End Function

#End Region

#Region " Privates "

      ''' <summary>
      ''' Turns stored XML into a settings object. Nothing, empty or whitespace input skips parsing,
      ''' so every ReadInfo call returns its default and Campos starts as Nothing. The GetConfig
      ''' overload taking a Configuracao writes the XML this one reads, so the attribute names must
      ''' match between the two.
      ''' </summary>
      Private Function GetConfig(configData As String) As Objects.AreadeTrabalho.Configuracao
         Dim configRoot As XElement = Nothing
         If Not String.IsNullOrWhiteSpace(configData) Then
            ' Only attributes of the root element and of CAMPO elements are read, so the root
            ' element's name is not checked.
            configRoot = XElement.Parse(configData)
         End If

         Dim resultado As New Objects.AreadeTrabalho.Configuracao()
         With resultado
            ' Defaults apply to each attribute on its own: a missing, blank or unconvertible value
            ' falls back only for that setting. Seven flags default to True: PermitirSelecao,
            ' PermitirExclusao, PermitirFinalizados, MostrarCaixaEntrada, MostrarMeusItens,
            ' MostrarObservadores and PermitirBuscaSimples.
            .ContentId = ReadInfo(Of Integer)(configRoot, "ContentId", 0)
            .PermitirExportacao = ReadInfo(Of Boolean)(configRoot, "PermitirExportacao", False)
            .PermitirExportacaoHistorico = ReadInfo(Of Boolean)(configRoot, "PermitirExportacaoHistorico", False)
            .PermitirSelecao = ReadInfo(Of Boolean)(configRoot, "PermitirSelecao", True)
            .PermitirTrocaPrioridadeInbox = ReadInfo(Of Boolean)(configRoot, "PermitirTrocaPrioridadeInbox", False)
            .PermitirTrocaPrioridadeObs = ReadInfo(Of Boolean)(configRoot, "PermitirTrocaPrioridadeObs", False)
            .PermitirExclusao = ReadInfo(Of Boolean)(configRoot, "PermitirExclusao", True)
            .PermitirImportant = ReadInfo(Of Boolean)(configRoot, "PermitirImportant", False)
            .MostrarVinculo = ReadInfo(Of Boolean)(configRoot, "MostrarVinculo", False)
            .TamanhodaPagina = ReadInfo(Of Integer)(configRoot, "TamanhodaPagina", 0)
            .IntervaloAtualizacao = ReadInfo(Of Integer)(configRoot, "IntervaloAtualizacao", 0)
            .LarguraLista = ReadInfo(Of Integer)(configRoot, "LarguraLista", 0)
            .AlturaLista = ReadInfo(Of Integer)(configRoot, "AlturaLista", 0)
            .HabilitarLote = ReadInfo(Of Boolean)(configRoot, "HabilitarLote", False)
            .PermitirFinalizados = ReadInfo(Of Boolean)(configRoot, "PermitirFinalizados", True)
            .AgruparItens = ReadInfo(Of Boolean)(configRoot, "AgruparItens", False)
            .PermitirViewer = ReadInfo(Of Boolean)(configRoot, "PermitirViewer", False)
            .SortColumn = ReadInfo(Of String)(configRoot, "SortColumn", String.Empty)
            .PossiveisExecutores = ReadInfo(Of Boolean)(configRoot, "PossiveisExecutores", False)
            .MostrarCaixaEntrada = ReadInfo(Of Boolean)(configRoot, "MostrarCaixaEntrada", True)
            .MostrarMeusItens = ReadInfo(Of Boolean)(configRoot, "MostrarMeusItens", True)
            .MostrarObservadores = ReadInfo(Of Boolean)(configRoot, "MostrarObservadores", True)
            ' Stored as its Integer value; with no attribute it becomes 1 cast to TipoAcaoInicial.
            ' CType does not check that the number is a defined member of the enum, so any stored
            ' integer is accepted.
            .AcaoInicial = CType(ReadInfo(Of Integer)(configRoot, "AcaoInicial", 1), TipoAcaoInicial)
            .AgruparProcesso = ReadInfo(Of Boolean)(configRoot, "AgruparProcesso", False)
            .AgruparSLAEtapa = ReadInfo(Of Boolean)(configRoot, "AgruparSLAEtapa", False)
            .AgruparSLAProcesso = ReadInfo(Of Boolean)(configRoot, "AgruparSLAProcesso", False)
            .AgruparCampo = ReadInfo(Of String)(configRoot, "AgruparCampo", String.Empty)
            .AgruparOrigem = ReadInfo(Of Boolean)(configRoot, "AgruparOrigem", False)
            .AgruparMarcador = ReadInfo(Of String)(configRoot, "AgruparMarcador", String.Empty)
            ' Defaults to "TILES" rather than an empty string, unlike the other string settings.
            .FormaVisualizacao = ReadInfo(Of String)(configRoot, "FormaVisualizacao", "TILES")
            .PermitirBuscaSimples = ReadInfo(Of Boolean)(configRoot, "PermitirBuscaSimples", True)
            .PermitirBuscaAvancada = ReadInfo(Of Boolean)(configRoot, "PermitirBuscaAvancada", False)
            .FiltrarProcesso = ReadInfo(Of Integer)(configRoot, "FiltrarProcesso", 0)
            .FiltrarEtapas = ReadInfo(Of String)(configRoot, "FiltrarEtapas", String.Empty)
            .FiltrarMarcador = ReadInfo(Of String)(configRoot, "FiltrarMarcador", String.Empty)
            .FiltrarCampo = ReadInfo(Of String)(configRoot, "FiltrarCampo", String.Empty)
            .PopUpTemplate = ReadInfo(Of String)(configRoot, "PopUpTemplate", String.Empty)

            If configRoot IsNot Nothing Then
               ' Descendants finds CAMPO elements at any depth under the root, in document order.
               ' XML with no CAMPO elements gives an empty array, not Nothing, and AtualizaCampos
               ' then keeps every default unchanged.
               .Campos = (From p In configRoot.Descendants("CAMPO") _
                            Select ToCampo(p)).ToArray()
            Else
               ' Nothing here makes AtualizaCampos take the default column list as a whole.
               .Campos = Nothing
            End If
         End With

         ' Runs after Campos is set on every path, so the returned object always holds the full
         ' default column set, never the raw stored list.
         AtualizaCampos(resultado)
         Return resultado
      End Function

      ''' <summary>
      ''' Reads one CAMPO element; a missing Ordem becomes 9999. AtualizaCampos uses Identificador
      ''' as the match key and keeps only Filtrar, Mostrar, Ordem, Opcional, TituloCampo and
      ''' Tooltip, so the NomeCampo read here is discarded.
      ''' </summary>
      Private Function ToCampo(item As XElement) As CampoListagem
         Return New CampoListagem With {
           .Filtrar = ReadInfo(Of Boolean)(item, "Filtrar", False),
           .Identificador = ReadInfo(Of String)(item, "Identificador", ""),
           .Mostrar = ReadInfo(Of Boolean)(item, "Mostrar", True),
           .NomeCampo = ReadInfo(Of String)(item, "NomeCampo", ""),
           .Ordem = ReadInfo(Of Integer)(item, "Ordem", 9999),
           .Opcional = ReadInfo(Of Boolean)(item, "Opcional", False),
           .TituloCampo = ReadInfo(Of String)(item, "TituloCampo", ""),
           .Tooltip = ReadInfo(Of String)(item, "Tooltip", "")
            }
      End Function

      ''' <summary>
      ''' Replaces Campos with a fresh default list. Each entry whose Identificador matches a stored
      ''' entry takes that entry's user choices. List order and NomeCampo, FieldName, Observacao,
      ''' PodeFiltrar and PodePreFiltrar always come from the defaults. Stored entries whose
      ''' Identificador is not among the defaults are dropped.
      ''' </summary>
      Private Sub AtualizaCampos(ByRef configInfo As Objects.AreadeTrabalho.Configuracao)
         If configInfo.Campos Is Nothing Then
            configInfo.Campos = CarregaValoresPadrao()
            Exit Sub
         End If

         Dim campos As IEnumerable(Of CampoListagem) = CarregaValoresPadrao()
         Dim campoListagem As CampoListagem

         For Each campo In campos

            ' A linear search for each default entry. If the stored XML repeats an Identificador,
            ' FirstOrDefault below takes the first one in document order.
            Dim query = From p In configInfo.Campos
              Where p.Identificador = campo.Identificador
              Select p

            campoListagem = query.FirstOrDefault

            ' Without a stored match, the default entry stays exactly as CarregaValoresPadrao
            ' built it.
            If campoListagem IsNot Nothing Then
               campo.Filtrar = campoListagem.Filtrar
               campo.Mostrar = campoListagem.Mostrar
               ' Ordem is copied, but the list itself is not re-sorted, so it stays in default
               ' order whatever the Ordem values are.
               campo.Ordem = campoListagem.Ordem

               ' A hidden column is never optional. For example, a stored entry with Mostrar=false
               ' and Opcional=true ends with Mostrar False and Opcional False.
               If Not campoListagem.Mostrar Then
                  campo.Opcional = False
               Else
                  campo.Opcional = campoListagem.Opcional
               End If

               ' Stored TituloCampo and Tooltip replace the glossary texts set in the defaults.
               campo.TituloCampo = campoListagem.TituloCampo
               campo.Tooltip = campoListagem.Tooltip

            End If
         Next

         ' Assigns the merged defaults even when nothing matched, so an empty stored CAMPO list
         ' yields exactly the default columns.
         configInfo.Campos = campos
      End Sub

      ''' <summary>
      ''' Builds the 30 known columns in a fixed order. Identificador is the key that stored CAMPO
      ''' entries are matched against, so renaming one causes saved settings for that column to be
      ''' ignored. Names and tooltips are fetched from MngGlossary each time this runs.
      ''' </summary>
      Private Function CarregaValoresPadrao() As IEnumerable(Of CampoListagem)
         Dim listaCampos As New List(Of CampoListagem)()

         ' Ordem reads Count before Add, so entries get 1, 2, 3 in insertion order (ITEMID 1,
         ' LINKHISTORICO 30), and inserting an entry shifts the default Ordem of every later one.
         ' TituloCampo = .NomeCampo refers to the object under construction and only works because
         ' NomeCampo is assigned earlier in the initializer.
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMID",
               .Tooltip = MngGlossary.GetText("itemid"),
               .Filtrar = False,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("id"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "NOMEITEM",
               .Tooltip = MngGlossary.GetText("itemname"),
               .Filtrar = False,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("itemname"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "NomeItem",
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "PROCESSO",
               .Tooltip = MngGlossary.GetText("process"),
               .Filtrar = True,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("process"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ETAPA",
               .Tooltip = MngGlossary.GetText("wfstep"),
               .Filtrar = True,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("wfstep"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = False,
               .FieldName = "NomeEtapa",
               .TituloCampo = .NomeCampo
            }
         )

         'inicialmente não será permitida a correção da macro etapa, no momento somente para exibição
         listaCampos.Add(
           New CampoListagem() With {
              .Identificador = "MACROETAPA",
              .Tooltip = MngGlossary.GetText("macrostep"),
              .Filtrar = True,
              .Mostrar = False,
              .Opcional = False,
              .NomeCampo = MngGlossary.GetText("macrostep"),
              .Observacao = String.Empty,
              .Ordem = listaCampos.Count + 1,
              .PodeFiltrar = False,
              .PodePreFiltrar = True,
              .FieldName = "MacroEtapa",
              .TituloCampo = .NomeCampo
           }
         )

         ' The header uses the "status" text while the tooltip uses "itemstatus"; this column can
         ' be pre-filtered but not filtered.
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "STATUS",
               .Tooltip = MngGlossary.GetText("itemstatus"),
               .Filtrar = True,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("status"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = True,
               .FieldName = "ItemStatus",
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "INICIO",
               .Tooltip = MngGlossary.GetText("itemstartdate"),
               .Filtrar = True,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("startdate"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "StartDate",
               .TituloCampo = .NomeCampo
            }
         )

         'Era para ser no inicio do item
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "GERADOR",
               .Tooltip = MngGlossary.GetText("itemcreator"),
               .Filtrar = True,
               .Mostrar = True,
               .Opcional = True,
               .NomeCampo = MngGlossary.GetText("itemcreator"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Gerador",
               .TituloCampo = .NomeCampo
            }
         )

         ' This entry and all later ones leave Opcional unset, so it keeps CampoListagem's initial
         ' value unless a stored match overwrites it.
         listaCampos.Add(
           New CampoListagem() With {
              .Identificador = "INICIOETAPA",
              .Tooltip = MngGlossary.GetText("stepstart"),
              .Filtrar = False,
              .Mostrar = False,
              .NomeCampo = MngGlossary.GetText("stepstart"),
              .Observacao = String.Empty,
              .Ordem = listaCampos.Count + 1,
              .PodeFiltrar = False,
              .PodePreFiltrar = False,
              .TituloCampo = .NomeCampo
           }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "PRIORIDADE",
               .Tooltip = MngGlossary.GetText("priority"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("priority"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .FieldName = "Prioridade",
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMORIGEM",
               .Tooltip = MngGlossary.GetText("parentitem"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("parentitem"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "GESTORESETAPA",
               .Tooltip = MngGlossary.GetText("stepowner"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("stepowner"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "GESTORESPROCESSO",
               .Tooltip = MngGlossary.GetText("processmanager"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("processmanager"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "USUARIOVINCULADO",
               .Tooltip = MngGlossary.GetText("attacheduser"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("attacheduser"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "SLAETAPA",
               .Tooltip = MngGlossary.GetText("stepssla"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("stepssla"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "DEADLINEETAPA",
               .Tooltip = MngGlossary.GetText("stepdeadline"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("stepddline"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "SLAPROCESSO",
               .Tooltip = MngGlossary.GetText("processsla"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("processsla"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "DEADLINEPROCESSO",
               .Tooltip = MngGlossary.GetText("processdeadline"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("processddline"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = .NomeCampo
            }
         )

         'Segundo parâmetros do Item (sensíveis ao Case)
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM1",
               .Tooltip = MngGlossary.GetText("itemparam", "1"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "1"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param1",
               .TituloCampo = String.Empty
            }
         )
         ' The ITEMPARAM entries leave TituloCampo empty instead of copying NomeCampo, are bound
         ' to FieldName Param1 to Param10, and allow both filtering and pre-filtering.
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM2",
               .Tooltip = MngGlossary.GetText("itemparam", "2"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "2"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param2",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM3",
               .Tooltip = MngGlossary.GetText("itemparam", "3"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "3"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param3",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM4",
               .Tooltip = MngGlossary.GetText("itemparam", "4"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "4"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param4",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM5",
               .Tooltip = MngGlossary.GetText("itemparam", "5"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "5"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param5",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM6",
               .Tooltip = MngGlossary.GetText("itemparam", "6"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "6"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param6",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM7",
               .Tooltip = MngGlossary.GetText("itemparam", "7"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "7"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param7",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM8",
               .Tooltip = MngGlossary.GetText("itemparam", "8"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "8"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param8",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM9",
               .Tooltip = MngGlossary.GetText("itemparam", "9"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "9"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param9",
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "ITEMPARAM10",
               .Tooltip = MngGlossary.GetText("itemparam", "10"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("itemparam", "10"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = True,
               .PodePreFiltrar = True,
               .FieldName = "Param10",
               .TituloCampo = String.Empty
            }
         )
         ' The two link entries have no FieldName, start hidden, and can be neither filtered nor
         ' pre-filtered.
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "LINKANEXOS",
               .Tooltip = MngGlossary.GetText("attachments"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("attlink"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodePreFiltrar = False,
               .PodeFiltrar = False,
               .TituloCampo = String.Empty
            }
         )
         listaCampos.Add(
            New CampoListagem() With {
               .Identificador = "LINKHISTORICO",
               .Tooltip = MngGlossary.GetText("history"),
               .Filtrar = False,
               .Mostrar = False,
               .NomeCampo = MngGlossary.GetText("historylink"),
               .Observacao = String.Empty,
               .Ordem = listaCampos.Count + 1,
               .PodeFiltrar = False,
               .PodePreFiltrar = False,
               .TituloCampo = String.Empty
            })

         ' Returned as a new List each time; AtualizaCampos edits these instances in place and
         ' then keeps them.
         Return listaCampos

      End Function

      ''' <summary>
      ''' Writes every setting as an attribute of one AREADETRABALHO element, with each column as a
      ''' CAMPO child, which is the shape GetConfig(String) reads back. XAttribute writes Booleans
      ''' as "true"/"false" and numbers invariantly, which ReadInfo parses back. String properties
      ''' such as SortColumn, FiltrarEtapas or PopUpTemplate must not be Nothing, because XAttribute
      ''' throws ArgumentNullException for a null value.
      ''' </summary>
      Private Function GetConfig(configInfo As Objects.AreadeTrabalho.Configuracao) As String
         Dim configXml As New XElement(
             "AREADETRABALHO",
             New XAttribute("ContentId", configInfo.ContentId),
             New XAttribute("PermitirExportacao", configInfo.PermitirExportacao),
             New XAttribute("PermitirExportacaoHistorico", configInfo.PermitirExportacaoHistorico),
             New XAttribute("PermitirSelecao", configInfo.PermitirSelecao),
             New XAttribute("PermitirTrocaPrioridadeInbox", configInfo.PermitirTrocaPrioridadeInbox),
             New XAttribute("PermitirTrocaPrioridadeObs", configInfo.PermitirTrocaPrioridadeObs),
             New XAttribute("PermitirExclusao", configInfo.PermitirExclusao),
             New XAttribute("PermitirImportant", configInfo.PermitirImportant),
             New XAttribute("MostrarVinculo", configInfo.MostrarVinculo),
             New XAttribute("TamanhodaPagina", configInfo.TamanhodaPagina),
             New XAttribute("IntervaloAtualizacao", configInfo.IntervaloAtualizacao),
             New XAttribute("LarguraLista", configInfo.LarguraLista),
             New XAttribute("AlturaLista", configInfo.AlturaLista),
             New XAttribute("HabilitarLote", configInfo.HabilitarLote),
             New XAttribute("PermitirFinalizados", configInfo.PermitirFinalizados),
             New XAttribute("AgruparItens", configInfo.AgruparItens),
             New XAttribute("PermitirViewer", configInfo.PermitirViewer),
             New XAttribute("SortColumn", configInfo.SortColumn),
             New XAttribute("PossiveisExecutores", configInfo.PossiveisExecutores),
             New XAttribute("MostrarCaixaEntrada", configInfo.MostrarCaixaEntrada),
             New XAttribute("MostrarMeusItens", configInfo.MostrarMeusItens),
             New XAttribute("MostrarObservadores", configInfo.MostrarObservadores),
             New XAttribute("AcaoInicial", CInt(configInfo.AcaoInicial)),
             New XAttribute("AgruparProcesso", configInfo.AgruparProcesso),
             New XAttribute("AgruparSLAProcesso", configInfo.AgruparSLAProcesso),
             New XAttribute("AgruparSLAEtapa", configInfo.AgruparSLAEtapa),
             New XAttribute("AgruparCampo", configInfo.AgruparCampo),
             New XAttribute("AgruparOrigem", configInfo.AgruparOrigem),
             New XAttribute("AgruparMarcador", configInfo.AgruparMarcador),
             New XAttribute("FormaVisualizacao", configInfo.FormaVisualizacao),
             New XAttribute("PermitirBuscaSimples", configInfo.PermitirBuscaSimples),
             New XAttribute("PermitirBuscaAvancada", configInfo.PermitirBuscaAvancada),
             New XAttribute("FiltrarProcesso", configInfo.FiltrarProcesso),
             New XAttribute("FiltrarEtapas", configInfo.FiltrarEtapas),
             New XAttribute("PopUpTemplate", configInfo.PopUpTemplate),
             New XAttribute("FiltrarMarcador", configInfo.FiltrarMarcador),
             New XAttribute("FiltrarCampo", configInfo.FiltrarCampo),
             ToXElements(configInfo.Campos)
       )

         ' The default ToString output is indented; the whitespace between elements does not
         ' affect reading, since only attributes are read.
         Return configXml.ToString()
      End Function

      ''' <summary>
      ''' Returns Nothing for Nothing input. The XElement constructor skips Nothing content, so no
      ''' CAMPO children are written and the next read falls back to the default column list.
      ''' </summary>
      Private Function ToXElements(items As IEnumerable(Of CampoListagem)) As IEnumerable(Of XElement)
         Dim resultado As IEnumerable(Of XElement) = Nothing

         If items IsNot Nothing Then
            resultado =
               From p In items
                  Select ToXElement(p)
         End If

         If resultado Is Nothing Then
            Return Nothing
         End If

         ' ToArray builds the elements now rather than returning a deferred query.
         Return resultado.ToArray
      End Function

      ''' <summary>
      ''' Writes only the user-adjustable column fields; FieldName, Observacao, PodeFiltrar and
      ''' PodePreFiltrar are not saved, and on read AtualizaCampos takes them from the defaults.
      ''' NomeCampo and TituloCampo fall back to an empty string; Identificador and Tooltip must not
      ''' be Nothing, or XAttribute throws.
      ''' </summary>
      Private Function ToXElement(item As CampoListagem) As XElement
         Dim resultado = New XElement(
           "CAMPO",
           New XAttribute("Filtrar", item.Filtrar),
           New XAttribute("Identificador", item.Identificador),
           New XAttribute("Mostrar", item.Mostrar),
           New XAttribute("NomeCampo", If(item.NomeCampo, String.Empty)),
           New XAttribute("Ordem", item.Ordem),
           New XAttribute("Opcional", item.Opcional),
           New XAttribute("TituloCampo", If(item.TituloCampo, String.Empty)),
           New XAttribute("Tooltip", item.Tooltip)
        )

         Return resultado
      End Function

      ''' <summary>
      ''' Returns defaultValue when the element is Nothing, the attribute is missing or blank, or
      ''' conversion throws; otherwise it converts the text with invariant culture. For example,
      ''' TamanhodaPagina="25" gives 25, while "abc" (FormatException) and "99999999999"
      ''' (OverflowException) are both caught and give 0.
      ''' </summary>
      Private Function ReadInfo(Of T)(item As XElement, name As String, defaultValue As T) As T

         Dim resultado As T = defaultValue

         Try
            If item Is Nothing Then
               Return defaultValue
            End If

            Dim attr As XAttribute = item.Attribute(name)

            ' Whitespace-only values count as absent, so a string setting saved as " " reads back
            ' as its default.
            If attr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attr.Value) Then
               Dim t1 As Type = GetType(T)
               ' Convert.ChangeType cannot target Nullable(Of X) directly, so the underlying type
               ' is used for the conversion.
               If t1.IsGenericType AndAlso t1.GetGenericTypeDefinition() = GetType(Nullable(Of )) Then
                  t1 = Nullable.GetUnderlyingType(t1)
               End If

               ' Boolean conversion accepts "true"/"false" in any letter case, which covers what
               ' XAttribute writes.
               resultado = DirectCast(Convert.ChangeType(attr.Value, t1, CultureInfo.InvariantCulture), T)
            End If
         Catch ex As Exception
            ' Any conversion failure falls back to the default for that one value, so a bad
            ' attribute does not stop the rest of the load.
            resultado = defaultValue
         End Try

         Return resultado
      End Function

#End Region

   End Module

End Namespace
