' Serves the control-panel listings by forwarding to two domain classes. The process, user and SLA
' summaries built from id lists go to Domain.Listagens.PainelControle. The per-user lists, SLA
' summaries by process, item listing, item count and cache clearing go to PainelControleOld.
' Several overloads only fill in a default before forwarding, most often 0 for a step id.
' ListItens also turns an optional sort field into the list the domain expects.
Imports DrataVia.WFWorkflow.Domain.Markers
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace Listagens


    ''' <summary>
    ''' Classe que monta as listagens do painel de controle
    ''' </summary>
    ''' <remarks></remarks>
    Public Module PainelControle
        Public Function ListUserManagedProcesses() As IEnumerable(Of PainelControleResumo)
            ' Takes no arguments, so any restriction to the current user is left to the domain
            ' call.
            Return Domain.Listagens.PainelControle.ListUserManagedProcesses()
        End Function

        Public Function ListProcessData(fullProcessIds As IEnumerable(Of Integer),
                                      stepIds As IEnumerable(Of Integer),
                                      includeStopped As Boolean) As IEnumerable(Of PainelControleResumo)
            ' includeStopped is passed unchanged. The same id lists can be sent to
            ' ListProcessSLAData for the SLA view.
            Return Domain.Listagens.PainelControle.ListProcessData(fullProcessIds, stepIds, includeStopped)
        End Function

        Public Function ListUserData(processIds As IEnumerable(Of Integer),
                                   stepIds As IEnumerable(Of Integer),
                                   groupType As String) As IEnumerable(Of PainelControleResumoUser)
            ' groupType is a free string passed straight through. Its accepted values are defined
            ' by the domain class.
            Return Domain.Listagens.PainelControle.ListUserData(processIds, stepIds, groupType)
        End Function

        Public Function ListProcessSLAData(fullProcessIds As IEnumerable(Of Integer),
                                           stepIds As IEnumerable(Of Integer),
                                           includeStopped As Boolean) As IEnumerable(Of PainelControleResumo)
            Return Domain.Listagens.PainelControle.ListProcessSLAData(fullProcessIds, stepIds, includeStopped)
        End Function

        Public Function ListStepsSLAData(processIds As IEnumerable(Of Integer),
                                         stepIds As IEnumerable(Of Integer)) As IEnumerable(Of PainelControleResumo)


            ' Unlike ListProcessSLAData, there is no includeStopped flag here.
            Return Domain.Listagens.PainelControle.ListStepsSLAData(processIds, stepIds)
        End Function

        Public Function ListProcessStepData(processId As Int32) As IEnumerable(Of PainelControleResumo)
            Return Domain.Listagens.PainelControle.ListProcessStepData(processId)
        End Function

        Public Function ListProcessosUser() As IEnumerable(Of Objects.Listagem.PainelControle)
            Return Domain.Listagens.PainelControleOld.ListProcessosUser()
        End Function

        Public Function ListItensUser(Optional ByVal processId As Int32 = 0) As IEnumerable(Of PainelUsers)
            ' The step id is fixed at 0, so this matches calling the two-argument overload with
            ' stepId 0.
            Return Domain.Listagens.PainelControleOld.ListItensUser(processId, 0)
        End Function

        Public Function ListItensUser(processId As Int32, stepId As Int32) As IEnumerable(Of PainelUsers)
            Return Domain.Listagens.PainelControleOld.ListItensUser(processId, stepId)
        End Function

        Public Function GetSLAProcesso(processList As IEnumerable(Of Integer)) As IEnumerable(Of PainelSLASummary)
            Return Domain.Listagens.PainelControleOld.GetSLAProcesso(processList)
        End Function

        Public Function GetSLAEtapas(processList As IEnumerable(Of Integer)) As IEnumerable(Of PainelSLASummary)
            ' The step id is fixed at 0, the same as calling the overload below with etapaId 0.
            Return Domain.Listagens.PainelControleOld.GetSLAEtapas(processList, 0)
        End Function

        Public Function GetSLAEtapas(processList As IEnumerable(Of Integer), etapaId As Integer) As IEnumerable(Of PainelSLASummary)
            Return Domain.Listagens.PainelControleOld.GetSLAEtapas(processList, etapaId)
        End Function


        Public Function ListEtapasUser(processId As Int32) As IEnumerable(Of Objects.Listagem.PainelControle)
            Return Domain.Listagens.PainelControleOld.ListEtapasUser(processId)
        End Function


        Public Function ListItens(Optional ByVal searchString As String = Nothing, _
                                Optional ByVal processId As Int32 = 0, Optional ByVal stepId As Int32 = 0, _
                                Optional ByVal stepSLAId As Int32 = 0, Optional ByVal processSLAId As Int32 = 0, _
                                Optional ByVal userId As Int32 = 0, Optional ByVal itemId As Int32 = 0, _
                                Optional ByVal maximumRows As Int32 = 0, Optional ByVal startRowIndex As Int32 = 0) As IEnumerable(Of PainelListagem)
            ' Delegates to the overload below with sortField Nothing, which gives an empty sort
            ' list.
            Return ListItens(searchString, processId, stepId, stepSLAId, processSLAId, userId, itemId, maximumRows, startRowIndex, Nothing)
        End Function

        Public Function ListItens(Optional ByVal searchString As String = Nothing, _
                           Optional ByVal processId As Int32 = 0, Optional ByVal stepId As Int32 = 0, _
                           Optional ByVal stepSLAId As Int32 = 0, Optional ByVal processSLAId As Int32 = 0, _
                           Optional ByVal userId As Int32 = 0, Optional ByVal itemId As Int32 = 0, _
                           Optional ByVal maximumRows As Int32 = 0, Optional ByVal startRowIndex As Int32 = 0, _
                           Optional ByVal sortField As String = Nothing) As IEnumerable(Of PainelListagem)

            ' The sort list is always created, and left empty when sortField is empty or
            ' whitespace, so the domain never receives Nothing. A value such as "Date" becomes a
            ' one-item list.
            Dim sf As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(sortField) Then sf.Add(sortField)

            Return Domain.Listagens.PainelControleOld.ListItens(searchString, processId, stepId, stepSLAId, processSLAId, userId, itemId, maximumRows, startRowIndex, sf)
        End Function

        Public Function CountItens(Optional ByVal processId As Int32 = 0, Optional ByVal stepId As Int32 = 0, Optional ByVal stepSLAId As Int32 = 0, Optional ByVal processSLAId As Int32 = 0, Optional ByVal userId As Int32 = 0) As Integer
            ' Takes no search text or item id, so it counts with only the process, step, SLA and
            ' user filters that ListItens also receives.
            Return Domain.Listagens.PainelControleOld.CountItems(processId, stepId, stepSLAId, processSLAId, userId)
        End Function

        Public Sub ClearCache()
            ' Forwards only to PainelControleOld, so it does not reach the newer PainelControle
            ' domain class.
            Domain.Listagens.PainelControleOld.ClearCache()
        End Sub


    End Module

End Namespace
