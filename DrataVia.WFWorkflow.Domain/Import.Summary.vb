' Turns the execution plan held in an ImportParameters into readable summary lines after an
' import. AddSummary reads params.ExecutionData, counts entries by component type and operation,
' and passes each nonzero count to params.AddSummary as a glossary text filled in with
' String.Format. Messages are added in a fixed order: the process itself, then steps, form
' elements, links, events and markers. Deleted steps also get an orphan lookup, and its count is
' written back onto the execution entry, so the plan is changed as well as read.
Imports System.Xml.Linq
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.AccessManagement
Imports DrataVia.WFWorkflow.Objects

Partial Public Module Import


    ''' <summary>
    ''' Works only from params. A count of zero for any type and operation adds no message, so an
    ''' import with no execution entries yields just the process line.
    ''' </summary>
    Private Sub AddSummary(ByRef params As ImportParameters)
        ' A positive UpdateProcessId selects the update branch, which is reported as a Warning
        ' rather than OK. Zero or a negative value counts as creating a new process.
        If params.UpdateProcessId > 0 Then
            ' The second format argument is the imported process Id, not UpdateProcessId.
            params.AddSummary(ImportResult.MessageType.Warning, String.Format(MngGlossary.GetText("impsumupdate"), params.ImportedInfo.ProcessInfo.Nome, params.ImportedInfo.ProcessInfo.Id))
        Else
            ' On creation the second format argument is params.ProcessName instead of an Id.
            params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcreate"), params.ImportedInfo.ProcessInfo.Nome, params.ProcessName))
        End If

        ' Steps are counted from execution entries of type StepInfo. Create, update
        ' and remove each get their own message.
        Dim tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.StepInfo)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcrstep"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.StepInfo)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumupstep"), tCount))
        ' Deleted steps are put into an array because each entry is visited and changed in the
        ' loop below.
        Dim tSteps As ImportExecution() = GetArray(params.ExecutionData.Where(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.StepInfo))
        ' ?.Any yields Nothing when tSteps is Nothing, and If treats that as False, so neither a
        ' missing nor an empty array enters the block.
        If tSteps?.Any Then
            For Each tp In tSteps
                ' Looks up the items that are still attached to the step being deleted, by the
                ' step's Id.
                Dim orphans = EtapaItem.List(-1, tp.Id, False, 0, False)
                ' OrphansCount is set only when the lookup returns items. Otherwise the entry
                ' keeps whatever value it already had.
                If orphans?.Any Then tp.OrphansCount = orphans.Count
                ' Adds one warning for each deleted step that has orphans. For example, a step
                ' with 4 items gives a warning carrying its Name and 4.
                If tp.OrphansCount > 0 Then params.AddSummary(ImportResult.MessageType.Warning, String.Format(MngGlossary.GetText("impsumsteporphan"), tp.Name, tp.OrphansCount))
            Next
            If tSteps.Count > 0 Then
                ' The total delete message comes after all orphan warnings. For example, two
                ' deleted steps produce up to two warnings and then one message with 2.
                params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumdelstep"), tSteps.Count))
            End If

        End If


        ' fc, fu and fd add up six component types into one form-element total per operation. For
        ' example, 2 created Activity, 1 ModuleConfig and 3 Observer entries give fc = 6.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Activity)
        ' fc starts from Activity inserts, and fu and fd start from Activity updates and deletes.
        ' The blocks below only add to these totals.
        Dim fc As Integer = tCount
        Dim fu As Integer = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Activity)
        Dim fd As Integer = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Activity)

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.ModuleConfig)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.ModuleConfig)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.ModuleConfig)
        fd += tCount

        ' Link entries are included in the form-element totals here. They are also reported
        ' separately as links below, so each one appears in both messages.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Link)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Link)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Link)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Dependency)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Dependency)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Dependency)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Observer)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Observer)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Observer)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Email)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Email)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Email)
        fd += tCount

        ' Each total produces at most one message, and only when it is nonzero. For example, fu =
        ' 0 skips the update line entirely.
        If fc > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcratv"), fc))
        If fu > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumupatv"), fu))
        If fd > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumdelatv"), fd))


        ' These link counts use the same Link filters as the form-element totals above.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Link)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcrlnk"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Link)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumuplnk"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Link)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumdellnk"), tCount))

        ' EventInfo entries are not part of the form-element totals and are reported only here.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.EventInfo)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcrevt"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.EventInfo)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumupevt"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.EventInfo)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumdelevt"), tCount))

        ' Marker entries likewise appear only in their own three messages, which are the last ones
        ' added.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Insert And e.Type = ImportComponent.Marker)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumcrmkr"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Marker)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumupmkr"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Delete And e.Type = ImportComponent.Marker)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.OK, String.Format(MngGlossary.GetText("impsumdelmkr"), tCount))


    End Sub
End Module
