' Moves finished workflow items into an archive folder. For each process, items that finished
' before that process's retention window are packaged and copied as .wfp files under the archive
' path. Each one is then recorded as an archived item and removed from the finished-item store and
' from its working folder under the application data path. ExecutaArquivamento checks both path
' settings, keeps the optional logger in module state and runs ArchiveItems. A run stops after
' MaxArchiveCount items, and its Boolean result reports whether that cap was reached.
Imports System.IO
Imports System.Text
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

Namespace Engine
    Public Module Arquivamento
        ''' <summary>
        ''' Cached on first read. An empty setting is not cached as a value, so it is read again on
        ''' each access until it is set.
        ''' </summary>
        Private _ArchivePath As String
        Private ReadOnly Property ArchivePath As String
            Get
                If String.IsNullOrWhiteSpace(_ArchivePath) Then
                    _ArchivePath = Settings.GetSetting(Of String)("Lorvavex.Archive.Path", String.Empty)
                End If
                Return _ArchivePath
            End Get
        End Property

        Private _AppDataPath As String
        Private ReadOnly Property AppDataPath As String
            Get
                If String.IsNullOrWhiteSpace(_AppDataPath) Then
                    _AppDataPath = Settings.GetSetting("WFTools.AppDataPath", String.Empty)
                End If
                Return _AppDataPath
            End Get
        End Property

        ''' <summary>
        ''' Nullable so that a value not yet read can be told apart from a stored one. The setting
        ''' falls back to 50 when absent.
        ''' </summary>
        Private _MaxArchiveCount As Integer?
        Private ReadOnly Property MaxArchiveCount As Integer
            Get
                If Not _MaxArchiveCount.HasValue Then
                    _MaxArchiveCount = Settings.GetSetting("Lorvavex.Archive.MaxItems", 50)
                End If
                Return _MaxArchiveCount.Value
            End Get
        End Property

        ''' <summary>
        ''' Set by each ExecutaArquivamento call and read only by the error handler in ArchiveItems.
        ''' Nothing turns logging off.
        ''' </summary>
        Private _InternalLogger As Action(Of String, String, Exception)

        Public Function ExecutaArquivamento(Optional logger As Action(Of String, String, Exception) = Nothing) As Boolean
            ' Both paths are checked before any work starts, so a missing setting fails the whole
            ' run instead of every item.
            If String.IsNullOrWhiteSpace(ArchivePath) Then Throw New Exception("Lorvavex.ArchivePath path not set. Check application settings.")
            If String.IsNullOrWhiteSpace(AppDataPath) Then Throw New Exception("WFTools.AppDataPath path not set. Check application settings.")

            _InternalLogger = logger

            Return ArchiveItems()
        End Function

        ''' <summary>
        ''' Get processes and then archive item workflow finished processes
        ''' </summary>
        ''' <returns></returns>
        Private Function ArchiveItems() As Boolean
            Dim ItensArquivados As Integer = 0
            Dim processos As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo) = Processo.List(0, False)
            ' A single process counts as nothing to archive, because process 1 only supplies the
            ' default period and is skipped in the loop.
            If processos Is Nothing OrElse Not processos.Any() OrElse processos.Count = 1 Then Return False
            ' Process 1 supplies the retention in days for every other process whose own value is
            ' 0.
            Dim defaultArchiveCount As Short = Processo.GetInfo(1).Arquivamento

            For Each processoAtual As DrataVia.WFWorkflow.Objects.Processo In (From p In processos
                                                                                     Where p.Id <> 1
                                                                                     Select p)
                Dim archivePeriod As Short = processoAtual.Arquivamento
                ' Example: an own period of 0 with a default of 30 gives 30. A result below 1
                ' skips the process entirely.
                If archivePeriod = 0 Then archivePeriod = defaultArchiveCount
                If archivePeriod >= 1 Then
                    ' Example: alias "Compras" with Id 7 gives "Compras_007\". The trailing
                    ' backslash lets the package file name be appended directly below.
                    Dim folder As String = $"{processoAtual.Alias}_{processoAtual.Id.ToString("000")}\".Replace("\\", "\")
                    Dim processPackagePath As String = Path.Combine(ArchivePath, folder)

                    If Not Directory.Exists(processPackagePath) Then Directory.CreateDirectory(processPackagePath)

                    ' The cutoff is midnight today minus the period, so a period of 30 lists items
                    ' against the date 30 days ago.
                    For Each itemFinalizado In ItemWorkflowFinalizado.List(processoAtual.Id, Now.Date.AddDays(-1 * archivePeriod), Nothing, 0)
                        If itemFinalizado.DataFim Is Nothing Then Continue For

                        If itemFinalizado.DataFim IsNot Nothing Then
                            Try
                                Dim itemPath As String = GetItemPath(processoAtual, itemFinalizado)
                                ' Example: item 42 under that folder becomes
                                ' "...\Compras_007\WFWORKFLOWITEM_042.wfp".
                                Dim itemPackagePath As String = $"{processPackagePath}WFWORKFLOWITEM_{itemFinalizado.Id.ToString("000")}.wfp".Replace("\\", "\")

                                Dim errors As String = Nothing
                                ' Any earlier copy is removed first, because File.Copy without
                                ' overwrite fails when the target already exists.
                                Files.DeleteFile(itemPackagePath, errors)

                                Dim itemFile As String = Package.GetPackagePath(itemFinalizado, True)
                                ' When no package exists yet, it is generated into the directory
                                ' part of its expected path.
                                If Not File.Exists(itemFile) Then Package.GeraPacote(itemFinalizado.Id, itemFile.Substring(0, itemFile.LastIndexOf("\")))
                                File.Copy(itemFile, itemPackagePath)

                                Dim arquivado As New DrataVia.WFWorkflow.Objects.ItemArquivado
                                With arquivado
                                    .Id = itemFinalizado.Id
                                    .DataInicio = itemFinalizado.DataInicio
                                    .DataFim = itemFinalizado.DataFim
                                    .AreaOrigem = itemFinalizado.AreaOrigem
                                    .Finalizado = True
                                    .Id = itemFinalizado.Id
                                    .Nome = itemFinalizado.Nome
                                    .Status = itemFinalizado.Status
                                    .UsuOwner = itemFinalizado.UsuOwner
                                End With

                                Dim processosItem As IEnumerable(Of DrataVia.WFWorkflow.Objects.ItemProcessoFinalizado) = ItemProcessoFinalizado.List(itemFinalizado.Id, -1, -1, "")
                                If processosItem IsNot Nothing AndAlso processosItem.Any Then
                                    ' Process ids of zero or less are left out of the list.
                                    arquivado.Processos = String.Join(";", (From p In processosItem Where p.Id > 0 Select p.Id))
                                    ' Access entries from all processes are split on ";" and
                                    ' merged into one list without duplicates.
                                    arquivado.ListaAcesso = String.Join(";", (From p In processosItem Where Not String.IsNullOrWhiteSpace(p.ListaAcesso)
                                                                              From acesso In p.ListaAcesso.Split(";"c)
                                                                              Select acesso).Distinct)
                                Else
                                    arquivado.Processos = String.Empty
                                    arquivado.ListaAcesso = String.Empty
                                End If

                                ' The archive record is written before the source is deleted. If
                                ' this step fails, the finished item stays in place for a later
                                ' run.
                                ItemArquivado.Create(arquivado)

                                ItemWorkflowFinalizado.Delete(itemFinalizado.Id)

                                Folders.Delete(itemPath, Nothing)

                                ItensArquivados += 1
                                ' This exits only the item loop; the same check after that loop
                                ' then exits the process loop.
                                If ItensArquivados >= MaxArchiveCount Then Exit For
                            Catch ex As Exception
                                ' The error is logged asynchronously. The failed item is not
                                ' counted, and the remaining items still run.
                                _InternalLogger?.BeginInvoke("Lorvavex Archive", $"Error on achiving item {itemFinalizado.Id}:", ex, Nothing, Nothing)
                            End Try
                        End If
                    Next

                    If ItensArquivados >= MaxArchiveCount Then Exit For
                End If
            Next

            ' True only when the cap was hit, so eligible items may still remain for another run.
            Return ItensArquivados >= MaxArchiveCount
        End Function

        ''' <summary>
        ''' Builds the item's working folder as AppDataPath\portal folder\area
        ''' folder\Workflow\Alias_007\Item_0042\.
        ''' </summary>
        Private Function GetItemPath(ProcessoInfo As DrataVia.WFWorkflow.Objects.Processo, ItemInfo As DrataVia.WFWorkflow.Objects.ItemWorkflowFinalizado) As String
            Dim sb As New StringBuilder

            sb.Append(Settings.GetSetting("WFTools.AppDataPath", String.Empty))

            Dim isNetworkPath As Boolean = False
            If sb.ToString.StartsWith("\\") Then isNetworkPath = True

            Dim areaInfo As DrataVia.ValdaRex.ValueObjects.Area = DrataVia.ValdaRex.Management.Area.GetInfo(ProcessoInfo.AreaId)

            sb.AppendFormat("\{0}\{1}\", areaInfo.Portal.Folder, areaInfo.Folder)
            sb.AppendFormat("Workflow\{0}_{1}\Item_{2}\", ProcessoInfo.Alias, ProcessoInfo.Id.ToString("000"), ItemInfo.Id.ToString("0000"))
            Dim tempItemPath As String = sb.ToString

            tempItemPath = tempItemPath.Replace("/", "\")

            ' Repeats until no doubled separator is left, because one pass turns three backslashes
            ' into two.
            While tempItemPath.IndexOf("\\") <> -1
                tempItemPath = tempItemPath.Replace("\\", "\")
            End While

            ' Collapsing also reduced a UNC prefix "\\server" to "\server", so one backslash is
            ' put back here.
            If isNetworkPath Then
                tempItemPath = "\" & tempItemPath
            End If

            Return tempItemPath
        End Function
    End Module
End Namespace
