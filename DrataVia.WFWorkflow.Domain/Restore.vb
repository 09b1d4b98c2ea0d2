' Manages restore points for a workflow process: it exports the process to a .wex file, copies the
' file into a backup folder per process and per backup type, lists those files with readable
' aliases, and rolls a process back to a chosen file. CreateRestorePoint and ListRestorePoints
' both find their folders through GetRestorePointFilePath and describe each file through
' ToRestorePointInfo, which reads back the timestamp embedded in the file name. RestoreProcess
' runs in a fixed order. It loads the import parameters, then re-creates with their original ids
' the components the file marks for insertion. It clears the cache and reloads the parameters,
' imports into the existing process, and only then reapplies saved step items from .bkp files
' beside the .wex. Backup and listing log their failures and return quietly, while the restore
' entry points throw when the process is not found.
Imports Newtonsoft.Json
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao.Restore
Imports DrataVia.WFWorkflow.Objects.Interfaces

Public Module Restore


#Region " Create "

    ''' <summary>
    ''' Cria arquivo de BackUp
    ''' </summary>
    ''' <param name="backupType">Tipo de Backup</param>
    ''' <returns>Arquivo de backup</returns>
    Public Function CreateRestorePoint(processId As Integer, backupType As String) As String

        ' Stays empty unless a copy is made, so an empty result means no restore point was
        ' written; a failure after the name is built still returns that name.
        Dim backupFile As String = String.Empty

        Try

            ' Ids below 1 are treated as no process and return the empty string before any
            ' settings or file access.
            If processId < 1 Then Return backupFile

            Dim pInfo = Domain.Processo.GetInfo(processId)

            ' The Catch below turns this throw into a logged error and an empty return.
            If pInfo Is Nothing OrElse pInfo.Id = 0 Then Throw New Exception(String.Format("Process [{0}] not found for backup !!!", processId))

            ' The setting caps how many restore points are kept in each backup-type folder, 5 when
            ' it is not configured.
            Dim backupCount As Integer = DrataVia.Library.Settings.GetSetting("WF.Lorvavex.ProcessRestorePointCount", 5)

            ' Blank types fall into the USER folder, so callers passing Nothing or "" share one
            ' rotation.
            If String.IsNullOrWhiteSpace(backupType) Then backupType = "USER"

            ' IMPORT restore points are never pruned: Integer.MaxValue serves as the unlimited
            ' marker that is tested again before pruning.
            If backupType = "IMPORT" Then backupCount = Integer.MaxValue

            ' A configured count of 0 or less turns restore points off for every type except
            ' IMPORT.
            If backupCount < 1 Then Return backupFile

            ' The export yields a path that MapPath turns into a physical one; this needs
            ' HttpContext.Current, so outside a web request the call fails and the failure is only
            ' logged.
            Dim backupFileTemp As String = System.Web.HttpContext.Current.Server.MapPath(Domain.Export.ExportaProcesso(pInfo.Id))

            ' If the export produced no file, nothing is copied and the result stays empty.
            If (Not String.IsNullOrWhiteSpace(backupFileTemp)) AndAlso System.IO.File.Exists(backupFileTemp) Then

                ' This call also creates the type folder when it does not exist yet.
                Dim filePath As String = GetRestorePointFilePath(pInfo, backupType)

                ' The name is the cleaned process name plus a stamp in yyyyMMddHHmm form, which
                ' ToRestorePointInfo parses back; two backups of one type within the same minute
                ' get the same name.
                backupFile = System.IO.Path.Combine(filePath, String.Format("{0}_{1}.wex", DrataVia.Library.Text.ClearString(pInfo.Nome), Now.ToString("yyyyMMddHHmm")))

                ' Overwrite is allowed, so a second backup in the same minute replaces the first
                ' instead of failing.
                System.IO.File.Copy(backupFileTemp, backupFile, True)

                If Not backupCount = Integer.MaxValue Then

                    ' GetFiles returns full paths, and Path.Combine keeps a rooted second argument
                    ' unchanged, so each FilePath is the file's full path; the list includes the
                    ' file just copied.
                    Dim currentFiles As RestorePointInfo() = System.IO.Directory.GetFiles(filePath, "*.wex").Select(Function(f) ToRestorePointInfo(filePath, f, pInfo)).ToArray

                    If currentFiles.Count > backupCount Then

                        ' Example: with a limit of 5 and 7 files in the folder, the 2 oldest are
                        ' deleted.
                        Dim f_count As Integer = currentFiles.Count - backupCount

                        ' Oldest first by the stamp parsed from the name; a file without a valid
                        ' 12-character stamp gets the current time, so it sorts as newest and is
                        ' never the one removed.
                        For Each oldFile In currentFiles.OrderBy(Function(f) f.FileTimestamp).Select(Function(f) f).Take(f_count)

                            System.IO.File.Delete(oldFile.FilePath)

                        Next

                    End If

                End If

            End If

        Catch ex As Exception

            ' Every failure ends here, including the not-found throw and file errors; the caller
            ' only sees the returned string.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process CreateRestorePoint", ex.ToString, Monitoring.EventCodes.Export, Nothing)

        End Try

        Return backupFile

    End Function


    ''' <summary>
    ''' Builds restore point info from a path alone, recovering the process from the backup folder
    ''' name before delegating to the three-argument overload.
    ''' </summary>
    Private Function ToRestorePointInfo(filePath As String, fileName As String) As RestorePointInfo

        Dim pInfo As Objects.Processo = Nothing

        Try

            ' Takes the folder segment after "!BACKUP\", which GetRestorePointFilePath writes as
            ' NAME_id, e.g. ORDERS_007.
            Dim x As String = Library.Text.GetEnclosedContent(fileName, "!BACKUP\", "\", 0, False)

            If Not String.IsNullOrWhiteSpace(x) Then

                ' Takes the text after the first underscore, so ORDERS_007 gives 007, read as id
                ' 7. If the cleaned name itself holds an underscore, the remainder is not numeric
                ' and the process stays unknown.
                Dim y As String = x.Substring(x.IndexOf("_") + 1)

                If IsNumeric(y) Then

                    pInfo = Domain.Processo.GetInfo(CInt(y))

                End If

            End If

        Catch ex As Exception

            ' A lookup failure is only logged; the info is still built, without process data.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Restore", ex.ToString, Monitoring.EventCodes.Restore, Nothing)

        End Try

        ' With pInfo still Nothing, the overload leaves the process name and alias as the raw file
        ' name.
        Return ToRestorePointInfo(filePath, fileName, pInfo)

    End Function

    ''' <summary>
    ''' Converte nome do arquivo em dados do Ponto de Retorno
    ''' </summary>
    ''' <param name="filePath">Caminho do Arquivo</param>
    ''' <param name="fileName">Nome do Arquivo</param>
    ''' <returns>Dados do Ponto de Retorno</returns>
    Private Function ToRestorePointInfo(filePath As String, fileName As String, pInfo As Objects.Processo) As RestorePointInfo

        ' These defaults survive when parsing fails: the file name as process name and alias, and
        ' the current time as timestamp.
        Dim returnValue As New RestorePointInfo With {.FileName = fileName,
                                                      .FilePath = System.IO.Path.Combine(filePath, fileName),
                                                      .ProcessName = fileName,
                                                      .FileTimestamp = Now,
                                                      .FileAlias = fileName}

        Try

            ' The search starts just before the last backslash, so the "_" and "." found belong to
            ' the file name, not the folders; for NAME_ followed by a 12-digit stamp and .wex, the
            ' enclosed text is the stamp.
            Dim x As String = Library.Text.GetEnclosedContent(fileName, "_", ".", fileName.LastIndexOf("\") - 1, False)

            ' Only a 12-character stamp is parsed: characters 0-3 give the year, 4-5 the month,
            ' 6-7 the day, 8-9 the hour and 10-11 the minute, with seconds fixed at 0. Non-digits
            ' make CInt throw, which the Catch logs, and the default time stays.
            If Not String.IsNullOrWhiteSpace(x) AndAlso x.Length = 12 Then

                returnValue.FileTimestamp = New DateTime(CInt(x.Substring(0, 4)), CInt(x.Substring(4, 2)), CInt(x.Substring(6, 2)), CInt(x.Substring(8, 2)), CInt(x.Substring(10, 2)), 0)

            End If

            ' Only with a known process is the alias rebuilt; otherwise the defaults above are
            ' returned.
            If pInfo IsNot Nothing Then

                returnValue.ProcessName = pInfo.Nome

                ' The last path segment is the backup-type folder, such as USER or IMPORT. It is
                ' lower-cased and looked up in the glossary for a display word, falling back to
                ' the folder name itself.
                Dim info() As String = filePath.Split("\"c)

                Dim key As String = MngGlossary.GetText(info(info.Count - 1).ToLower)

                If String.IsNullOrWhiteSpace(key) Then key = info(info.Count - 1).ToLower

                ' The alias reads Name-type[date-time], using the current culture's short date and
                ' time formats.
                returnValue.FileAlias = String.Format("{0}-{1}[{2}-{3}]", pInfo.Nome, key, returnValue.FileTimestamp.ToShortDateString, returnValue.FileTimestamp.ToShortTimeString)

            End If

        Catch ex As Exception

            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Restore", ex.ToString, Monitoring.EventCodes.Restore, Nothing)

        End Try

        Return returnValue

    End Function

#End Region

#Region " List "

    ''' <summary>
    ''' Lista Pontos de Retorno do Processo informado
    ''' </summary>
    ''' <param name="processId">Id do Processo</param>
    ''' <returns>Lista de Pontos de Retorno do Processo informado</returns>
    Public Function ListRestorePoints(processId As Integer) As IEnumerable(Of RestorePointInfo)

        ' Returns Nothing rather than an empty list when anything fails, so callers must check for
        ' it.
        Try

            Dim pInfo = Domain.Processo.GetInfo(processId)

            If pInfo Is Nothing OrElse pInfo.Id = 0 Then Throw New Exception(String.Format("Process [{0}] not found for restore !!!", processId))

            ' An empty type yields the process root folder, which holds the type folders.
            Dim filePath As String = GetRestorePointFilePath(pInfo, String.Empty)

            Dim lstFiles As New List(Of RestorePointInfo)

            ' Files directly under the process folder are listed first, then those one level down
            ' in each type folder; deeper folders are not scanned.
            Dim listOfFiles() As String = System.IO.Directory.GetFiles(filePath, "*.wex")

            If listOfFiles.Length > 0 Then lstFiles.AddRange(listOfFiles.Select(Function(f) ToRestorePointInfo(filePath, f, pInfo)).ToArray)

            For Each dirName In System.IO.Directory.GetDirectories(filePath)

                listOfFiles = System.IO.Directory.GetFiles(dirName, "*.wex")

                ' dirName is passed instead of filePath, so the alias shows the type folder's
                ' name.
                If listOfFiles.Length > 0 Then lstFiles.AddRange(listOfFiles.Select(Function(f) ToRestorePointInfo(dirName, f, pInfo)).ToArray)

            Next

            Return lstFiles

        Catch ex As Exception

            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Restore", ex.ToString, Monitoring.EventCodes.Restore, Nothing)

        End Try

        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Recupera o caminho de armazenamento do Arquivo para o processo informado
    ''' </summary>
    ''' <param name="pInfo">Dados do Processo</param>
    ''' <param name="backupType">Tipo de Backup</param>
    ''' <returns>Caminho de armazenamento do Arquivo</returns>
    Public Function GetRestorePointFilePath(pInfo As Objects.Processo, backupType As String) As String

        ' Layout is export path\!BACKUP\NAME_id\type, where NAME is the cleaned, upper-cased
        ' process name and id is padded to at least three digits (7 gives 007, 1234 stays 1234).
        Dim filePath As String = Export.GetExportPath(pInfo)

        filePath = IO.Path.Combine(filePath, String.Format("!BACKUP\{0}_{1}\{2}", Library.Text.ClearString(pInfo.Nome).ToUpper, pInfo.Id.ToString("000"), backupType))

        ' Created on demand, so both backup and listing can rely on the folder existing.
        If Not System.IO.Directory.Exists(filePath) Then System.IO.Directory.CreateDirectory(filePath)

        Return filePath

    End Function

    ''' <summary>
    ''' Prepara dados para ação de Restauração
    ''' </summary>
    ''' <param name="fileName">Nome do Arquivo a ser restaurado</param>
    ''' <param name="processId">Processo a ser Restaurado</param>
    ''' <returns>Parametros para Ação de Restauração</returns>
    Public Function PrepareRestoreProcess(fileName As String, processId As Integer) As Objects.Execucao.Export.ImportParameters

        ' Throws instead of logging, so a missing process reaches the caller.
        Dim pInfo = Domain.Processo.GetInfo(processId)

        If pInfo Is Nothing OrElse pInfo.Id = 0 Then Throw New Exception(String.Format("Process [{0}] not found for restore !!!", processId))

        ' Loads the file's import parameters within the process's own area, aimed at the existing
        ' process id.
        Return Domain.Import.CarregaParametros(fileName, pInfo.AreaId, processId)

    End Function

    ''' <summary>
    ''' Processo de RollBack
    ''' </summary>
    ''' <param name="fileName">Nome do arquivo para Restaurar Processo</param>
    ''' <param name="processId">Id do Processo Alvo do Restore</param>
    ''' <returns>Resultado da Importação do Processo modificado</returns>
    Public Function RestoreProcess(fileName As String, processId As Integer) As Objects.ImportResult

        ' Same check as PrepareRestoreProcess: a missing process throws to the caller.
        Dim pInfo = Domain.Processo.GetInfo(processId)

        If pInfo Is Nothing OrElse pInfo.Id = 0 Then Throw New Exception(String.Format("Process [{0}] not found for restore !!!", processId))

        ' This first load is used to find which components the file would insert.
        Dim allparams As Objects.Execucao.Export.ImportParameters = Domain.Import.CarregaParametros(fileName, pInfo.AreaId, processId)

        ' Operations typed Insert mark components the import would create anew; they get their
        ' backed-up ids restored before the import runs.
        Dim insertdata = (From e In allparams.ExecutionData Where e.Operation = Execucao.Export.OperationType.Insert Select e)

        If Not insertdata Is Nothing AndAlso insertdata.Any Then

            ' Materialized so one fixed set drives both the id restore now and the step-item
            ' restore after the import.
            insertdata = insertdata.ToArray

            ' Writes these components with their backed-up ids before the import sees them.
            ForceIdentityInsert(insertdata, allparams.ImportedInfo)

            ' The cache is cleared and the parameters are reloaded, so the import is planned
            ' against the rows just written rather than cached data.
            DrataVia.Library.CacheManagement.ClearAllCache()

            allparams = Domain.Import.CarregaParametros(fileName, pInfo.AreaId, processId)

        End If

        ' Related items come from a separate read of the same file.
        Dim info = Domain.Import.PreparaImportacao(fileName)

        ' Each related item is mapped to its own value, so the restore keeps the file's references
        ' instead of remapping them.
        If info.RelatedItems?.Any Then

            Dim lst As New List(Of RelatedItemsInfo)

            For Each itm In info.RelatedItems

                itm.NewValue = itm.ItemValue

                lst.Add(itm)

            Next

            allparams.RelatedMapping = lst

        End If

        ' FileName is set so RestoreStepItems can find the .bkp files beside the .wex.
        allparams.FileName = fileName

        ' Points the import at the existing process so it is updated in place.
        allparams.UpdateProcessId = processId

        ' RECOVERYRESTORE marks this import as a restore.
        Dim restoreResult = Domain.Import.ImportaProcesso(allparams, "RECOVERYRESTORE")

        ' Step items are reapplied only when the import did not end in errors and some components
        ' were force-inserted; a failure there adds an error message to restoreResult.
        If Not restoreResult.Result = ImportResult.ResultType.Errors Then

            If Not insertdata Is Nothing AndAlso insertdata.Any Then

                RestoreStepItems(insertdata, allparams, restoreResult)

            End If

        End If

        Return restoreResult

    End Function


