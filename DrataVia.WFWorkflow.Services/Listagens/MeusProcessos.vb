' Builds the "my pending processes" listing for a user, along with the process and step lists used
' to filter it. List packs its optional filters into a ListParameters marked PendingProcess and
' hands it to the shared WorkArea listing. Count sends a smaller ListParameters to
' Domain.MeusProcessos.Count. Callers that page through results need both calls with the same
' filters. ListProcessos and ListEtapas feed the filter choices.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports System.Xml.XPath
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports System.Web

Namespace Listagens
    Public Module MeusProcessos

#Region "- Listagens do menu -"

        <Obsolete("This method is obsolete ! User Area de Trabalho.List!")>
        Public Function List(userId As Int32, Optional ByVal processoId As Integer = 0, _
                              Optional ByVal etapaId As Integer = 0, Optional ByVal ownerId As Integer = 0, Optional ByVal itemName As String = "", _
                             Optional ByVal itemId As Integer = 0, _
                              Optional ByVal dateStart As Date = Nothing, Optional ByVal dateEnd As Date = Nothing, _
                              Optional ByVal addFinished As Boolean = False, Optional ByVal sortBy As String = "", _
                          Optional ByVal maximumRows As Int32 = 0, Optional ByVal startRowIndex As Int32 = 0, _
                          Optional ByVal advSearchText As String = "", Optional getMetaDados As Boolean = False) As List(Of Item)
            ' The sort list stays Nothing when sortBy is empty or whitespace, so WorkArea receives
            ' no sort list at all. A value such as "Name" becomes a one-item list.
            Dim sSortFields As List(Of String) = Nothing
            If Not String.IsNullOrWhiteSpace(sortBy) Then
                sSortFields = New List(Of String)
                sSortFields.Add(sortBy)
            End If


            ' The ListType marks this as the pending-process listing. The lazily returned sequence
            ' is materialized by ToList before leaving the method.
            Return WFWorkflow.Domain.Listagens.WorkArea.List(New ListParameters() With {.ListType = ListType.PendingProcess,
                                                                     .CurrentUser = userId,
                                                                     .ItemId = itemId,
                                                                     .ItemName = itemName,
                                                                     .ItemOwner = ownerId,
                                                                     .ProcessId = processoId,
                                                                     .SortFields = sSortFields,
                                                                     .StepId = etapaId,
                                                                     .StartDate = dateStart,
                                                                     .EndDate = dateEnd,
                                                                     .MaximumRows = maximumRows,
                                                                     .StartRowIndex = startRowIndex,
                                                                     .SearchText = advSearchText,
                                                                     .AddFinished = addFinished}).ToList
        End Function


        <Obsolete("This method is obsolete ! User Area de Trabalho.Count!")>
        Public Function Count(
                        userId As Int32,
                        Optional ByVal processoId As Integer = 0,
                        Optional ByVal etapaId As Integer = 0,
                        Optional ByVal ownerId As Integer = 0,
                        Optional ByVal itemName As String = "",
                        Optional ByVal itemId As Integer = 0,
                        Optional ByVal DateStart As Date = Nothing,
                        Optional ByVal dateEnd As Date = Nothing,
                        Optional ByVal addFinished As Boolean = False) As Integer
            ' Unlike List, this sets no ListType, sort fields, paging or search text. It calls
            ' Domain.MeusProcessos.Count rather than WorkArea, so advSearchText given to List has
            ' no counterpart here.
            Return WFWorkflow.Domain.MeusProcessos.Count(New ListParameters() With {.CurrentUser = userId,
                                                                      .ItemId = itemId,
                                                                      .ItemName = itemName,
                                                                      .ItemOwner = ownerId,
                                                                      .ProcessId = processoId,
                                                                      .StepId = etapaId,
                                                                      .StartDate = DateStart,
                                                                      .EndDate = dateEnd,
                                                                      .AddFinished = addFinished})
        End Function


        ''' <summary>
        ''' areaId defaults to 0 and is passed through unchanged.
        ''' </summary>
        Public Function ListProcessos(userId As Int32, Optional ByVal areaId As Int32 = 0) As IEnumerable(Of Objects.Processo)
            Return WFWorkflow.Domain.MeusProcessos.ListProcessos(userId, areaId)
        End Function


        ''' <summary>
        ''' Lists the steps of one process for this user, used to fill the step filter.
        ''' </summary>
        Public Function ListEtapas(userId As Int32, processoId As Int32) As IEnumerable(Of Objects.EtapaProcesso)
            Return WFWorkflow.Domain.MeusProcessos.ListEtapas(userId, processoId)
        End Function
#End Region

    End Module
End Namespace
