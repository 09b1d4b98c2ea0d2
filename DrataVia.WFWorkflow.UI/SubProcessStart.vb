' Two non-interactive workflow modules mark where a subprocess starts and where it ends within an
' item's run. Both act through ExecMethod, which takes the shared ExecParametros by reference.
' Each reports back through its RetornoAtividade result, and the end module also adds activities
' to ExecParams.Atividades. The start module only records history and lets the item advance. The
' end module looks at the item's other steps and pending events to decide whether to drop this
' branch, resume an earlier pending origin, or queue the subprocess's recorded activity. Only the
' start module keeps configuration, which GravaConfig stores, RecuperaConfig serializes and
' DeleteItem removes.
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Notificacao
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Services.ItemWorkflow

''' <summary>
''' Closes a subprocess; it keeps no configuration, so its config, delete and related-item hooks do
''' nothing and report success or Nothing.
''' </summary>
Public Class SubProcessEnd
    Inherits LorvavexComponentFactory
    Implements IWFLModule
    Implements IWFLBlindExec

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            ' Fixed identifier for this module type; it differs from the start module's value.
            Return "CEB0220E-D344-46BE-BBD2-1A982751EBBA"
        End Get
    End Property

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute

        Return True

    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem

        Return True

    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig

        Return String.Empty

    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty sequence.
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems

        'There is no set component

        Return Nothing

    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

        'We have no configurations

    End Sub

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        ' Loads every step of this item process, so the check below can see whether other branches
        ' of the same subprocess are still open.
        Dim etapaItems = Services.ItemProcesso.EtapaItem.List(ExecParams.ItemInfo.ItemProcesso.Id, -1, False, 0, Nothing)
        Dim currentEtapaItemId As Integer = ExecParams.ItemInfo.EtapaItem.Id
        Dim currentSubProcessId As Integer = ExecParams.ItemInfo.SubProcessId

        ' If another step still carries this subprocess id, this branch is not the last to arrive.
        ' The current step is marked for deletion and DeleteItemList is returned, with no pending
        ' events touched and no history written. Example: steps 10 and 11 are both in subprocess 5
        ' and this runs on step 10, so step 10 is deleted and only step 11 goes on.
        If etapaItems.Where(Function(e) e.Id <> currentEtapaItemId AndAlso e.SubProcessId = currentSubProcessId).Any Then
            ExecParams.DeleteEtapaItemId = ExecParams.ItemInfo.EtapaItem.Id
            Return RetornoAtividade.DeleteItemList
        End If

        ' From here the id comes from the step itself, not from the ItemInfo.SubProcessId used in
        ' the check above.
        Dim currentSubprocess As Integer = ExecParams.ItemInfo.EtapaItem.SubProcessId

        Dim pp = Domain.EventoPendente.List(ExecParams.ItemInfo.ItemProcesso.Id, ExecParams.ItemInfo.EtapaItem.Id, "")
        If pp IsNot Nothing AndAlso pp.Count > 0 Then
            Dim executedEvent As Integer = ExecParams.EventoId

            Dim currentSubprocessEvents As IEnumerable(Of EventoPendente)
            currentSubprocessEvents = pp.Where(Function(p) p.SubProcessId = currentSubprocess)

            ' Only events of this subprocess count, ordered by ExecOrder; the query is deferred,
            ' so each Any or Count below runs it again over pp.
            Dim orderedSubProcessEvents = From p In currentSubprocessEvents
                                          Order By p.ExecOrder

            If orderedSubProcessEvents IsNot Nothing AndAlso orderedSubProcessEvents.Any Then
                ' Case 1: the executed event is not yet pending for this subprocess. A new pending
                ' event is added after the existing ones and triggered by the origin of the
                ' highest-ordered one, then control falls through to queue the subprocess
                ' activity. Example: orders 1 and 2 exist, so the new event gets order 3 and its
                ' TriggerId is order 2's OrigemId.
                If Not orderedSubProcessEvents.Where(Function(p) p.PendingEventId = executedEvent).Any Then
                    Dim orderedSubProcessEvents_fromStart = (From p In orderedSubProcessEvents
                                                             Order By p.ExecOrder).LastOrDefault

                    Dim pEvents_subProcessStartEnd As New EventoPendente
                    With pEvents_subProcessStartEnd
                        .EtapaId = ExecParams.ItemInfo.EtapaItem.EtapaId
                        .EtapaItemId = ExecParams.ItemInfo.EtapaItem.Id
                        ' Count plus one places the new event after the existing entries when they
                        ' are numbered consecutively from 1.
                        .ExecOrder = orderedSubProcessEvents.Count() + 1
                        .ItemProcessoId = ExecParams.ItemInfo.ItemProcesso.Id
                        .OrigemId = ExecParams.ItemInfo.AtividadeId
                        .OrigemTipo = ComponenteProcesso.SubProcesso
                        .PendingEventId = ExecParams.EventoId
                        .SubProcessId = ExecParams.ItemInfo.EtapaItem.SubProcessId
                        .TriggerId = orderedSubProcessEvents_fromStart.OrigemId
                    End With

                    Engine.CreatePendingEvent(pEvents_subProcessStartEnd)

                ElseIf orderedSubProcessEvents.Count > 1 Then

                    Dim targetPEvent = (From p In orderedSubProcessEvents
                                        Order By p.ExecOrder).FirstOrDefault

                    Dim targetStart = New ExecParametros.ExecAtividade With {.Id = targetPEvent.OrigemId, .SubProcessId = targetPEvent.SubProcessId, .Tipo = ComponenteProcesso.SubProcesso}

                    ExecParams.Atividades.Add(targetStart)

                    Engine.DeletePendingEvent(targetPEvent.Id)
                    Return RetornoAtividade.ExecutadoDeleteEn
                Else
                    ' Case 3: the single pending event is the executed one; it is removed and the
                    ' normal end path below runs.
                    Engine.DeletePendingEvent(orderedSubProcessEvents(0).Id)
                End If
            End If
        End If

        Dim targetSubprocessStart As IWSubprocess
        ' Queues the activity recorded on the subprocess info under this subprocess id, typed as a
        ' subprocess component.
        targetSubprocessStart = Services.ItemProcesso.SubProcess.GetInfo(currentSubprocess)

        Dim targetSubprocessStartAtividade = New ExecParametros.ExecAtividade With {.Id = targetSubprocessStart.ActivityId, .SubProcessId = targetSubprocessStart.Id, .Tipo = ComponenteProcesso.SubProcesso}

        ExecParams.Atividades.Add(targetSubprocessStartAtividade)

        ' Reloads the same subprocess info, since EtapaItem.SubProcessId equals currentSubprocess
        ' here. It is used to write a "subend" history entry formatted with the title and id and
        ' attributed to the subprocess's ActivityId.
        Dim MngSubprocess = Services.ItemProcesso.SubProcess.GetInfo(ExecParams.ItemInfo.EtapaItem.SubProcessId)

        '14a Create Comment
        Services.ItemWorkflow.Historico.Create(ExecParams.ItemInfo.EtapaItem, ExecParams.ItemInfo.ItemProcesso,
                                            String.Format(MngGlossary.GetText("subend"), MngSubprocess.Title, MngSubprocess.Id),
                                            HistoryLogLevel.Info, ComponenteProcesso.SubProcesso, MngSubprocess.ActivityId, ExecParams.EventoId, ExecParams.UserId)
        '-----------------------------------------------------------------------------------------------------------

        Return RetornoAtividade.ExecutadoDeleteEn

    End Function

