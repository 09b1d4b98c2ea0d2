' Supplies workflow context variables that describe each step of the current process, and resolves
' them at run time into lists of user ids. ListContextVariables offers three entries for every
' step except the process's initial step. Each entry's Path is a placeholder such as
' %#GETSTEPMANAGER(12)#%. ExecuteFunction later receives the text inside the markers, extracts the
' step id and dispatches to the matching lookup. Those lookups read the current item process and
' sub-process from ContextManager, so that shared state must be set before resolution.
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Domain.Engine
Imports DrataVia.WFWorkflow.Objects

Namespace Context

    Public Class StepInfo
        Inherits ContextReplacementProviderBase

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "STEPINFO"
            End Get
        End Property

        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As Integer
            Get
                Return 60
            End Get
        End Property


        Public Overrides Function ListContextVariables() As IEnumerable(Of ContextVariable)

            ' Process ids below 2 yield Nothing rather than an empty list, so callers must allow
            ' for a null result.
            If ContextManager.CurrentProcessId < 2 Then Return Nothing

            Dim listVariables As New List(Of ContextVariable)
            Dim proc As Objects.Processo = Processo.GetInfo(ContextManager.CurrentProcessId)
            ' The initial step is skipped, so a process that has only its initial step yields an
            ' empty list. Each remaining step adds three entries in the order manager, executor,
            ' assignees.
            For Each info In EtapaProcesso.List(proc.Id, Nothing).Where(Function(x) x.Id <> proc.EtaInicial).Select(Function(s) s)
                listVariables.Add(GetContextItem(info, "stepmanager", "STEPMANAGER"))
                listVariables.Add(GetContextItem(info, "stepexecutor", "STEPEXEC"))
                listVariables.Add(GetContextItem(info, "stepassigned", "STEPASSIGNEES"))
            Next

            Return listVariables
        End Function

        ''' <summary>
        ''' Builds one entry by using the glossary text for itemType as a format string. It is
        ''' filled with the step name and id for Description, and with the quoted name for Name.
        ''' Path is what ExecuteFunction later parses; for example, prefix STEPEXEC and step 7 give
        ''' %#GETSTEPEXEC(7)#%.
        ''' </summary>
        Private Function GetContextItem(stepInfo As Objects.EtapaProcesso, itemType As String, itemPrefix As String) As ContextVariable
            Return New ContextVariable() With {.Category = MngGlossary.GetText("stepexec"), .ContextIdentifier = stepInfo.Id.ToString(), .Description = String.Format(MngGlossary.GetText(itemType), $"{stepInfo.Nome} [ {stepInfo.Id} ]"), .Icon = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAACgAAAAoCAMAAAC7IEhfAAAB7FBMVEVMaXFKodlKodlKodlKodlKodlKodn///9Oo9phrd75/P7+/v9Kodnv9/yVyOne7vhts+ButOF0t+J1t+J6uuOCvuWDvuWSxuiXyelLodmdzOqhzuuiz+ujz+yk0Oyy1+++3fHK4/TT6PZVp9vX6vfh8Pnq9Pvs9ftXqNzy+Pz0+f33+/1Notr6/P77/f5mr99rsuBcq92ezOugzutvtOFytuFfrN1Tptuo0u2r0+12uOKz2O+02O+42vBlr9+/3vLG4fPH4vPI4/R8u+TL5PTM5PTP5vXQ5/XS6PZ9vOTU6fZ/veTd7fhMotlpseDn8vrp9PqDv+WGwObu9vuIweaOxOf1+v2RxuhRpdpss+CWyOn9/v9bqt3+//+cy+pirt6Hweax1u+FwOVwteG22fC32vBjrt662/G73PG83PFztuKJwubA3vLC3/LD4PLE4PPF4fONxOfG4vNWp9yPxefJ4/RYqNzK5PRnsN+Tx+h4ueNpsd97uuOYyumby+paqdza7Pfb7PeczOpPpNrf7vjg7/jg7/l/vOTj8Pnk8fnm8vqezevo8/qfzeuAveSBveTt9vtUptuBvuXw9/xLotmn0e3z+fxTpdv2+v2p0u32+/34+/6q0+2Ev+Wt1O78/v6u1e6v1e6t1e6v1u5zLQ0PAAAAB3RSTlMAAVyAq+b9kIfFRgAAAhZJREFUeAHN1YOa41AYgOH6j1TbFsa2bWNtc9a2beFGN5OTIlnl8bx1+sVSqdQanV7KsElfQadR852WUkCrVmkoRTQqnbJQp9IrC/VbIjxrD0YjTUuv0C/nOd8gG2RWfw+r2taAx1qE0nkwApsCuDxc9AIymKd4+AYgjQ2ysHANkNxchqLGpj8AwhplYc8zEL3GKCrjAlHSKgvNE4CkPmOJRObuG0Dil5zScPUICOhlY01HoIazz4DgTL18rbn7wEszzX0EANFbt/AOeDGTfK1NLyyHU0D668TV7eZ+kvCxa6THLJ31rltxV+3ThakqD4FCwn116ryNYx7ca64M67sB5kPfffbxAyQKyf3jdvf7/hRA/zYUGvh37PIK8HLEHWtLDoU5vy1KEMIoLoxPDEKIRwBJL99IgiC57kgDMpovhdtJQEgP3iXs8rVO3EeC6HQp/FLsjptwyzE6l6OPXsDNJ4tlayncAGSgvXrSbZz79uNErXdyPT8ASGgzFNb6Nghmhmw0QK9j9pCjj/9lHXkJgonS5mm6Hkt9BfAvDaPdnUIHHNcKsDIfZ3eUwvDFIaYx0GZ+mIUKxBXTvo5PjieFhBgiWLihPQISob3PT93808m1MwkStO3PZ2HmcRYkstVjfwzftoCMf/GPIeaIgcQjBpOHSLgw690TjLDR6Ohw527PdCG8Ra49ii+kii/Nii/2Sm8fvwDnBIDkoyckegAAAABJRU5ErkJggg==", .IsBase64Icon = True, .Name = String.Format(MngGlossary.GetText(itemType), $" ""{stepInfo.Nome}"""), .Path = $"%#GET{itemPrefix}({stepInfo.Id})#%"}

        End Function

        Public Overrides Function ExecuteFunction(functionText As String) As Object

            ' Resolution needs a running workflow item; without one, every function yields
            ' Nothing.
            If ContextManager.CurrentItemWorkflowId < 1 Then Return Nothing

            If functionText.StartsWith("GETSTEPMANAGER(") Then
                ' The text between the prefix and the next closing parenthesis becomes the step
                ' id, so GETSTEPMANAGER(15) targets step 15.
                Dim stepId As Integer = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETSTEPMANAGER(", ")", 0, False)
                Return GetStepManagers(stepId, ContextManager.CurrentExecParams.ItemProcesso.Id, ContextManager.CurrentSubProcessId)
            ElseIf functionText.StartsWith("GETSTEPEXEC(") Then
                Dim stepId As Integer = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETSTEPEXEC(", ")", 0, False)
                Return ItemExecucao.GetExecutor(ContextManager.CurrentExecParams.ItemProcesso.Id, stepId, ContextManager.CurrentSubProcessId)
            ElseIf functionText.StartsWith("GETSTEPASSIGNEES(") Then
                Dim stepId As Integer = DrataVia.Library.Text.GetEnclosedContent(functionText, "GETSTEPASSIGNEES(", ")", 0, False)
                Return GetAssignees(stepId, ContextManager.CurrentExecParams.ItemProcesso.Id, ContextManager.CurrentExecParams.ItemProcesso.Item.UsuOwner, ContextManager.CurrentSubProcessId)
            Else
                ' Function text with any other name returns Nothing.
                Return Nothing
            End If

        End Function


        ''' <summary>
        ''' Only function-style placeholders are resolved; named values always return Nothing.
        ''' </summary>
        Public Overrides Function GetContextValue(contextValueName As String) As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' An item access entry starting with MNG! for this step overrides the step's default
        ''' Gestores. Entries with sub-process 0 apply everywhere, and a caller sub-process of 0
        ''' accepts any entry. When several entries match, the one with the highest Id wins. Its
        ''' four-character prefix is stripped, and the remainder is expanded by
        ''' Execucao.GetAllUsers.
        ''' </summary>
        Private Function GetStepManagers(stepId As Integer, itemProcessId As Integer, subProcessId As Integer) As List(Of Integer)

            Dim managerAccess As Objects.ItemAcesso = ItemProcessoAtivo.GetInfo(itemProcessId, New List(Of String) From {"Acessos(0).EtapaId"}).Acessos.Where(Function(p) p.Acesso.StartsWith("MNG!") AndAlso p.EtapaId = stepId AndAlso (subProcessId = 0 OrElse p.SubProcessId = 0 OrElse p.SubProcessId = subProcessId)).Select(Function(p) p).OrderByDescending(Function(p) p.Id).FirstOrDefault()

            Dim manager As String = If(managerAccess IsNot Nothing, managerAccess.Acesso.Substring(4), EtapaProcesso.GetInfo(stepId, Nothing).Gestores)

            Return Execucao.GetAllUsers(manager)

        End Function

        ''' <summary>
        ''' Any exception is logged as a workflow engine error event, and an empty list is returned
        ''' instead of propagating the exception.
        ''' </summary>
        Private Function GetAssignees(stepId As Integer, itemProcessId As Integer, ItemOwnerId As Integer, subProcessId As Integer) As List(Of Integer)

            Try

                Dim EtapaVinculo As Objects.EtapaItem = GetStepItemInfo(itemProcessId, stepId, subProcessId)

                ' With no stored assignment, a temporary one is built from the step definition
                ' with the item owner as creator. Restrictions are then applied using the first of
                ' the step's managers. An empty manager list makes that index throw, which ends in
                ' the catch below.
                If EtapaVinculo Is Nothing Then

                    Dim EtapaProc As Objects.EtapaProcesso = EtapaProcesso.GetInfo(stepId, Nothing)

                    EtapaVinculo = New Objects.EtapaItem() With {.EtapaId = stepId, .ItemProcessoId = itemProcessId, .ListaEdicao = EtapaProc.Acesso, .UserPriority = 0, .Gestores = EtapaProc.Gestores, .UsuCriador = ItemOwnerId, .UsuVinculado = 0, .SubProcessId = subProcessId}

                    Execucao.VerificaRestricoes(EtapaVinculo, EtapaProc, Execucao.GetAllUsers(EtapaProc.Gestores)(0))

                End If

                Dim Destinatarios As New List(Of Integer)

                ' A directly bound user takes precedence and is the only result; otherwise every
                ' user in Users is returned in order.
                If EtapaVinculo.UsuVinculado <> 0 Then Destinatarios.Add(EtapaVinculo.UsuVinculado) Else For I As Integer = 0 To EtapaVinculo.Users.Count - 1 : Destinatarios.Add(EtapaVinculo.Users(I).UserId) : Next I

                Return Destinatarios

            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.Error, "StepInfoContext.GetAssignees", ex.ToString, Monitoring.EventCodes.WorkflowEngineErrors, Nothing)
                Return New List(Of Integer)
            End Try

        End Function

        ''' <summary>
        ''' Prefers the stored assignment for the given sub-process and falls back to the first one
        ''' listed. Returns Nothing when none are stored.
        ''' </summary>
        Private Function GetStepItemInfo(itemProcessId As Integer, stepId As Integer, subProcessId As Integer) As Objects.EtapaItem

            Dim assignees = EtapaItem.List(itemProcessId, stepId, False, 0, True)

            If assignees Is Nothing OrElse assignees.Count = 0 Then Return Nothing

            Dim specificSubProcess As Objects.EtapaItem = assignees.Where(Function(i) i.SubProcessId = subProcessId).Select(Function(i) i).FirstOrDefault()

            If specificSubProcess IsNot Nothing Then Return specificSubProcess Else Return assignees.ElementAtOrDefault(0)

        End Function


    End Class

End Namespace
