' ArchiveItems moves old finished workflow items out of the live system. For each process with Id
' above 1 and a positive Arquivamento day count, it copies each finished item's package into a
' per-process archive folder and records an ItemArquivado with the joined process ids and a merged
' access list. It then deletes the live item and its data folder, which GetItemPath locates. One
' shared counter caps the whole run at MaxArchiveCount, and the False result tells the caller the
' cap was hit. GetUserName keeps resolved names in a shared dictionary.
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects

Public Class Archive

    ''' <summary>
    ''' Shared by every call, so a name resolved once stays cached for the life of the type,
    ''' including the fallback text stored for users that could not be found.
    ''' </summary>
    Private Shared UserDictionary As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Implements the routines that will archive items. Returns <c>False</c>
    ''' if the maximum item count was reached, otherwise returns <c>True</c>.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function ArchiveItems() As Boolean

        Dim Ret As Boolean

        Logs.WriteLog("WFWorkflow Archive", "Archive started @ " & TimeOfDay)
        Dim ProcessedCount As Integer = 0
        ' The cap counts items across all processes in one run, not per process, and defaults to
        ' 100.
        Dim MaxArchiveCount As Integer = Settings.GetSetting(Of Integer)("WFWorkflow.MaxArchiveCount", 100)

        Try

            Dim ProcessoList = WFWorkflow.Services.Processo.List()

            Dim SampleProcessoInfo = WFWorkflow.Services.Processo.GetInfo(1)

            Dim ProcessoInfo As Processo
            Dim ItemInfo As ItemWorkflowFinalizado
            Dim HasProcessoFlag As Integer = 0
            Dim ItemList As IEnumerable(Of ItemWorkflowFinalizado) = Nothing
            Dim ItemPath As String
            Dim ArchivePath As String
            Dim ArchiveZipFileName As String
            Dim ZipFn As String
            Dim ItemProcessoList As IEnumerable(Of WFWorkflow.Objects.Interfaces.IWItemProcesso) = Nothing

            If Not ProcessoList Is Nothing Then
                For Each ProcessoInfo In ProcessoList
                    Try

                        ' Processes with Id 1 or lower are never archived.
                        If ProcessoInfo.Id > 1 Then

                            ' Reset the HasProcessoFlag
                            HasProcessoFlag = 0
                            ItemList = Nothing

                            ' Get all Finished Items that are older than the specified number of days
                            If (ProcessoInfo.Arquivamento > 0 OrElse HasProcessoFlag > 0) Then
                                ' The cutoff is today's midnight minus Arquivamento days, so
                                ' Arquivamento = 30 selects items finished before midnight 30 days
                                ' ago. A value of 0 or less leaves ItemList as Nothing, and the
                                ' process is skipped.
                                ItemList = WFWorkflow.Services.ItemWorkflow.ListFinished(ProcessoInfo.Id, Now.Date.AddDays((-1 * ProcessoInfo.Arquivamento)))
                            End If

                            If ItemList Is Nothing = False AndAlso ItemList.Count > 0 Then

                                ' Get the Archive Path
                                ArchivePath = System.IO.Path.Combine(DrataVia.Library.Settings.GetSetting("WFWorkflow.ArchivePath", "C:\"), String.Format("{0}_{1}\", ProcessoInfo.Alias, ProcessoInfo.Id.ToString("000")).Replace("\\", "\"))

                                ' The folder is the WFWorkflow.ArchivePath setting (default C:\)
                                ' plus Alias_Id, with Id padded to three digits: Alias "RH" and Id
                                ' 7 give "RH_007\". The trailing backslash is required because the
                                ' file name below is appended by plain formatting rather than
                                ' Path.Combine.
                                If Not System.IO.Directory.Exists(ArchivePath) Then
                                    System.IO.Directory.CreateDirectory(ArchivePath)
                                End If

                                For Each ItemInfo In ItemList
                                    Try
                                        ' Get the ItemPath
                                        ItemPath = GetItemPath(ProcessoInfo, ItemInfo)
                                        ' Item 5 gives "WFWORKFLOWITEM_005.wfp", and ids above 999
                                        ' simply print more digits. The Replace collapses a
                                        ' doubled separator where the setting already ended in a
                                        ' backslash.
                                        ArchiveZipFileName = String.Format("{0}WFWORKFLOWITEM_{1}.wfp", ArchivePath, ItemInfo.Id.ToString("000")).Replace("\\", "\")

                                        ' Any earlier archive copy is removed first because
                                        ' File.Copy without the overwrite flag throws when the
                                        ' target exists.
                                        Files.DeleteFile(ArchiveZipFileName)

                                        ZipFn = WFWorkflow.Services.ItemWorkflow.GetPackagePath(ItemInfo, True)

                                        If Not System.IO.File.Exists(ZipFn) Then
                                            ' A missing package is built in the folder part of
                                            ' ZipFn, meaning everything before its last backslash,
                                            ' so it lands at the path that is copied next.
                                            WFWorkflow.Services.ItemWorkflow.CreatePackage(ItemInfo.Id, ZipFn.Substring(0, ZipFn.LastIndexOf("\")))
                                        End If

                                        ' Copy, not move, so the package also remains at its
                                        ' package path.
                                        System.IO.File.Copy(ZipFn, ArchiveZipFileName)

                                        Events.Raise(EventTypes.Archive, "WFWorkflow Archive", "Archived Item " & ItemInfo.Id & " ended @" & ItemInfo.DataFim, EventCodes.ArchiveItem, Nothing)

                                        ' Create the Archived ItemInfo
                                        Dim ItemArquivadoInfo As New ItemArquivado
                                        With ItemArquivadoInfo
                                            .Id = ItemInfo.Id
                                            .DataInicio = ItemInfo.DataInicio
                                            .DataFim = ItemInfo.DataFim
                                            .AreaOrigem = ItemInfo.AreaOrigem
                                            .Finalizado = True
                                            .Id = ItemInfo.Id
                                            .Nome = ItemInfo.Nome
                                            .Status = ItemInfo.Status
                                            .UsuOwner = ItemInfo.UsuOwner

                                            ' Process The ProcessoList
                                            If Not ItemInfo.Processos Is Nothing Then
                                                Dim sbProcessos As New System.Text.StringBuilder, svrProcessos As String
                                                Dim UserList As New List(Of String)

                                                ' ItemInfo.Processos only decides whether this block
                                                ' runs; the entries themselves are fetched again by
                                                ' item id. If that fetch returns Nothing, Processos
                                                ' and ListaAcesso stay unset.
                                                ItemProcessoList = WFWorkflow.Services.ItemProcesso.List(ItemInfo.Id)

                                                ' First, process all Processos
                                                If Not ItemProcessoList Is Nothing Then
                                                    ' Entries with ids 3 and 8 and access lists "a;b"
                                                    ' and "b;c" give Processos "3;8;" (with a trailing
                                                    ' separator) and ListaAcesso "a;b;c". Entries with
                                                    ' id 0 or below are left out of Processos but still
                                                    ' contribute users.
                                                    For A = 0 To ItemProcessoList.Count - 1
                                                        If ItemProcessoList(A).Id > 0 Then
                                                            sbProcessos.Append(ItemProcessoList(A).Id)
                                                            sbProcessos.Append(";")
                                                        End If
                                                        ' Strip the ListaAcesso - Pegar cada email uma vez apenas
                                                        If Not String.IsNullOrWhiteSpace(ItemProcessoList(A).ListaAcesso) Then
                                                            ' Matching is exact and case-sensitive, and a
                                                            ' doubled or trailing semicolon yields an empty
                                                            ' entry that can be added once.
                                                            For Each S In ItemProcessoList(A).ListaAcesso.Split(";")
                                                                If Not UserList.Contains(S) Then
                                                                    UserList.Add(S)
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                    svrProcessos = sbProcessos.ToString
                                                    .Processos = svrProcessos
                                                    .ListaAcesso = String.Join(";", UserList.ToArray)
                                                End If
                                            Else
                                                .Processos = String.Empty
                                                .ListaAcesso = String.Empty
                                            End If
                                        End With

                                        ' Create the new ItemArquivadoInfo
                                        WFWorkflow.Services.ItemArquivado.Create(ItemArquivadoInfo)

                                        ' The archive record is created before the live item is
                                        ' deleted, and its folder is removed last. A failure at
                                        ' any earlier step skips the rest, so the item stays live
                                        ' and is picked up again on a later run.
                                        WFWorkflow.Services.ItemWorkflow.Delete(ItemInfo.Id)

                                        ' Cleanup available disk space
                                        Folders.Delete(ItemPath)

                                        ' Increment Processed Items Counter
                                        ProcessedCount = ProcessedCount + 1
                                        ' This leaves only the item loop; the matching check after
                                        ' it stops the process loop too.
                                        If ProcessedCount >= MaxArchiveCount Then
                                            Exit For
                                        End If

                                    Catch ix As Exception
                                        ' A failed item is logged as a warning and not counted,
                                        ' and the loop goes on to the next item.
                                        Dim Msg As String = String.Format("Error archiving item [{0}]. Skipping to next. {1}", ItemInfo.Id, ix.ToString())
                                        Logs.WriteLog("WFWorflow Archive", Msg, EventLogEntryType.Warning)
                                    End Try
                                Next

                            End If

                        End If

                        ' This check also runs for skipped processes, so once the cap is reached
                        ' no further process is examined.
                        If ProcessedCount >= MaxArchiveCount Then
                            Exit For
                        End If

                    Catch Px As Exception
                        ' Failures outside the item loop, such as listing items or creating the
                        ' archive folder, skip the whole process.
                        Dim Msg As String = String.Format("Error archiving process [{0}]. Skipping to next. {1}", ProcessoInfo.Id, Px.ToString())
                        Logs.WriteLog("WFWorflow Archive", Msg, EventLogEntryType.Warning)
                    End Try
                Next
            End If

        Catch ex As Exception
            ' This is reached only when listing the processes fails. It returns True so the caller
            ' does not read the error as a reached cap.
            Logs.WriteLog("WFWorkflow Archive", ex.ToString(), EventLogEntryType.Error)
            Logs.WriteLog("WFWorkflow Archive", "Archive ended with error @ " & TimeOfDay)
            Return True
        End Try

        Logs.WriteLog("WFWorkflow Archive", String.Format("Archive ended @{0} - Items processed : {1}", CStr(TimeOfDay), ProcessedCount))

        ' Reaching exactly MaxArchiveCount returns False even when nothing is left, so the
        ' following run may process zero items.
        If ProcessedCount >= MaxArchiveCount Then
            Ret = False
        Else
            Ret = True
        End If

        Return Ret

    End Function

    ''' <summary>
    ''' The result is AppDataPath\PortalFolder\AreaFolder\Workflow\Alias_000\Item_0000\ with
    ''' separators normalised to single backslashes.
    ''' </summary>
    Private Shared Function GetItemPath(ProcessoInfo As Processo, ItemInfo As ItemWorkflowFinalizado) As String

        Dim sbPath As New System.Text.StringBuilder
        sbPath.Append(Settings.GetSetting("WFTools.AppDataPath", String.Empty))

        Dim IsNetworkPath As Boolean = False
        ' UNC detection must happen before the collapsing loop, which turns the leading "\\" into
        ' "\"; one backslash is put back afterwards.
        If sbPath.ToString().StartsWith("\\") Then
            IsNetworkPath = True
        End If

        ' Get the Area Information
        Dim AreaInfo = DrataVia.ValdaRex.Management.Area.GetInfo(ProcessoInfo.AreaId)

        sbPath.AppendFormat("\{0}\{1}\", AreaInfo.Portal.Folder, AreaInfo.Folder)
        ' Alias "RH", process 12 and item 45 give "Workflow\RH_012\Item_0045\".
        sbPath.AppendFormat("Workflow\{0}_{1}\Item_{2}\", ProcessoInfo.Alias, ProcessoInfo.Id.ToString("000"), ItemInfo.Id.ToString("0000"))

        ' Replace the forward slashes with "\" and also ensure that no duplicate Backward slashes exist
        Dim ItemPath As String = sbPath.ToString()
        ItemPath = ItemPath.Replace("/", "\")

        ' The loop repeats because one Replace pass turns three backslashes into two.
        While ItemPath.IndexOf("\\") <> -1
            ItemPath = ItemPath.Replace("\\", "\")
        End While

        If IsNetworkPath Then
            ItemPath = "\" & ItemPath
        End If

        Return ItemPath

    End Function

    ''' <summary>
    ''' Returns an empty string when there is no value. The "hh" pattern is a 12-hour hour with no
    ''' AM/PM marker, so 14:30 prints as 02:30.
    ''' </summary>
    Private Shared Function GetDateString(Dateval As Date?) As String

        If Not Dateval.HasValue Then
            Return ""
        ElseIf Dateval.HasValue = False Then
            Return ""
        Else
            Return Dateval.Value.ToString("dd/MM/yyyy hh:mm")
        End If

    End Function

    ''' <summary>
    ''' Ids below 1 return "N/A" without a lookup or caching. Unknown users are cached as "User
    ''' [id]", so they are never looked up again while the cache lives.
    ''' </summary>
    Private Shared Function GetUserName(userId As Integer) As String

        If userId < 1 Then
            Return "N/A"
        Else
            If UserDictionary.ContainsKey(userId) Then
                Return UserDictionary.Item(userId)
            Else
                Dim UserInfo As Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.GetUser(userId)
                Dim UserName As String
                If UserInfo Is Nothing = False AndAlso UserInfo.Id > 0 Then
                    UserName = UserInfo.FullName
                Else
                    UserName = String.Format("User [{0}]", userId)
                End If
                UserDictionary.Add(userId, UserName)
                Return UserName
            End If
        End If

    End Function

End Class
