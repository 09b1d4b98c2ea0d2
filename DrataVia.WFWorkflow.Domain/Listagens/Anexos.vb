' Builds the attachment listing for a workflow item and packs selected attachments into a
' downloadable zip. List gets records through RecuperaAnexos, which reads either the AnexoItem or
' the AnexoFinalizado store, filters them by the user's roles and maps each to an Anexo with a
' download link and a group key. For inactive listings, AgrupaInativos then nests older versions
' under the active record, AjustaLista normalizes the result, and the list is sorted according to
' two settings. GetAttachment tries the AnexoItem store first and falls back to AnexoFinalizado.
' GetDownloadURL writes a zip into the item's physical folder, names it by a SHA-256 of the
' selection, and reuses it while a matching cache entry exists.
Imports System.IO
Imports System.Web
Imports Ionic.Zip
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace Listagens


    Public Module Anexos

        ''' <summary>
        ''' Retorna uma listagem dos anexos de um item.
        ''' </summary>
        ''' <param name="itemWorkflowId">Indentificador do item do workflow para o qual os anexos serão listados.</param>
        ''' <param name="finalizado"><i>True</i> se o item está finalizado; caso contrário, <i>False</i>.</param>
        ''' <param name="userId">Identificador do usuário atual, para filtragem por perfis de usuário.</param>
        ''' <param name="processoId">Identificador do processo referido pelo item.</param>
        ''' <param name="ativos"><i>True</i> para recuperar apenas anexos ativos; <i>False</i> para recuperar apenas anexos inativos.</param>
        ''' <returns>Uma lista de objetos DrataVia.WFWorkflow.Objects.Listagem.Anexo contendo a informação solicitada.</returns>
        Public Function List(ByVal itemWorkflowId As Integer, ByVal finalizado As Boolean, ByVal userId As Integer, Optional ByVal processoId As Integer = -1, Optional ByVal ativos As Boolean = True) As List(Of Anexo)
            ' The records come back already filtered by access list and carry IdAgrupamento and
            ' Tipo, which the grouping and adjustment steps below rely on.
            Dim anexosLista As List(Of Anexo) = RecuperaAnexos(itemWorkflowId, finalizado, userId, processoId, ativos)

            ' AgrupaInativos keeps only records with Ativo True at the top level. A record with
            ' Ativo False survives only as an entry in Anteriores of an active record with the
            ' same group key and type.
            If Not ativos Then
                anexosLista = AgrupaInativos(anexosLista)
            End If

            ' AjustaLista runs after grouping so that it also normalizes the nested Anteriores
            ' lists.
            Dim retList As List(Of Anexo) = AjustaLista(anexosLista)
            ' With date sorting on, Descricao and FileNameClean only break ties between equal
            ' Inclusao values. InvertAttachmentSort is read only inside this branch, so it has no
            ' effect unless date sorting is enabled.
            If Settings.GetSetting(Of Boolean)("WFWorkflow.SortAttachmentbyDate", False) Then
                If Settings.GetSetting(Of Boolean)("WFWorkflow.InvertAttachmentSort", False) Then
                    Return (From registro In retList Order By registro.Inclusao Descending, registro.Descricao, registro.FileNameClean Select registro).ToList()
                Else
                    Return (From registro In retList Order By registro.Inclusao, registro.Descricao, registro.FileNameClean Select registro).ToList()
                End If
            Else
                Return (From registro In retList Order By registro.Descricao, registro.FileNameClean, registro.Inclusao Select registro).ToList()
            End If
        End Function

        ''' <summary>
        ''' Agrupa anexos de reanexação.
        ''' </summary>
        ''' <param name="listaOriginal">Listagem a ser agrupada.</param>
        ''' <returns>Listagem de anexos contendo anexos de reanexação agrupadas.</returns>
        ''' <remarks>Esta rotina deve ser executada somente para anexos não ativos. Para anexos ativos,
        ''' o agrupamento ocorre por padrão. Não retorna anexos que simplesmente não constam em uma reanexação,
        ''' que também estão atualmente ausentes da lista, somente anexos relacionados à reanexação serão afetados.</remarks>
        Private Function AgrupaInativos(ByVal listaOriginal As List(Of Anexo)) As List(Of Anexo)
            ' Inactive records whose group has no active record are dropped here, because only
            ' active records start the returned list.
            Dim retList As List(Of Anexo) = (From registro In listaOriginal
                                 Where registro.Ativo Select registro).ToList

            For i As Integer = 0 To retList.Count - 1
                Dim grpId = retList(i).IdAgrupamento
                Dim attType = retList(i).TipoAnexo
                ' Records with an empty group key never receive history, even if inactive records
                ' share the empty key.
                If Not String.IsNullOrEmpty(grpId) Then
                    ' Versions are ordered newest first, so the index assignment below numbers
                    ' them downward from the most recent.
                    Dim versions As List(Of Anexo) = (From registro In listaOriginal
                                                      Where registro.Ativo = False And registro.IdAgrupamento = grpId And registro.TipoAnexo = attType
                                        Order By registro.Inclusao Descending
                                                       Select registro).ToList()

                    If versions.Count > 0 Then
                        retList(i).HasHistory = True
                        ' Worked example: with three older versions, the active record gets
                        ' HistoryIndex 4. The loop then gives the versions 3, 2 and 1 from newest
                        ' to oldest (j=0 gives 3-0=3).
                        retList(i).HistoryIndex = versions.Count + 1
                        ' Anteriores is created only when versions exist. When there are none, the
                        ' loop below runs zero times, so the uncreated list is never touched.
                        retList(i).Anteriores = New List(Of Anexo)
                    End If

                    For j = 0 To versions.Count - 1
                        versions(j).HistoryIndex = versions.Count - j
                        retList(i).Anteriores.Add(versions(j))
                    Next
                End If
            Next
            Return retList
        End Function

        ''' <summary>
        ''' Clears missing file names, refreshes the Tipo text, recurses into version lists, and
        ''' hides a Conteudo record when a Formulario record with the same IdAgrupamento is in the
        ''' same list.
        ''' </summary>
        Private Function AjustaLista(ByVal listaOriginal As List(Of Anexo)) As List(Of Anexo)
            Dim grupos As New List(Of Integer)
            Dim retList As New List(Of Anexo)
            For Each registro In listaOriginal
                ' When there is no clean file name, the download link is blanked as well. This
                ' discards the link built from the "NULLFILE" fallback in RecuperaAnexos.
                If String.IsNullOrEmpty(registro.FileNameClean) Then
                    registro.FileNameClean = String.Empty
                    registro.FileName = String.Empty
                End If

                registro.Tipo = GetAttTypeStr(registro.TipoAnexo)

                ' HasHistory is set only by AgrupaInativos, so this recursion happens only for
                ' inactive listings, where Anteriores has been created.
                If registro.HasHistory Then
                    registro.Anteriores = AjustaLista(registro.Anteriores)
                End If

                ' Example: if group "7" holds both a Conteudo and a Formulario record, only the
                ' Formulario is kept. A Conteudo record alone in its group is kept. The check
                ' rescans the whole list for each Conteudo record.
                If registro.TipoAnexo = TipoAnexo.Conteudo Then
                    If (From outro In listaOriginal
                            Where (outro.IdAgrupamento = registro.IdAgrupamento And outro.TipoAnexo = TipoAnexo.Formulario) Select outro.Id).Count = 0 Then
                        retList.Add(registro)
                    End If
                Else
                    retList.Add(registro)
                End If
            Next
            Return retList
        End Function

        ''' <summary>
        ''' Arquivo and any unlisted type share the "zfiles" glossary text, formatted with an empty
        ''' argument and trimmed so that a filled placeholder leaves no stray spaces.
        ''' </summary>
        Private Function GetAttTypeStr(ByVal tipo As TipoAnexo) As String
            Select Case tipo

                Case TipoAnexo.Arquivo
                    Return String.Format(MngGlossary.GetText("zfiles"), String.Empty).Trim

                Case TipoAnexo.Comentario
                    Return MngGlossary.GetText("comment")

                Case TipoAnexo.Conteudo
                    Return MngGlossary.GetText("wfdata")

                Case TipoAnexo.Formulario
                    Return MngGlossary.GetText("zforms")

                Case Else
                    Return String.Format(MngGlossary.GetText("zfiles"), String.Empty).Trim

            End Select
        End Function

        ''' <summary>
        ''' The store is chosen by finalizado, and both calls pass True as the last argument. A
        ''' record with an empty ListaAcesso is visible to every user; otherwise the user id must
        ''' belong to one of its roles.
        ''' </summary>
        Public Function RecuperaAnexos(ByVal itemWorkflowId As Integer, ByVal finalizado As Boolean, ByVal UserId As Integer, ByVal processoId As Integer, ByVal ativos As Boolean) As List(Of Anexo)
            Dim listaRegistros As IEnumerable(Of IWAnexo)

            If Not finalizado Then
                listaRegistros = AnexoItem.List(itemWorkflowId, processoId, ativos, True)
            Else
                listaRegistros = AnexoFinalizado.List(itemWorkflowId, processoId, ativos, True)
            End If

            ' Returns an empty list, never Nothing, when the store yields no records. Descricao
            ' falls back to Nome, Geracao joins the short date and short time in the current
            ' culture, and the link path uses "NULLFILE" when the file name is null.
            Return If(listaRegistros IsNot Nothing AndAlso listaRegistros.Any(),
                              (From registro As IWAnexo In listaRegistros
                                      Where String.IsNullOrEmpty(registro.ListaAcesso) OrElse DrataVia.AccessManagement.Security.IsUserInRoles(UserId.ToString(), registro.ListaAcesso)
                                      Order By registro.AliasAtiv, registro.AtividadeId, registro.NomeArquivo
                                      Select New Anexo() With {
                                          .Id = registro.Id,
                                          .Conteudo = registro.Content,
                                          .Gerador = GetUserName(registro.UserId),
                                          .Nome = registro.Nome,
                                          .Ativo = registro.Ativo,
                                          .ProcessoId = registro.ProcessoId,
                                          .ItemWorkflowId = itemWorkflowId,
                                          .AtividadeId = registro.AtividadeId,
                                          .ActivityIdentifier = If(String.IsNullOrWhiteSpace(registro.AliasAtiv), registro.AtividadeId.ToString(), registro.AliasAtiv),
                                          .HasHistory = False,
                                          .Geracao = registro.Inclusao.Value.ToShortDateString & " " & registro.Inclusao.Value.ToShortTimeString,
                                          .Descricao = If(registro.Descricao, registro.Nome),
                                          .FileNameClean = registro.NomeArquivo,
                                          .Inclusao = registro.Inclusao.Value,
                                          .Oculto = registro.Oculto,
                                          .SubProcessId = registro.SubProcessId,
                                          .SubprocessTitle = GetAttachmentIdentifier(registro.SubProcessId),
                                          .FileName = DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(GetItemPath(itemWorkflowId, False) & If(registro.NomeArquivo, "NULLFILE"),
                                                                                                  GetOriginModuleGuid(registro.AtividadeId),
                                                                                                  New DrataVia.Providers.FileDownloadSourceContext() With {.ProcessId = processoId,
                                                                                                            .ActivityId = registro.AtividadeId,
                                                                                                            .ItemId = itemWorkflowId,
                                                                                                            .OriginModuleGuid = GetOriginModuleGuid(registro.AtividadeId)},
                                                                                                  GetDownloadExpireDate(), registro.ListaAcesso),
                                          .IdAgrupamento = GetAttachmentGroup(registro),
                                          .TipoAnexo = registro.TipoAnexo,
                                          .Tipo = GetAttTypeStr(registro.TipoAnexo),
                                          .ViewerIdentifier = GetViewerId(registro.AtividadeId)
                                      }).ToList(), New List(Of Anexo))
        End Function

        ''' <summary>
        ''' Resolves activity, then module, and returns the module's ViewerIdentifier, or Nothing
        ''' when either lookup finds nothing.
        ''' </summary>
        Private Function GetViewerId(ByVal activityId As Integer) As String
            Dim atividade As WFWorkflow.Objects.Atividade = Domain.Atividade.GetInfo(activityId)

            If atividade IsNot Nothing Then
                Dim modulo As Objects.Modulo = Domain.Modulo.GetInfo(atividade.ModuloId)

                If modulo IsNot Nothing Then
                    Return modulo.ViewerIdentifier
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Guid.Empty for a non-positive activity id, a missing activity or module, a
        ''' module without a Guid string, or any exception. This includes a Guid string the Guid
        ''' constructor rejects, so the download link is then built without a module Guid.
        ''' </summary>
        Friend Function GetOriginModuleGuid(ByVal activityId As Integer) As Guid
            Try
                If activityId > 0 Then
                    Dim atividade As WFWorkflow.Objects.Atividade = Domain.Atividade.GetInfo(activityId)

                    If atividade IsNot Nothing AndAlso atividade.ModuloId > 0 Then
                        Dim modulo As WFWorkflow.Objects.Modulo = Domain.Modulo.GetInfo(atividade.ModuloId)

                        If modulo IsNot Nothing AndAlso Not String.IsNullOrEmpty(modulo.Guid) Then
                            Return New Guid(modulo.Guid)
                        End If
                    End If
                End If
            Catch
                ' Se não obter aqui, não terá o ModuleGUID na query string
            End Try
            Return Guid.Empty
        End Function

        ''' <summary>
        ''' Subprocess 0 and missing subprocesses both map to the "mainprocess" text. Otherwise the
        ''' title is preferred, then the identifier, then "mainprocess" again when both are blank.
        ''' </summary>
        Private Function GetAttachmentIdentifier(ByVal subprocessId As Integer) As String
            If subprocessId = 0 Then
                Return MngGlossary.GetText("mainprocess")
            Else
                Dim subprocess As IWSubprocess = ItemSubProcess.GetInfo(subprocessId)

                If subprocess Is Nothing Then
                    Return MngGlossary.GetText("mainprocess")
                Else
                    If Not String.IsNullOrWhiteSpace(subprocess.Title) Then
                        Return subprocess.Title
                    Else
                        If Not String.IsNullOrWhiteSpace(subprocess.Identifier) Then
                            Return subprocess.Identifier
                        Else
                            Return MngGlossary.GetText("mainprocess")
                        End If
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds the key that decides both version grouping in AgrupaInativos and
        ''' Conteudo/Formulario pairing in AjustaLista.
        ''' </summary>
        Private Function GetAttachmentGroup(ByVal registro As IWAnexo) As String

            Dim attId As String

            ' The key comes from the alias first, then the activity id, then the file name.
            ' Example: alias "Aprov" with subprocess 12 gives "Aprov[12]"; activity 7 with no
            ' alias and subprocess 0 gives "7".
            If Not String.IsNullOrWhiteSpace(registro.AliasAtiv) Then
                attId = registro.AliasAtiv
            Else
                If registro.AtividadeId > 0 Then
                    attId = CStr(registro.AtividadeId)
                Else
                    attId = registro.NomeArquivo
                End If
            End If

            If registro.SubProcessId > 0 Then
                attId = String.Format("{0}[{1}]", attId, registro.SubProcessId)
            End If

            Return attId

        End Function

        ''' <summary>
        ''' A result counts as found only when it is non-null with a positive Id; otherwise the
        ''' AnexoFinalizado store is tried, and Nothing is returned if neither store matches.
        ''' activeOnly is fixed to True in this overload.
        ''' </summary>
        Public Function GetAttachment(ByVal itemWorkflowId As Integer, ByVal atividadeId As String, ByVal subProcessId As Integer, ByVal dataOnly As Boolean) As WFWorkflow.Objects.Interfaces.IWAnexo

            Dim anexoItemInfo As Objects.AnexoItem = AnexoItem.GetInfo(itemWorkflowId, atividadeId, subProcessId, dataOnly, True)

            If anexoItemInfo IsNot Nothing AndAlso anexoItemInfo.Id > 0 Then
                Return anexoItemInfo
            Else

                Dim anexoFinalizadoInfo As Objects.AnexoFinalizado = AnexoFinalizado.GetInfo(itemWorkflowId, atividadeId, subProcessId, dataOnly, True)

                If anexoFinalizadoInfo IsNot Nothing AndAlso anexoFinalizadoInfo.Id > 0 Then
                    Return anexoFinalizadoInfo
                Else
                    Return Nothing
                End If
            End If

        End Function

        ''' <summary>
        ''' Same fallback order as the shorter overload, with activeOnly and attachDateTime passed
        ''' to both stores.
        ''' </summary>
        Public Function GetAttachment(ByVal itemWorkflowId As Integer, ByVal atividadeId As String, ByVal subProcessId As Integer, ByVal dataOnly As Boolean, ByVal activeOnly As Boolean, ByVal attachDateTime As Date) As WFWorkflow.Objects.Interfaces.IWAnexo

            Dim anexoItemInfo As Objects.AnexoItem = AnexoItem.GetInfo(itemWorkflowId, atividadeId, subProcessId, dataOnly, activeOnly, attachDateTime)

            If anexoItemInfo IsNot Nothing AndAlso anexoItemInfo.Id > 0 Then
                Return anexoItemInfo
            Else

                Dim anexoFinalizadoInfo As Objects.AnexoFinalizado = AnexoFinalizado.GetInfo(itemWorkflowId, atividadeId, subProcessId, dataOnly, activeOnly, attachDateTime)

                If anexoFinalizadoInfo IsNot Nothing AndAlso anexoFinalizadoInfo.Id > 0 Then
                    Return anexoFinalizadoInfo
                Else
                    Return Nothing
                End If
            End If

        End Function

        ''' <summary>
        ''' Returns Nothing for a null or empty selection or on any failure; otherwise returns a
        ''' link to the zip, which is built or reused as needed.
        ''' </summary>
        Public Function GetDownloadURL(ByVal itemWorkflowId As Integer, ByVal finalizado As Boolean, ByVal attachmentIds As IEnumerable(Of Integer)) As String
            If attachmentIds Is Nothing OrElse Not attachmentIds.Any Then
                Return Nothing
            Else
                ' The ids are joined in caller order, so {3,1} gives "3|1" and {1,3} gives "1|3".
                ' These produce different hashes, different zip files and separate cache entries.
                Dim selectedAttachments As String = String.Join("|", attachmentIds)
                Dim selectionHash As String = GetSelectionHash(selectedAttachments)
                ' The cache key and the zip name both carry the item id and the selection hash.
                ' Each selection per item therefore has its own file and its own cache entry.
                Dim attachmentCacheKey As String = String.Format("Lorvavex.Attachmente.TEMPFILE.{0}.{1}", itemWorkflowId, selectionHash)
                Dim attachmentZip As String = String.Format("ItemAttachments.{0}.{1}.zip", itemWorkflowId, selectionHash)
                ' This folder holds the generated zip and is also where the attachment files are
                ' read from when the zip is built.
                Dim physicalZipPath As String = GetItemPath(itemWorkflowId, True)
                Dim physicalZipFile As String = physicalZipPath & attachmentZip
                ' The link is computed before any file work, so a cache hit and a rebuild return
                ' the same URI.
                Dim uri As String = DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(GetItemPath(itemWorkflowId, False) & attachmentZip, GetDownloadExpireDate(), String.Empty)

                ' The existing zip is reused only if the file exists and the cache still holds
                ' exactly the same selection string. When the cache entry expires, the next call
                ' rebuilds the file.
                If System.IO.File.Exists(physicalZipFile) AndAlso
                   CacheManagement.GetFromCache(attachmentCacheKey) IsNot Nothing AndAlso
                   CStr(CacheManagement.GetFromCache(attachmentCacheKey)).Equals(selectedAttachments) Then
                    Return uri
                Else
                    Try
                        ' A stale zip is deleted first so that the new archive is not combined
                        ' with old contents.
                        If System.IO.File.Exists(physicalZipFile) Then
                            System.IO.File.Delete(physicalZipFile)
                        End If

                        Dim attachments As New List(Of IWAnexo)

                        For Each attId As Integer In attachmentIds
                            Dim registro As IWAnexo

                            If Not finalizado Then
                                ' Each id is looked up one at a time in the store chosen by
                                ' finalizado.
                                registro = AnexoItem.GetInfo(attId)
                            Else
                                registro = AnexoFinalizado.GetInfo(attId)
                            End If

                            ' Gives records without a file name a synthetic html name. Example:
                            ' Nome "a/b", subprocess 0 and item 55 give "ANEXOITEM_a-b_055.html",
                            ' with the two ids joined without a separator. The slash is replaced
                            ' so it is not read as a folder.
                            If String.IsNullOrWhiteSpace(registro.NomeArquivo) Then
                                registro.NomeArquivo = String.Format("ANEXOITEM_{0}_{1}{2}.html", registro.Nome.Replace("/", "-"), registro.SubProcessId, itemWorkflowId)
                            End If

                            attachments.Add(registro)
                        Next

                        Using Dowloadzip As ZipFile = New ZipFile(physicalZipFile, System.Text.Encoding.UTF8)
                            ' Together with the UTF-8 encoding passed to the constructor, this
                            ' stores entry names with non-ASCII characters correctly.
                            Dowloadzip.UseUnicodeAsNecessary = True

                            ' Records are included only if their Id is one of the requested ids.
                            ' Files missing from the item folder are skipped without error, so the
                            ' zip can hold fewer entries than were requested.
                            For Each arquivo In From f In attachments Where attachmentIds.Contains(f.Id) Select f
                                Dim physicalFile As String = physicalZipPath & arquivo.NomeArquivo
                                If System.IO.File.Exists(physicalFile) Then
                                    ' The "/" directory argument places every file at the root of
                                    ' the archive.
                                    Dowloadzip.AddFile(physicalFile, "/")
                                End If
                            Next

                            Dowloadzip.Save()
                        End Using

                        ' The selection string is cached under the key so that later calls can
                        ' detect reuse. Its lifetime is the setting value, default 5, multiplied
                        ' by 60.
                        CacheManagement.SaveToCache(attachmentCacheKey, selectedAttachments, Settings.GetSetting(Of Integer)("Lorvavex.AttachmentDownloadCache", 5) * 60, Nothing)
                        Return uri
                    Catch ex As Exception
                        ' Any failure during lookup, zipping or caching is reported as an error
                        ' event with the download error code, and the caller receives Nothing.
                        Events.Raise(EventTypes.Error, "DownloadAttachments", ex.ToString, EventCodes.DownloadError_4018, Nothing)
                        Return Nothing
                    End Try
                End If
            End If
        End Function


        ''' <summary>
        ''' Produces the SHA-256 of the UTF-8 selection as 64 uppercase hex characters, since
        ''' BitConverter's dashes are removed.
        ''' </summary>
        Private Function GetSelectionHash(ByVal selection As String) As String
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(selection))).Replace("-", String.Empty)
            End Using
        End Function

    End Module

End Namespace