#Region " Force Identity Insert "

    ''' <summary>
    ''' For each component kind, it takes the insert events of that kind and finds the matching
    ''' objects in the imported data by Id. It calls a wrest_ stored procedure to write the row's
    ''' keys with the backed-up id, then runs the domain Update to fill the rest. Kinds go in a
    ''' fixed order: nodes with ports, node links, steps with decisions, activities with exits and
    ''' attachments, events, condensers, entry points, links, observers.
    ''' </summary>
    Private Sub ForceIdentityInsert(insertEvents As IEnumerable(Of Objects.Execucao.Export.ImportExecution), impData As Objects.Execucao.Export.ImportData)

        ' The query is deferred; IDs is reassigned for each kind below, each time filtering the
        ' same insert events by type.
        Dim IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.Node Select e.Id)

        If IDs?.Any Then

            For Each nodeInfo As Objects.Node In (From n In impData.ImpNodes Where IDs.Contains(n.Id) Select n).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreNode")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                ' Only the id, identifier and process go to the procedure; Node.Update then writes
                ' the remaining node data.
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", nodeInfo.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", nodeInfo.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", nodeInfo.ProcessId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                ' Ports are written right after their node and before the node links, which pass
                ' port ids.
                If nodeInfo.Ports?.Any Then

                    For Each port As NodePort In nodeInfo.Ports

                        dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreNodePort")

                        dbparams.CommandType = System.Data.CommandType.StoredProcedure

                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", port.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", port.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", port.NodeId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                    Next

                End If

                ' A blank or missing title becomes an empty string before Update.
                If String.IsNullOrWhiteSpace(nodeInfo.Title) Then nodeInfo.Title = String.Empty

                Node.Update(nodeInfo)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.NodeLink Select e.Id)

        If IDs?.Any Then

            ' Node links are not a flat list in the import data, so GetNodeLinks gathers them from
            ' the node ports.
            For Each _link As Objects.NodeLink In GetNodeLinks(impData).Where(Function(n) IDs.Contains(n.Id)).Select(Function(n) n).ToArray

                Dim dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreNodeLink")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", _link.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", _link.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ORIGINNODEPORTID", _link.OriginPortId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_DESTNODEPORTID", _link.DestinationPortId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_EVENTID", _link.EventId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                NodeLink.Update(_link)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.StepInfo Select e.Id)

        If IDs?.Any Then

            ' Loaded once, before any decision is written, to tell existing decisions from those
            ' whose row must be created.
            Dim allDecisions As IEnumerable(Of Objects.Decisao) = Decisao.ListAll(impData.ProcessInfo.Id)

            For Each step_ As Objects.EtapaProcesso In (From s In impData.ImpSteps Where IDs.Contains(s.Id) Select s).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreStep")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", step_.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                ' A step without an identifier gets a new GUID; the same object goes to Update, so
                ' the new identifier is kept.
                If String.IsNullOrWhiteSpace(step_.Identifier) Then step_.Identifier = Guid.NewGuid.ToString

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", step_.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", step_.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", step_.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                EtapaProcesso.Update(step_)

                If step_.Decisoes?.Any Then

                    For Each item As Objects.Decisao In step_.Decisoes

                        ' Decisions already in the process skip the insert procedure but are still
                        ' updated.
                        If Not allDecisions.Any(Function(d) d.Id = item.Id) Then

                            dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreDecision")

                            dbparams.CommandType = System.Data.CommandType.StoredProcedure

                            dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", item.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                            dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_STEPID", step_.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                            dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", item.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                            DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                        End If

                        Decisao.Update(item)

                    Next

                End If

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.Activity Select e.Id)

        If IDs?.Any Then

            For Each node In (From n In impData.ImpActivities Where IDs.Contains(n.Id) Select n).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreActivity")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", node.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", node.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", node.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", node.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                If node.Saidas?.Any Then

                    For Each exit_ As Objects.AtividadeSaida In node.Saidas

                        dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreActivityExit")

                        dbparams.CommandType = System.Data.CommandType.StoredProcedure

                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", exit_.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", exit_.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                        ' Exits and attachments take the activity id from the parent activity, not
                        ' from their own data.
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ACTIVITYID", node.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                    Next

                End If

                If node.Anexos?.Any Then

                    For Each item In node.Anexos

                        dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreActivityAtt")

                        dbparams.CommandType = System.Data.CommandType.StoredProcedure

                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", item.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ACTIVITYID", node.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                    Next

                End If

                Atividade.Update(node)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.EventInfo Select e.Id)

        If IDs?.Any Then

            For Each node In (From n In impData.ImpEvents Where IDs.Contains(n.Id) Select n).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreEvent")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", node.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", node.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", node.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                Evento.Update(node)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.Condenser Select e.Id)

        If IDs?.Any Then

            For Each cond In (From en In impData.ImpCondensers Where IDs.Contains(en.Id) Select en).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreCondenser")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", cond.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_STEPID", cond.EtapaId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", cond.NodeId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                ' The condenser's node is read back from the database so Update receives the
                ' stored node.
                cond.Condensador = Node.GetInfo(cond.NodeId)

                EtapaCondensador.Update(cond)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.EntryPoint Select e.Id)

        If IDs?.Any Then

            For Each pnt In (From ep In impData.ImpEntryPoints Where IDs.Contains(ep.Id) Select ep).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreEntryPnt")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", pnt.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_STEPID", pnt.EtapaID, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", pnt.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_IDENTIFIER", pnt.Identifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", pnt.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                Domain.PontoEntrada.Update(pnt)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.Link Select e.Id)

        If IDs?.Any Then

            For Each link In (From l In impData.ImpLinks Where IDs.Contains(l.Id) Select l).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreLink")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", link.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", link.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEIDENTIFIER", link.NodeIdentifier, DrataVia.DataAccess.Controls.DATypes.dbString))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", link.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                Atalho.Update(link)

            Next

        End If

        IDs = (From e In insertEvents Where e.Type = Execucao.Export.ImportComponent.Observer Select e.Id)

        If IDs?.Any Then

            For Each obs In (From o In impData.ImpObservers Where IDs.Contains(o.Id) Select o).ToArray

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreObserver")

                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", obs.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_NODEID", obs.PartId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_PROCESSID", obs.ProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                Observador.Update(obs)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Flattens nodes, ports and links into one list; a Nothing or empty collection at any level is
    ''' skipped, and the result is an empty list, never Nothing.
    ''' </summary>
    Private Function GetNodeLinks(impData As Objects.Execucao.Export.ImportData) As IEnumerable(Of Objects.NodeLink)

        Dim lst As New List(Of Objects.NodeLink)

        If impData.ImpNodes?.Any Then

            For Each node In impData.ImpNodes

                If node.Ports?.Any Then

                    For Each port In node.Ports

                        If port.Links?.Any Then

                            lst.AddRange(port.Links)

                        End If

                    Next

                End If

            Next

        End If

        Return lst

    End Function

#End Region

#Region " Backup / Restore Itens "

    ''' <summary>
    ''' For each force-inserted step, it reads the item backup file beside the .wex and restores
    ''' each item; ByRef lets an error message reach the caller's result.
    ''' </summary>
    Private Sub RestoreStepItems(insertdata As IEnumerable(Of Objects.Execucao.Export.ImportExecution), allparams As Objects.Execucao.Export.ImportParameters, ByRef returnValue As Objects.ImportResult)

        ' Holds the id of the step in progress, so the error message can name it.
        Dim step_name As String = String.Empty

        Try

            If insertdata?.Any Then

                Dim IDs = (From e In insertdata Where e.Type = Execucao.Export.ImportComponent.StepInfo Select e.Id)

                If IDs?.Any Then

                    For Each step_ As Objects.EtapaProcesso In (From s In allparams.ImportedInfo.ImpSteps Where IDs.Contains(s.Id) Select s).ToArray

                        step_name = step_.Id.ToString

                        ' The side file sits in the same folder: restore.wex becomes
                        ' restore_STPITEM_12.bkp for step 12.
                        Dim backupFile As String = allparams.FileName.Replace(".wex", $"_STPITEM_{step_.Id}.bkp")

                        ' Steps without a side file are skipped.
                        If IO.File.Exists(backupFile) Then

                            ' The side file holds a JSON array of item backups.
                            For Each itm As EtapaItemBackup In JsonConvert.DeserializeObject(Of EtapaItemBackup())(Library.Files.ReadFile(backupFile, Nothing, Nothing))

                                RestoreStepItem(itm)

                            Next

                        End If

                    Next

                End If

            End If

        Catch ex As Exception

            ' Any failure stops the remaining steps; the import result is kept but gains an error
            ' message, and the full exception is logged.
            Dim errorMessage = String.Format("Erro ao recuperar dados de Itens na etapa {0}", step_name)

            returnValue.AddMessage(Objects.ImportResult.MessageType.Error, errorMessage)

            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Restore", $"## {errorMessage}:{vbCrLf}{ex.ToString}", Monitoring.EventCodes.Restore, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Returns a step item to its backed-up state, but only for an existing, unfinished item
    ''' process whose history has no action after the backup time.
    ''' </summary>
    Private Sub RestoreStepItem(bkpInfo As EtapaItemBackup)

        Dim iprocess As IWItemProcesso = ItemProcess.GetInfo(bkpInfo.EtapaItemInfo.ItemProcessoId)

        'Encontra e substitui os registros que foram alterados

        If Not iprocess Is Nothing AndAlso Not iprocess.Finalizado Then

            ' Time of the item's most recent history entry, Nothing when it has none.
            Dim lastaction As Date? = HistoricoItem.GetLastExecution(iprocess.Item.Id).Gravacao

            ' An item acted on after the backup is left alone, so newer work is not undone: backup
            ' at 10:00 with last action 09:30 restores, last action 10:05 skips.
            If Not lastaction.HasValue OrElse lastaction <= bkpInfo.BackupTime Then

                'Voltar item ao estado BACKUP
                'update em EtapaItem

                Dim dbparams As New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreStepItem")

                ' The procedure writes only the keys: id, step, SLA, item process and subprocess.
                dbparams.CommandType = System.Data.CommandType.StoredProcedure

                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ID", bkpInfo.EtapaItemInfo.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_STEPID", bkpInfo.EtapaItemInfo.EtapaId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_SLAID", bkpInfo.EtapaItemInfo.EtapaSla.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_ITEMPROCESSID", bkpInfo.EtapaItemInfo.ItemProcessoId, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_SUBPROCESSID", bkpInfo.EtapaItemInfo.SubProcessId, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                ' The data mapper then writes the remaining fields of the backed-up step item.
                DrataVia.DataMapper.DBContext.UpdateItem(Of Objects.EtapaItem)(bkpInfo.EtapaItemInfo, Nothing)

                ' Each stored user id is attached again as an editor of the step item.
                If bkpInfo.EtapaItemInfo.UsersArray?.Any Then

                    For Each item In bkpInfo.EtapaItemInfo.UsersArray

                        dbparams = New DrataVia.DataAccess.Controls.DACommand("wrest_RestoreStepItemEditor")

                        dbparams.CommandType = System.Data.CommandType.StoredProcedure

                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_STEPITEMID", bkpInfo.EtapaItemInfo.Id, DrataVia.DataAccess.Controls.DATypes.dbInt32))
                        dbparams.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@IN_USERID", item, DrataVia.DataAccess.Controls.DATypes.dbInt32))

                        DrataVia.DataAccess.DAContext.ExecuteNonQuery("WFWorkflow", dbparams, "")

                    Next

                End If

                If bkpInfo.AcoesItem?.Any Then

                    For Each itm In bkpInfo.AcoesItem

                        ' The id is cleared so the backed-up action id is not passed on when the
                        ' action is recreated.
                        itm.Id = 0

                        AcaoItem.Create(itm)

                    Next

                End If

            End If

        End If

    End Sub

#End Region

End Module
