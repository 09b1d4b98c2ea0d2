' Builds the archive package for a finished workflow item. GeraPacote loads the item, writes an
' XML description of it into the item folder, and writes one GPS image per process item into the
' same folder. The XML covers its process items, their messages, the attachments and the history.
' It then zips that whole folder into a .wfp file. GetDateString formats every date attribute in
' that XML, and the two GetPackagePath overloads rebuild the same .wfp file name from the item's
' folder. The XML stream is closed before zipping so that the archive receives a complete file.
Imports System.Xml
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports Ionic.Zip
Imports System.IO
Imports DrataVia.WFWorkflow.Objects.Constantes

Namespace Engine
''' <summary>
''' Holds the package routines: GeraPacote writes the package to disk, and GetPackagePath returns
''' where the .wfp for an item is expected to be.
''' </summary>
Public Module Package
    ''' <summary>Gera o pacote do item de workflow finalizado</summary>
    ''' <param name="itemWorkflowId">Identificador único da instância do workflow</param>

    Public Sub GeraPacote(itemWorkflowId As Integer, itemPath As String)
        ' Declared outside the Try so that the Finally block can close the XML file even when an
        ' exception is thrown before the normal close.
        Dim iis As System.IO.FileStream = Nothing
        Try


            ' The folder path is later joined to file names with plain concatenation, so it must
            ' end in a backslash; a path ending in "Item5" becomes "Item5\".
            If Not itemPath.EndsWith("\") Then
                itemPath += "\"
            End If

            ' Field list handed to ItemWorkflowFinalizado.GetInfo together with the item id; the
            ' returned object supplies every ITEMWORKFLOW attribute and the Processos list
            ' iterated below.
            Dim fields As New List(Of String) From {
                "Processos(0).CounterId"
            }
            Dim iwf As Objects.ItemWorkflowFinalizado = ItemWorkflowFinalizado.GetInfo(itemWorkflowId, fields)

            'garante que o diretorio existe
            Folders.Create(itemPath, Nothing)

            Dim xfn As String = itemPath & "WFITEMINFO.XML"
            Files.DeleteFile(xfn, Nothing)
            ' The old .wfp is removed before zipping because it lives in the same folder that
            ' AddDirectory archives later; if it stayed, it would be packed into the new archive.
            Files.DeleteFile(itemPath & "WFWORKFLOWITEM_" & iwf.Id.ToString("000") & ".wfp", Nothing)

            ' FileMode.Create creates the file or truncates an existing one, so each run starts
            ' from an empty XML.
            iis = System.IO.File.Open(itemPath & "WFITEMINFO.XML", FileMode.Create)
            Dim writer As New System.Xml.XmlTextWriter(iis, System.Text.Encoding.UTF8)
            writer.Formatting = System.Xml.Formatting.Indented

            ' Version data comes from the file version of the running assembly; a file version of
            ' 3.2.1 gives Version "3" and Release "3.2.1".
            Dim assemblyVersion As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
            writer.WriteStartElement("WFWORKFLOW")
            writer.WriteAttributeString("Version", assemblyVersion.FileMajorPart)
            writer.WriteAttributeString("Release", assemblyVersion.FileMajorPart & "." & assemblyVersion.FileMinorPart & "." & assemblyVersion.FileBuildPart)
            writer.WriteAttributeString("Name", iwf.Nome)
            writer.WriteAttributeString("Path", itemPath)

            ' ITEMWORKFLOW stays open until the end, so ITENS, ANEXOS and HISTORICOS are all
            ' written as its children, and it sits inside the WFWORKFLOW root.
            writer.WriteStartElement("ITEMWORKFLOW")
            With iwf
                writer.WriteAttributeString("AREAORIGEM", .AreaOrigem)
                writer.WriteAttributeString("DATAFIM", GetDateString(.DataFim))
                writer.WriteAttributeString("DATAINICIO", GetDateString(.DataInicio))
                writer.WriteAttributeString("ID", .Id)
                writer.WriteAttributeString("ITEMORIGEM", .ItemOrigem)
                writer.WriteAttributeString("NOME", .Nome)
                writer.WriteAttributeString("PROCESSOORIGEM", .ProcessoOrigem)
                writer.WriteAttributeString("READONLY", .ReadOnly)
                writer.WriteAttributeString("STATUS", .Status)
                writer.WriteAttributeString("USUOWNER", .UsuOwner)
                writer.WriteAttributeString("USUOWNERNAME", Tools.Dados.GetUserName(.UsuOwner))

            End With

            writer.WriteStartElement("ITENS")
            Dim iwp As IWItemProcesso
            ' For each process item, a PROCESSO element and an ITEMPROCESSO element are written as
            ' siblings inside ITENS; only ITEMPROCESSO carries the nested MENSAGENS.
            For i As Integer = 0 To iwf.Processos.Count - 1
                iwp = iwf.Processos(i)

                ' The image is written into the item folder as ITEM_<id>_GPS.jpg, so the later
                ' AddDirectory picks it up with the XML.
                GPSWriter.GeneratePackageGpsImage(iwp.Id, System.IO.Path.Combine(itemPath, String.Format("ITEM_{0}_GPS.jpg", iwp.Id)))

                Dim prc As DrataVia.WFWorkflow.Objects.Processo = Domain.Processo.GetInfo(iwp.ProcessoId)

                writer.WriteStartElement("PROCESSO")

                With prc
                    writer.WriteAttributeString("ID", .Id)
                    writer.WriteAttributeString("NOME", .Nome)
                    writer.WriteAttributeString("DESCRICAO", .Descricao)
                    writer.WriteAttributeString("USUCRIADOR", .UsuCriador)
                    writer.WriteAttributeString("USUCRIADORNAME", Dados.GetUserName(.UsuCriador))
                    writer.WriteAttributeString("CRIACAO", GetDateString(.Criacao))
                    writer.WriteAttributeString("USUALTERADOR", .UsuAlterador)
                    writer.WriteAttributeString("USUALTERADORNAME", Dados.GetUserName(.UsuAlterador))
                    writer.WriteAttributeString("ALTERACAO", GetDateString(.Alteracao))
                    writer.WriteAttributeString("GESTORES", .Gestores)
                    ' Manager names are resolved from the Gestores value and joined with
                    ' semicolons into one attribute.
                    writer.WriteAttributeString("GESTORNAMES", String.Join(";", AccessManagement.Security.GetListNames(.Gestores)))
                End With
                writer.WriteEndElement()
                writer.Flush()

                writer.WriteStartElement("ITEMPROCESSO")
                With iwp
                    writer.WriteAttributeString("COUNTERID", .CounterId)
                    writer.WriteAttributeString("DATAINICIO", GetDateString(.DataInicio))
                    writer.WriteAttributeString("FINALIZADO", .Finalizado)
                    writer.WriteAttributeString("ID", .Id)
                    writer.WriteAttributeString("LISTAACESSO", .ListaAcesso)
                    writer.WriteAttributeString("LOCALIDADE", .Localidade)
                    writer.WriteAttributeString("PRIORIDADE", .Prioridade)
                    writer.WriteAttributeString("PROCESSOID", .ProcessoId)
                    writer.WriteAttributeString("STATUSCOLOR", .StatusColor)
                End With

                writer.WriteStartElement("MENSAGENS")

                For Each message As Objects.Mensagens In Mensagens.List(0, iwp.Id, False, 0)
                    writer.WriteStartElement("MENSAGEM")
                    With message
                        writer.WriteAttributeString("ID", .Id)
                        writer.WriteAttributeString("FROM", .SenderId)
                        writer.WriteAttributeString("TO", .Recipient)
                        writer.WriteAttributeString("CC", .CarbonCopy)

                        writer.WriteAttributeString("MESSAGEDATE", GetDateString(.DateCreated))
                        writer.WriteAttributeString("SUBJECT", .Subject)
                        writer.WriteAttributeString("MESSAGE", .Message)
                        writer.WriteAttributeString("PARENTID", .ParentId)
                        writer.WriteAttributeString("SENDERSTEP", .SenderStep)
                    End With
                    writer.WriteEndElement()
                    writer.Flush()
                Next
                ' Closes MENSAGENS; the next WriteEndElement closes ITEMPROCESSO, which keeps the
                ' nesting balanced for each pass of the loop.
                writer.WriteEndElement()
                writer.Flush()

                writer.WriteEndElement()
                writer.Flush()
            Next
            writer.WriteEndElement()
            writer.Flush()

            writer.WriteStartElement("ANEXOS")

            ' A Nothing result from AnexoFinalizado.List is replaced by an empty array, so ANEXOS
            ' is then written with no children instead of failing.
            For Each anexo As Objects.AnexoFinalizado In If(AnexoFinalizado.List(iwf.Id, -1, False, True), New Objects.AnexoFinalizado() {})
                writer.WriteStartElement("ANEXO")
                With anexo
                    writer.WriteAttributeString("ALIASATIV", .AliasAtiv)
                    writer.WriteAttributeString("ATIVIDADEID", .AtividadeId)
                    writer.WriteAttributeString("ID", .Id)
                    writer.WriteAttributeString("LISTAACESSO", .ListaAcesso)
                    writer.WriteAttributeString("ATIVO", .Ativo)
                    writer.WriteAttributeString("CONTENT", .Content)
                    writer.WriteAttributeString("INCLUSAO", GetDateString(.Inclusao))
                    writer.WriteAttributeString("DESCRICAO", .Descricao)
                    writer.WriteAttributeString("MODULO", .Modulo)
                    writer.WriteAttributeString("NOME", .Nome)
                    writer.WriteAttributeString("NOMEARQUIVO", .NomeArquivo)
                    writer.WriteAttributeString("PROCESSOID", .ProcessoId)
                    writer.WriteAttributeString("TIPOANEXOINT", .TipoAnexoInt)
                    writer.WriteAttributeString("USERID", .UserId)
                    writer.WriteAttributeString("USERNAME", Dados.GetUserName(.UserId))
                End With
                writer.WriteEndElement()
                writer.Flush()
            Next

            writer.WriteEndElement()
            writer.Flush()

            writer.WriteStartElement("HISTORICOS")

            ' History is ordered by recording time and then by Id, so entries sharing the same
            ' Gravacao still appear in a fixed order.
            Dim lst = HistoricoFinalizado.List(iwf.Id, -1, -1, -1, -1, HistoryLogLevel.outras).Select(Function(h) h).OrderBy(Function(h) h.Gravacao).ThenBy(Function(h) h.Id)

            Dim etapa As Objects.EtapaProcesso

            For Each historico As Objects.HistoricoFinalizado In lst
                ' Each history entry looks up its stage separately; the lookup result is checked
                ' below before its name is used.
                etapa = EtapaProcesso.GetInfo(historico.EtapaId, Nothing)
                writer.WriteStartElement("HISTORICO")
                With historico


                    writer.WriteAttributeString("ID", .Id)
                    writer.WriteAttributeString("ACAOID", .AcaoId)
                    writer.WriteAttributeString("ATIVO", .Ativo)
                    writer.WriteAttributeString("DESCRICAO", .Descricao)
                    writer.WriteAttributeString("GRAVACAO", GetDateString(.Gravacao))

                    writer.WriteAttributeString("ETAPAID", .EtapaId)
                    ' The stage name is written only when EtapaId is positive and the loaded stage
                    ' has that same Id; an entry with EtapaId 0 gets ETAPA="".
                    If .EtapaId > 0 AndAlso etapa IsNot Nothing AndAlso etapa.Id = .EtapaId Then
                        writer.WriteAttributeString("ETAPA", etapa.Nome)
                    Else
                        writer.WriteAttributeString("ETAPA", "")
                    End If

                    writer.WriteAttributeString("ETAPAITEMID", .EtapaItemId)
                    writer.WriteAttributeString("PROCESSOID", .ProcessoId)
                    writer.WriteAttributeString("STATUS", historico.Status)

                    writer.WriteAttributeString("TIPOACAOINT", .TipoAcao)

                    ' TIPOACAOINT keeps the raw action type, while TIPOACAO gets glossary text:
                    ' tasks map to "activity", process and subprocess steps to "wfstep", decisions
                    ' to "decision", and any other value to "process".
                    Select Case historico.TipoAcao
                        Case ComponenteProcesso.Task, ComponenteProcesso.TaskLibrary
                            writer.WriteAttributeString("TIPOACAO", MngGlossary.GetText("activity"))
                        Case ComponenteProcesso.Process, ComponenteProcesso.Subprocesso, ComponenteProcesso.SubprocessoLibrary
                            writer.WriteAttributeString("TIPOACAO", MngGlossary.GetText("wfstep"))
                        Case ComponenteProcesso.Decision, ComponenteProcesso.DecisionLibrary
                            writer.WriteAttributeString("TIPOACAO", MngGlossary.GetText("decision"))
                        Case Else
                            writer.WriteAttributeString("TIPOACAO", MngGlossary.GetText("process"))
                    End Select

                    writer.WriteAttributeString("USREXECUTOR", .UsrExecutor)
                    writer.WriteAttributeString("USREXECUTORNAME", Dados.GetUserName(.UsrExecutor))

                End With

                writer.WriteEndElement()
                writer.Flush()
            Next
            writer.WriteEndElement()
            writer.Flush()

            ' Closes ITEMWORKFLOW; the following WriteEndElement closes the WFWORKFLOW root.
            writer.WriteEndElement()
            writer.Flush()

            writer.WriteEndElement()
            writer.Flush()

            ' The writer and stream are closed before zipping so that the XML is fully on disk and
            ' the file is no longer held open when it is archived.
            writer.Close()
            iis.Close()

            'Zips the package
            Dim oldImpersonationContext As String = Impersonation.StartImpersonation(Settings.GetSetting(Of String)("WFFramework.Security.Credentials", String.Empty))
            Try
            ' The archive name matches GetPackagePath: the item Id padded to three digits, so Id 7
            ' gives WFWORKFLOWITEM_007.wfp.
            Using zip As New ZipFile(itemPath & "WFWORKFLOWITEM_" & iwf.Id.ToString("000") & ".wfp")
                zip.Password = "PACKAGE_PASSWORD_PLACEHOLDER"
                zip.UseUnicodeAsNecessary = True
                ' Adds every file in the item folder at the archive root, including the XML, the
                ' GPS images and anything else already in the folder.
                zip.AddDirectory(itemPath, "")
                zip.Save()
            End Using
            Finally
                ' Runs even if zipping fails, so the context returned by StartImpersonation is
                ' always handed back.
                Impersonation.EndImpersonation(oldImpersonationContext)
            End Try

        Catch ex As Exception

            ' Any failure in the build is logged as a critical event carrying the item id and the
            ' exception text. It is not rethrown, so the caller returns normally either way.
            Monitoring.Events.Raise(
                                    Monitoring.EventTypes.Critical,
                                   "WFWorkflow.Package.Create",
                                   "Item : " & itemWorkflowId & vbNewLine & ex.ToString,
                                   Monitoring.EventCodes.WFPrepareForFinalizationErr,
                                   Nothing
                               )

        Finally
            ' Covers the paths where an exception happened before the stream was closed above.
            If iis IsNot Nothing Then
                iis.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Converte uma data no formato esperado: dd/MM/yyyy HH:mm pois o formato default
    ''' é dependente das configurações regionais do sistema (máquina/webserver)
    ''' </summary>
    Private Function GetDateString(ByVal Dateval As Nullable(Of Date)) As String

        ' A missing date yields an empty string, so the attribute is still written.
        If Not Dateval.HasValue Then
            Return ("")
        End If

        ' HH gives a 24-hour clock, so a time of 2:07 in the afternoon is written as 14:07.
        Return Dateval.Value.ToString("dd/MM/yyyy HH:mm")

    End Function

    ''' <summary>
    ''' Joins the folder from Dados.GetItemPath directly to the file name, so it relies on that
    ''' folder ending with a separator; Ids above 999 keep all digits, for example
    ''' WFWORKFLOWITEM_1234.wfp.
    ''' </summary>
    Function GetPackagePath(itemWorkflow As IWItemWorkflow, fisico As Boolean) As String
        Return $"{DrataVia.WFWorkflow.Domain.Tools.Dados.GetItemPath(itemWorkflow, fisico)}WFWORKFLOWITEM_{itemWorkflow.Id.ToString("000")}.wfp"
    End Function

    Function GetPackagePath(itemWorkflowId As Integer, fisico As Boolean) As String
        ' Loads the item by id with ItemWorkflow.GetInfo and passes it to the overload above, with
        ' fisico forwarded unchanged.
        Return GetPackagePath(ItemWorkflow.GetInfo(itemWorkflowId, Nothing), fisico)
    End Function

End Module
End Namespace
