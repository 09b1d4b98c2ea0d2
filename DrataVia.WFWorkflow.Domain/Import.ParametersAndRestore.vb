' Turns an exported workflow XML file into import parameters and runs the import with a rollback
' path. CarregaParametros calls LoadProcessInformation to parse each section of the file into
' ImportData. It flattens those sections into one list of ImportExecution items. When updating an
' existing process, it first matches condensers to that process's nodes and steps, then
' UpdateOperations and CheckNodelinksAndEvents work on the list. ImportaProcesso takes the
' resulting ImportParameters, saves a restore point for an existing process, runs
' ImportarProcesso, and restores from that backup when the import reports errors.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.ImportResult
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement
Imports System.Linq
Imports DrataVia.Monitoring

Partial Public Module Import

    ''' <summary>
    ''' Builds the ImportParameters for a file: existingProcessId above zero means the import
    ''' updates that process, zero or less means a new one. Exceptions are not rethrown; they yield
    ''' parameters with ExecutionData set to Nothing and one error summary message.
    ''' </summary>
    Public Function CarregaParametros(fileName As String, areaId As Integer, existingProcessId As Integer) As ImportParameters
        Try
            'load everything
            Dim importData = LoadProcessInformation(fileName)
            'load execution items
            Dim executionData = New List(Of ImportExecution)()
            ' A section is added only when it has at least one item; ?. with GetValueOrDefault
            ' turns a Nothing collection into False, so a missing section is skipped. Sections are
            ' appended in a fixed order, activities first and steps last, and the list keeps that
            ' order.
            If (importData.ImpActivities?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpActivities.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpCondensers?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpCondensers.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpDependencies?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpDependencies.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpEmails?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpEmails.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpEntryPoints?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpEntryPoints.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpEvents?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpEvents.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpGPS?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpGPS.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpLinks?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpLinks.[Select](Function(n) n.ToImportExecution()))
            If (importData.ImpMarkers?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpMarkers.[Select](Function(n) n.ToImportExecution()))

            'add modules
            If (importData.ImpModuleConfigs?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpModuleConfigs.[Select](Function(n) n.ToImportExecution()))
            'load nodes
            If (importData.ImpNodes?.Any()).GetValueOrDefault() Then
                ' Each node is added before the links on its ports, so a node's own item precedes
                ' its port links in the list.
                For Each node In importData.ImpNodes
                    executionData.Add(node.ToImportExecution())
                    'nodeports
                    If (node.Ports?.Any()).GetValueOrDefault() Then
                        For Each thport In node.Ports
                            If (thport.Links?.Any()).GetValueOrDefault() Then executionData.AddRange(thport.Links.[Select](Of ImportExecution)(Function(thelnk) thelnk.ToImportExecution()))
                        Next
                    End If
                Next
            End If

            'nodes to steps
            If existingProcessId > 0 Then
                ' Condensers are remapped onto the existing process by matching nodes on X/Y
                ' position and steps on name, not on the ids read from the file.
                If (importData.ImpCondensers?.Any()).GetValueOrDefault() Then
                    Dim stepId = 0
                    Dim allNodes As IEnumerable(Of Objects.Node) = Node.List(existingProcessId)
                    ' Only stored nodes whose ModuleGuid equals this fixed value are candidates
                    ' for the position match.
                    allNodes = allNodes.Where(Function(x) x.ModuleGuid = "ec6b2d08-54bc-40d2-b0f8-97151ef8b3ce")
                    Dim allSteps As IEnumerable(Of Objects.EtapaProcesso) = EtapaProcesso.List(existingProcessId, Nothing)
                    For Each impcter In importData.ImpCondensers
                        Dim theNode = importData.ImpNodes.FirstOrDefault(Function(x) x.Id = impcter.Id)
                        If theNode IsNot Nothing Then
                            ' A node matches only when both X and Y are equal, and the first match
                            ' wins, so two stored nodes at the same coordinates resolve to
                            ' whichever Node.List returns first. With no match, ActivityId keeps
                            ' the value read from the file.
                            Dim theCorrectNod = allNodes.FirstOrDefault(Function(x) x.X = theNode.X AndAlso x.Y = theNode.Y)
                            If theCorrectNod IsNot Nothing Then theNode.ActivityId = theCorrectNod.ActivityId
                        End If
                        Dim theStep = importData.ImpSteps.FirstOrDefault(Function(x) x.Id = impcter.EtapaId)
                        If theStep IsNot Nothing Then
                            ' Steps match by Nome; when no stored step has that name, EtapaId
                            ' stays as read from the file.
                            Dim theCorrectStep = allSteps.FirstOrDefault(Function(x) x.Nome = theStep.Nome)
                            If theCorrectStep IsNot Nothing Then impcter.EtapaId = theCorrectStep.Id
                        End If
                    Next
                End If


            End If
            'add admins (Observers)
            If (importData.ImpObservers?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpObservers.[Select](Function(n) n.ToImportExecution()))
            'add steps
            If (importData.ImpSteps?.Any()).GetValueOrDefault() Then executionData.AddRange(importData.ImpSteps.[Select](Function(n) n.ToImportExecution()))
            ' UpdateOperations gets the full list after the condenser remapping and before links
            ' and events are checked.
            If existingProcessId > 0 Then
                UpdateOperations(existingProcessId, executionData)
            End If
            ' Runs for both new and updated processes, once every item is in the list.
            CheckNodelinksAndEvents(executionData)
            Dim result = New ImportParameters() With {.AreaId = areaId, .FileName = fileName, .UpdateProcessId = existingProcessId, .ExecutionData = executionData, .ImportedInfo = importData}
            ' The summary is added only after every property of the result has been set.
            AddSummary(result)
            Return result
        Catch ex As FileXMLException
            ' The exception's Message is used as a glossary key, and the file name is formatted
            ' into the localized text.
            Dim res = New ImportParameters() With {.AreaId = areaId, .FileName = fileName, .UpdateProcessId = existingProcessId, .ExecutionData = Nothing, .ActionSummary = Nothing}
            res.AddSummary(MessageType.[Error], String.Format(MngGlossary.GetText(ex.Message), fileName))
            Return res
        Catch ex As Exception
            Dim res = New ImportParameters() With {.AreaId = areaId, .FileName = fileName, .UpdateProcessId = existingProcessId, .ExecutionData = Nothing, .ActionSummary = Nothing}
            ' Other failures are logged in full, exception text included, through Events.Raise,
            ' while the summary shows only the localized imperrprocess message.
            Dim txt = String.Format("Error importing file {0}:{1}{2}", fileName, vbNewLine, ex)
            Events.Raise(EventTypes.Error, "Process Import", txt, EventCodes.WFWImportProcessError, Nothing)
            res.AddSummary(MessageType.[Error], String.Format(MngGlossary.GetText("imperrprocess"), fileName))
            Return res
        End Try
    End Function

    ''' <summary>
    ''' For an update (UpdateProcessId &gt; 0), a restore point is written under importPath and its
    ''' file name is kept on importDefs so a failed import can be rolled back. New processes get no
    ''' backup and no rollback.
    ''' </summary>
    Public Function ImportaProcesso(importDefs As ImportParameters, Optional importPath As String = "IMPORTRESTORE") As ImportResult
        'create restore point
        If importDefs.UpdateProcessId > 0 Then importDefs.BackupFileName = Restore.CreateRestorePoint(importDefs.UpdateProcessId, importPath)
        Dim resp = ImportarProcesso(importDefs)
        ' Only a result of Errors starts the restore; other result types are returned unchanged.
        If resp.Result = ImportResult.ResultType.Errors Then
            'restore the process to state before import
            If importDefs.UpdateProcessId > 0 Then
                Dim p As Objects.Processo = Nothing
                Try
                    ' The process info is read for the display name; if GetInfo returns Nothing,
                    ' no restore is attempted and no message is added.
                    p = Processo.GetInfo(importDefs.UpdateProcessId)
                    If p IsNot Nothing Then
                        resp.AddMessage(MessageType.OK, String.Format(MngGlossary.GetText("reststarted"), String.Format("{0} [{1}]", p.Nome, p.Id)))
                        Dim restResp = Restore.RestoreProcess(importDefs.BackupFileName, importDefs.UpdateProcessId)
                        ' The restore's own messages are merged only when the restore failed; on
                        ' success a single completion message is added instead.
                        If restResp.Result = ImportResult.ResultType.Errors Then
                            resp.Messages.AddRange(restResp.Messages)
                        Else
                            resp.AddMessage(MessageType.OK, String.Format(MngGlossary.GetText("restcompleted"), String.Format("{0} [{1}]", p.Nome, p.Id)))
                        End If
                    End If
                Catch ex As Exception
                    ' If GetInfo threw, p is still Nothing, so the error message falls back to the
                    ' bare process id.
                    Dim pnam = importDefs.UpdateProcessId.ToString()
                    If p IsNot Nothing Then pnam = String.Format("{0} [{1}]", p.Nome, p.Id)
                    resp.AddMessage(MessageType.[Error], String.Format(MngGlossary.GetText("resterror"), pnam))
                End Try
            End If
        End If
        Return resp
    End Function

    ''' <summary>
    ''' Parses the whole file into ImportData with one Parse call per section. When the document's
    ''' OuterXml is blank it returns Nothing; CarregaParametros then fails on its first member
    ''' access and ends in its general Catch.
    ''' </summary>
    Private Function LoadProcessInformation(fileName As String) As ImportData
        Dim xmlDoc As XmlDocument = GetImportXML(fileName)
        Dim xmlText = xmlDoc.OuterXml
        Dim data As ImportData = Nothing
        If Not String.IsNullOrWhiteSpace(xmlText) Then
            data = New ImportData() With {.ProcessInfo = ParseProcess(xmlDoc), .ImpActivities = ParseActivities(xmlDoc), .ImpCondensers = ParseCondensers(xmlDoc), .ImpDependencies = ParseDependencies(xmlDoc), .ImpEmails = ParseEmails(xmlDoc), .ImpEntryPoints = ParseEntryPoints(xmlDoc), .ImpEvents = ParseEvents(xmlDoc), .ImpGPS = ParseGPS(xmlDoc), .ImpLinks = ParseLinks(xmlDoc), .ImpMarkers = ParseMarkers(xmlDoc), .ImpModuleConfigs = ParseModuleConfigs(xmlDoc), .ImpNodes = ParseNodes(xmlDoc), .ImpObservers = ParseObservers(xmlDoc), .ImpSteps = ParseSteps(xmlDoc)}
        End If
        Return data
    End Function

End Module