End Class

''' <summary>
''' Opens a subprocess; unlike the end module it owns a configuration record keyed by activity id.
''' </summary>
Public Class SubProcessStart
    Inherits LorvavexComponentFactory
    Implements IWFLModule
    Implements IWFLBlindExec

    Public Event ReturnItem As IWFLModule.ReturnItemEventHandler Implements IWFLModule.ReturnItem

    ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return "E673CA71-CA02-48F4-9FAF-701B880E39E2"
        End Get
    End Property

    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements IWFLBlindExec.BlindExecute

        Return True

    End Function

    Public Function DeleteItem(AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem

        ' Any failure is reported to monitoring with the full exception text and becomes False
        ' instead of propagating.
        Try

            Services.Processo.Configuration.SubProcess.Delete(AtividadeId)
            Return True

        Catch ex As Exception

            Monitoring.Events.Raise(EventTypes.HighlightedInformation, "SubProcessStart Delete", ex.ToString(), EventCodes.WF_SubProcessStart_Delete, Nothing)

            Return False

        End Try

    End Function

    Public Function RecuperaConfig(AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig

        ' Serializes the stored configuration for this activity to a string; GravaConfig reads
        ' such strings back as Objects.SubProcess.
        Return Library.Objects.ConvertObjectToString(Services.Processo.Configuration.SubProcess.GetInfo(AtividadeId))

    End Function

    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of RelatedItemsInfo) Implements IWFLModule.RelatedItems

        'There is no related component

        Return Nothing

    End Function

    Public Sub GravaConfig(importIdentifier As String, processoId As Integer, atividadeId As Integer, configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig

        ' If deserialization yields Nothing, the call stores nothing and returns quietly.
        Dim item As Objects.SubProcess = Library.Objects.GetObjectFromString(GetType(Objects.SubProcess), configuracao)

        If item IsNot Nothing Then

            ' Ids carried in the string are overwritten with the target process and activity.
            item.AtividadeId = atividadeId
            item.ProcessoId = processoId

            ' Activity ids embedded in the title and parameters are remapped through the import
            ' identifier.
            item.Titulo = Services.Processo.Import.ReplaceActivityIds(importIdentifier, item.Titulo)
            item.Parameters = Services.Processo.Import.ReplaceActivityIds(importIdentifier, item.Parameters)

            ' Creates when not updating, or when updating but no record yet exists for this
            ' activity; otherwise updates the existing record.
            If Not updateValue OrElse Services.Processo.Configuration.SubProcess.GetInfo(atividadeId) Is Nothing Then
                Services.Processo.Configuration.SubProcess.Create(item)
            Else
                Services.Processo.Configuration.SubProcess.Update(item)
            End If

        End If

    End Sub

    Public Sub Initialize(Item As ItemParametro, ParamId As Integer) Implements IWFLModule.Initialize

    End Sub

    Public Function ExecMethod(ByRef ExecParams As ExecParametros) As RetornoAtividade Implements IWFLBlindExec.ExecMethod

        ' Writes a "substart" history entry with the subprocess title and id, attributed to the
        ' current activity. It then returns ExecutadoAvancaEn so the item advances, without
        ' touching pending events or queued activities.
        Dim MngSubprocess = Services.ItemProcesso.SubProcess.GetInfo(ExecParams.ItemInfo.EtapaItem.SubProcessId)

        '14a Create Comment
        Services.ItemWorkflow.Historico.Create(ExecParams.ItemInfo.EtapaItem, ExecParams.ItemInfo.ItemProcesso,
                                            String.Format(MngGlossary.GetText("substart"), MngSubprocess.Title, MngSubprocess.Id),
                                            HistoryLogLevel.Info, ComponenteProcesso.SubProcesso, ExecParams.ItemInfo.AtividadeId, ExecParams.EventoId, ExecParams.UserId)
        '-----------------------------------------------------------------------------------------------------------

        Return RetornoAtividade.ExecutadoAvancaEn

    End Function

    ''' <summary>
    ''' Runs the text through Library.Text.ClearString and upper-cases the result.
    ''' </summary>
    Private Function ClearStr(itemText As String) As String

        Return Library.Text.ClearString(itemText).ToUpper

    End Function

End Class
