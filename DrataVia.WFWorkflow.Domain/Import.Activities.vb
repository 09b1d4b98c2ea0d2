Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects
Imports WFLib = DrataVia.ValdaRex.PortalCore.Library
Imports WFManagement = DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Library
Imports System.Reflection
Imports System.IO
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Abstractions

Partial Public Module Import

#Region "Methods"

    ''' <summary>
    ''' Re-points the node port that referenced an old output id so that it references the new
    ''' output id.
    ''' </summary>
    Private Sub UpdateNodePort(ByVal nodeId As Int32, ByVal oldSaidaId As Int32, ByVal newSaidaId As Int32)
        'Get node port for previous id  -----------------------------------------------------------------------------
        Dim portInfo As NodePort = (From p In Node.ListNodePorts(nodeId) Where p.OutputActivityId = oldSaidaId Select p).FirstOrDefault()
        'If not found, try to get the port who has no nextactivity connected
        If (portInfo Is Nothing) Then
            ' The fallback is accepted only when the node has exactly one non-input port. With
            ' zero or several candidates the target port is ambiguous, and the exception below is
            ' raised.
            Dim notConnectedPorts As NodePort() = GetArray(From p In Node.ListNodePorts(nodeId) Where p.IsInputPort = False Select p)
            If (Not notConnectedPorts Is Nothing AndAlso notConnectedPorts.Count = 1) Then
                portInfo = notConnectedPorts.FirstOrDefault()
            End If
        End If

        If (portInfo Is Nothing) Then
            ' In ImportActivities this aborts the rest of the current activity. Records saved
            ' before this point remain, and the catch block marks the node as unconfigured.
            Throw New Exception("Error updating nodeport activity exit info !")
        End If

        portInfo.OutputActivityId = newSaidaId
        DataMapper.DBContext.UpdateItem(Of NodePort)(portInfo)
    End Sub

    ''' <summary>
    ''' Each component is handled in its own Try block, so a failing activity is logged and the loop
    ''' continues with the next one.
    ''' </summary>
    Private Sub ImportActivities(ByVal importDefs As DrataVia.WFWorkflow.Objects.Execucao.Export.ImportParameters _
                                , ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)

        Dim activityInfo As Objects.Atividade
        Dim processComponent As ImportExecution
        Dim currentProcess As String = Nothing
        Dim oldValue As Int32
        Dim currentNode As Int32
        Dim oldId As Int32
        Dim newValue As String
        Dim newId As Int32

        'FILTER THE ITEMS TO BE IMPORTED
        Dim executionItens = GetArray(From d In importDefs.ExecutionData Where d.Type = Execucao.Export.ImportComponent.Activity Select d)

        If (Not executionItens Is Nothing) AndAlso executionItens.Any() Then
            For Each processComponent In executionItens
                Try
                    currentProcess = String.Format("ACTIVITY: {0} [{1}] / {2}", processComponent.Name, processComponent.Id, processComponent.Operation)
                    'Check operation
                    If processComponent.Operation = OperationType.Delete Then
                        ' Deletes use the component id directly, without any mapping, and skip all
                        ' node, output and attachment handling.
                        Atividade.Delete(processComponent.Id)
                        Continue For
                    End If

                    activityInfo = (From n In importDefs.ImportedInfo.ImpActivities Where n.Identifier = processComponent.Identifier Select n).FirstOrDefault()

                    'Get it's node guid id ----------------------------------------------------------------------------------------------
                    currentNode = activityInfo.PartId
                    'if part id is not set, try to get if from the tree matching
                    If (currentNode = 0) Then
                        ' When PartId is 0, the node is matched by the parent GUID. If nothing
                        ' matches, currentNode stays 0, so a later error cannot mark any node as
                        ' unconfigured.
                        Dim fnode As Objects.Node = (From n In importDefs.ImportedInfo.ImpNodes Where n.Identifier = activityInfo.ParentGUID Select n).FirstOrDefault()
                        If (Not fnode Is Nothing) Then
                            ' This sets PartId on the shared imported info before the clone, so
                            ' the value stays on importDefs as well.
                            activityInfo.PartId = fnode.Id
                            currentNode = fnode.Id
                        End If
                    End If

                    'Get the module Id -------------------------------------------------------------------------------------------------
                    oldId = activityInfo.ModuloId
                    ' A mapped value of 0 means no mapping exists yet. A module found by GUID is
                    ' then added to the mapping, so later activities using the same module skip
                    ' this lookup.
                    newId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.Modulo, oldId)
                    If (newId = 0) Then
                        'Try to get the module again
                        Dim m As Objects.Modulo = Modulo.GetInfobyGuid(activityInfo.ModuloGUID)
                        If Not (m Is Nothing) AndAlso (m.Id > 0) Then
                            'Add the new id to the mapping object
                            mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.Modulo, activityInfo.ModuloId, m.Id)
                            newId = m.Id
                        Else
                            Throw New Exception("Module not found for activity!")
                        End If
                    End If

                    'On clone and delete operations, use the importedinfo for manipulation
                    activityInfo = CloneMetaObject(activityInfo)

                    'Keep the original id of this activity
                    oldValue = activityInfo.Id

                    'Update node, process and module values
                    activityInfo.Id = 0
                    'Get the node new id and assign it to the part
                    activityInfo.ModuloId = newId
                    If (activityInfo.PartId <> 0) Then
                        ' PartId still holds the source node id here and is translated to the new
                        ' node id. An activity without a node (PartId 0) skips this check.
                        activityInfo.PartId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.Node, activityInfo.PartId)
                        If (activityInfo.PartId = 0) Then
                            Throw New Exception($"Node not found for activity {activityInfo.Nome}[{oldValue}]")
                        End If
                    End If

                    ' Every imported activity is placed in the target process, whatever its source
                    ' process was.
                    activityInfo.ProcessoId = importDefs.ProcessId
                    'Validate identifier
                    If String.IsNullOrWhiteSpace(activityInfo.Identifier) Then
                        activityInfo.Identifier = String.Empty
                    End If

                    'Ensure ids of attachments are null - this allow to use internal code but prevent multiple reference for each registry
                    If (Not activityInfo.Anexos Is Nothing) Then
                        For i = 0 To activityInfo.Anexos.Count - 1
                            ' Zeroing the ids makes saving insert new attachment rows instead of
                            ' reusing the rows of the source activity.
                            activityInfo.Anexos.ElementAt(i).Id = 0
                        Next
                    End If

                    'Create the activity
                    If (processComponent.Operation = OperationType.Insert) Then
                        ' The outputs still carry the source ids, so they are left out of the
                        ' save, which would update those rows, and are created one by one below.
                        Dim saidas = activityInfo.Saidas
                        activityInfo.Saidas = Nothing
                        activityInfo.Id = Atividade.Create(activityInfo)
                        activityInfo.Saidas = saidas

                        ' Create returns the new id, and any value below 1 is treated as a failed
                        ' insert.
                        If activityInfo.Id < 1 Then
                            Throw New Exception("Error on activity insert!")
                        End If

                        'Import the outputs
                        If Not (activityInfo.Saidas Is Nothing) Then
                            For Each item In activityInfo.Saidas
                                oldId = item.Id
                                ' A zero id makes Create insert a new record instead of reusing
                                ' the source id.
                                item.Id = 0
                                item.Atividade = activityInfo
                                'Validate identifier
                                If String.IsNullOrWhiteSpace(item.Identifier) Then
                                    item.Identifier = String.Empty
                                End If
                                'Waiting for more information on the required data for output!!!
                                If String.IsNullOrWhiteSpace(item.Valor) Then item.Valor = String.Empty
                                AtividadeSaida.Create(item)
                                ' Records the old-to-new output id mapping before the port update,
                                ' so the mapping exists even if the port update throws.
                                mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.SaidaAtividade,
                                                           oldId, item.Id)
                                'UPDATE AN ASSOCIATED NODE PORT, IF ANY ------------------------------------------------------------------
                                UpdateNodePort(activityInfo.PartId, oldId, item.Id)

                            Next
                        End If

                    ElseIf (processComponent.Operation = OperationType.Update) Then
                        'Update the activity
                        activityInfo.Id = processComponent.MappedId
                        ' MappedId is the id of the existing target activity that receives the
                        ' imported data. Its outputs, still with the source ids, are left out of
                        ' the save and matched in UpdateAtividadeSaidas.
                        Dim saidas = activityInfo.Saidas
                        activityInfo.Saidas = Nothing
                        Atividade.Update(activityInfo)
                        activityInfo.Saidas = saidas

                        'UPDATE ACTIVITY EXIT INFO -----------------------------------------------------------------------------------------------------------------------
                        UpdateAtividadeSaidas(activityInfo.Id, activityInfo, mappingInfo)
                    End If

                    'UPDATE ACTIVITY attachments TO AVOID ACTIVITY ID REFERENCES --------------------------------------------------------------------------------------
                    If (Not activityInfo.Anexos Is Nothing) AndAlso (activityInfo.Anexos.Count > 0) Then
                        ' The activity id is only known after Create or Update, so attachment
                        ' names, formats and aliases that embed the old id are rewritten
                        ' afterwards. For example, with old id 12 and new id 57, "Form[12]"
                        ' becomes "Form[57]" and the alias "x_12_y" becomes "x_57_y".
                        Dim changed As Boolean = False
                        For Each a In activityInfo.Anexos
                            'Change name
                            Dim prevname As String = a.Nome.Replace($"[{oldValue}]", $"[{activityInfo.Id}]")
                            If prevname <> a.Nome Then
                                changed = True
                                a.Nome = prevname
                            End If
                            'Change format
                            Dim prevFormat As String = ReplaceModuleXPATHS(a.FormatoAnexo, oldValue.ToString(), activityInfo.Id.ToString())
                            If prevFormat <> a.FormatoAnexo Then
                                changed = True
                                a.FormatoAnexo = prevFormat
                            End If
                            'Change alias if existent
                            If Not String.IsNullOrEmpty(a.AliasAnexo) Then
                                Dim alias_ As String = a.AliasAnexo.Replace($"_{oldValue}_", $"_{activityInfo.Id}_")
                                ' The alias mapping is recorded even when the alias does not
                                ' change.
                                mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.Alias, a.AliasAnexo, alias_)
                                If alias_ <> a.AliasAnexo Then
                                    changed = True
                                    ' This replacement runs on the format already rewritten by
                                    ' ReplaceModuleXPATHS, so both rewrites apply.
                                    prevFormat = a.FormatoAnexo.Replace($"{a.AliasAnexo}", $"{alias_}")
                                    a.AliasAnexo = alias_
                                    a.FormatoAnexo = prevFormat
                                End If
                            End If
                        Next
                        'Update the activity info again if changed
                        If changed Then
                            ' The activity was already saved once above, so a second save happens
                            ' only when something changed.
                            Atividade.Update(activityInfo)
                        End If
                    End If

                    'UPDATE NODE ACTIVITY ASSOCIATION -----------------------------------------------------------------------------------
                    UpdateNodeActivity(activityInfo.PartId, activityInfo.Id)

                    ' This is registered last, so an activity that failed at any earlier step gets
                    ' no id mapping.
                    mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.Alias, oldValue, activityInfo.Id)

                Catch exc As Exception
                    Dim message As String = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", currentProcess, vbNewLine, exc)
                    Events.Raise(EventTypes.ErrorMessage, "Process Import", message, EventCodes.Exception)
                    returnValue.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("imperractv"), currentProcess))
                    'Mark node as unconfigured -------------------------------------------------------------------------------------------------
                    If (currentNode > 0) Then
                        ' currentNode is the source node id and is translated through the mapping
                        ' before the lookup.
                        Dim nodeinfo As Objects.Node = Node.GetInfo(mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.Node, currentNode))
                        If (Not nodeinfo Is Nothing) Then
                            nodeinfo.IsConfigured = False
                            Node.Update(nodeinfo)
                        End If
                    End If
                End Try
            Next
        End If

        ' This success message is added even when individual activities failed.
        returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impatvs"))

    End Sub

    ''' <summary>
    ''' Existing outputs are matched to imported ones by Identifier. Matches are updated, unmatched
    ''' imported outputs are created, and existing outputs left unmatched are deleted.
    ''' </summary>
    Private Sub UpdateAtividadeSaidas(ByVal atividadeId As Int32, ByVal activityInfo As Objects.Atividade, ByRef mappingInfo As ImportMapping)

        Dim atividadeSaidasNaoMapeadas As List(Of Objects.AtividadeSaida)
        Dim anonOldid As Int32

        'If the activity has no saidas, there is nothing to do on saidas
        If activityInfo.Saidas Is Nothing OrElse activityInfo.Saidas.Count = 0 Then Exit Sub
        'Get the actual saidas
        atividadeSaidasNaoMapeadas = GetList(AtividadeSaida.List(atividadeId))

        'UPDATE ACTIVITY EXIT INFO -----------------------------------------------------------------------------------------------------------------------
        For Each item In activityInfo.Saidas
            item.Atividade = activityInfo
            'Get the old number
            anonOldid = item.Id
            'TRY TO GET AN EXISTENT ACTIVITY OUTPUT INFO WITH THE SAME IDENTIFIER
            Dim actualOutput As Objects.AtividadeSaida = (From s In atividadeSaidasNaoMapeadas Where s.Identifier = item.Identifier Select s).FirstOrDefault()
            'If exists, update the current and remove from the list
            If (Not actualOutput Is Nothing) Then
                item.Id = actualOutput.Id
                ' Removing the match means each existing output is reused at most once. A second
                ' imported output with the same Identifier is therefore created as a new record.
                atividadeSaidasNaoMapeadas.Remove(actualOutput)
                AtividadeSaida.Update(item)
            Else
                ' A zero id makes Create insert a new record instead of reusing the source id.
                item.Id = 0
                AtividadeSaida.Create(item)
            End If

            mappingInfo.AddMappedValue(Constantes.Importacao.TipoMapeamento.SaidaAtividade, anonOldid, item.Id)

            'UPDATE AN ASSOCIATED NODE PORT, IF ANY ------------------------------------------------------------------
            UpdateNodePort(activityInfo.PartId, anonOldid, item.Id)
        Next
        'If there are no more mapped output types, delete them
        If Not (atividadeSaidasNaoMapeadas Is Nothing) AndAlso atividadeSaidasNaoMapeadas.Any() Then
            ' The delete runs after the loop, so every port has already been re-pointed before the
            ' leftover outputs are removed.
            DataMapper.DBContext.BulkDelete(Of Objects.AtividadeSaida)(atividadeSaidasNaoMapeadas)
        End If
    End Sub

    ''' <summary>
    ''' This runs over every activity of the process, after the ids have been mapped, so that
    ''' configuration values can be rewritten to the new ids.
    ''' </summary>
    Private Sub UpdateActivityConfigs(ByVal processId As Int32, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult, ByVal tempZipDirectory As String)

        Dim activities As IEnumerable(Of Objects.Atividade) = Atividade.List(processId)
        'Page to create controls
        Dim p As System.Web.UI.Page
        Dim control As System.Web.UI.UserControl
        Dim currentProcess As String = Nothing
        'Workflow module
        Dim workflowModule As BaseWorkflowModule


        For Each activity As Objects.Atividade In activities
            Try
                Dim m As Objects.Modulo = Modulo.GetInfo(activity.ModuloId)
                If (m Is Nothing) OrElse (m.Id < 1) Then Throw New Exception($"Module not found : {activity.ModuloGUID}")
                ' GET THE MODULE INSTANCE AND TRY TO UPDATE ITS CONFIGURATION
                'Try to get the workflow gmodule
                workflowModule = Engine.LorvavexWorkflowModules.GetWorkflowModule(m.Guid)
                ' A module with a workflow implementation handles its own files and configuration
                ' and skips the generic configuration rewrite below.
                If (Not workflowModule Is Nothing) Then
                    'Update files
                    workflowModule.ImportFiles(activity, tempZipDirectory)
                    'Update configuration
                    workflowModule.UpdateConfiguration(activity, mappingInfo)
                    Atividade.Update(activity)
                    Continue For
                End If

                Dim prevConfigandAlias As List(Of String) = activity.ListConfigs()
                If prevConfigandAlias Is Nothing OrElse prevConfigandAlias.Count = 0 Then Continue For

                'Types of configuration that does not need cast ----------------------------------------------------------------------------------------------------

                Dim bypageUpdate As Boolean = False
                For Each configParam As String In prevConfigandAlias
                    Dim varValue As String = activity.LeConfiguracao(configParam, String.Empty)
                    ' Activity ids are replaced first, then the access list is rewritten on that
                    ' result.
                    Dim updatedValue As String = ReplaceActivityIds(varValue, mappingInfo, String.Format("{0} {1}", MngGlossary.GetText("activity"), activity.Nome), returnValue)
                    'If needs page update, set flag to call  ================================================================================================
                    updatedValue = ReplaceAccessList(updatedValue, mappingInfo, String.Format("{0} {1}", MngGlossary.GetText("activity"), activity.Nome), returnValue)
                    ' The value is written back even when unchanged, and the activity is saved
                    ' only if the flag is set.
                    activity.GravaConfiguracao(configParam, updatedValue)
                    If (varValue <> updatedValue) Then
                        bypageUpdate = True
                    End If
                    'Types of config that needs cast and work on page -------------------------------------------------------------------------------------------------
                    ' CHECK IF NEED USE UI TO UPDATE VALUES ========================================================================================================
                    p = New System.Web.UI.Page
                    ' A fresh page and control are created for every configuration parameter, not
                    ' once per activity.
                    control = p.LoadControl(String.Format("{0}WFWorkflow/Modules/{1}", WFManagement.Settings.AppSettings.Paths.Modules, m.ASCXFile))
                    If TypeOf (control) Is Interfaces.IWFLImportActivityUpdate Then
                        ' The control receives the original value (varValue), not the rewritten
                        ' one, and any handling control forces a save.
                        CType(control, Interfaces.IWFLImportActivityUpdate).UpdateActivity(activity, mappingInfo, configParam, varValue)
                        bypageUpdate = True
                    End If

                Next
                If bypageUpdate Then
                    Atividade.Update(activity)
                End If

            Catch exc As Exception
                Dim message As String = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", currentProcess, vbNewLine, exc)
                Events.Raise(EventTypes.ErrorMessage, "Process Import", message, EventCodes.Exception)
                returnValue.AddMessage(ImportResult.MessageType.Error, $"{MngGlossary.GetText("imperractv")} (cfg) / {currentProcess}")
            End Try
        Next
    End Sub

#End Region

End Module
