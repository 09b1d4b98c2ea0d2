Imports System.Xml.Linq
Imports DrataVia.Library
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.AccessManagement
Imports DrataVia.WFWorkflow.Objects

Partial Public Module Import


    ''' <summary>
    ''' Appends the post-import summary to params. Messages are added in a fixed order: process,
    ''' steps, form elements, links, events, markers. A count of zero adds no message.
    ''' </summary>
    Private Sub AddSummary(ByRef params As ImportParameters)
        If params.UpdateProcessId > 0 Then
            ' An UpdateProcessId above zero means an existing process was overwritten, so this is
            ' reported as a warning. A new process is only information.
            params.AddSummary(ImportResult.MessageType.Warning, String.Format(MngGlossary.GetText("impsumupdate"), params.ImportedInfo.ProcessInfo.Nome, params.ImportedInfo.ProcessInfo.Id))
        Else
            params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcreate"), params.ImportedInfo.ProcessInfo.Nome, params.ProcessName))
        End If

        ' Steps are counted from execution entries of type TranslationResources. Create, update
        ' and remove each get their own message.
        Dim tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.TranslationResources)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcrstep"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.TranslationResources)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumupstep"), tCount))
        ' Removed steps are materialised once, because each one is looked up again below and may
        ' be annotated.
        Dim tSteps As ImportExecution() = GetArray(params.ExecutionData.Where(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.TranslationResources))
        ' The null-conditional check skips the block when GetArray returns Nothing as well as when
        ' it returns an empty array.
        If tSteps?.Any Then
            For Each tp In tSteps
                ' Looks up items still attached to the removed step's Id.
                Dim orphans = EtapaItem.List(-1, tp.Id, False, 0, False)
                ' OrphansCount is set only when the lookup returns items. Otherwise the entry
                ' keeps whatever value it already held.
                If orphans?.Any Then tp.OrphansCount = orphans.Count
                ' Each orphan warning is added before the total removed-steps message, so the
                ' warnings come first in the summary.
                If tp.OrphansCount > 0 Then params.AddSummary(ImportResult.MessageType.Warning, String.Format(MngGlossary.GetText("impsumsteporphan"), tp.Name, tp.OrphansCount))
            Next
            If tSteps.Count > 0 Then
                params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumdelstep"), tSteps.Count))
            End If

        End If


        ' fc, fu and fd add up six component types into one form-element total per operation. For
        ' example, 2 created Forms, 1 FieldGroup and 3 Campos give fc = 6.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.Forms)
        Dim fc As Integer = tCount
        Dim fu As Integer = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Forms)
        Dim fd As Integer = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.Forms)

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.FieldGroup)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.FieldGroup)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.FieldGroup)
        fd += tCount

        ' StepJumps entries are included in the form-element totals here. They are also reported
        ' separately as links below, so each one appears in both messages.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.StepJumps)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.StepJumps)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.StepJumps)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.PropriedadesAvancadas)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.PropriedadesAvancadas)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.PropriedadesAvancadas)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.Campos)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Campos)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.Campos)
        fd += tCount

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.Masks)
        fc += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Masks)
        fu += tCount
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.Masks)
        fd += tCount

        ' Each total is reported only when it is greater than zero.
        If fc > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcratv"), fc))
        If fu > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumupatv"), fu))
        If fd > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumdelatv"), fd))


        ' These link counts use the same StepJumps filters as the form-element totals above.
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.StepJumps)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcrlnk"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.StepJumps)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumuplnk"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.StepJumps)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumdellnk"), tCount))

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.Events)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcrevt"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Events)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumupevt"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.Events)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumdelevt"), tCount))

        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Create And e.Type = ImportComponent.Markers)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumcrmkr"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Update And e.Type = ImportComponent.Markers)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumupmkr"), tCount))
        tCount = params.ExecutionData.Count(Function(e) e.Operation = OperationType.Remove And e.Type = ImportComponent.Markers)
        If tCount > 0 Then params.AddSummary(ImportResult.MessageType.Information, String.Format(MngGlossary.GetText("impsumdelmkr"), tCount))


    End Sub
End Module
