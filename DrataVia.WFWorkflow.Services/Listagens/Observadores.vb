' Builds the listing of items a user is watching, along with the process and step lists used to
' filter it. List fills a ListParameters marked ItensObservando and sends it to the shared
' WorkArea listing. Count sends a reduced ListParameters to Domain.Observadores.Count. The module
' mirrors MeusProcessos, but its optional parameters come in a different order.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Listagem

Namespace Listagens
    Public Module Observadores

#Region "- Listagens do menu -"

        ''' <summary>
        ''' ownerId comes after sortBy here, while MeusProcessos.List takes it third. Positional
        ''' calls copied between the two modules would fill the wrong filters.
        ''' </summary>
        <Obsolete("This method is obsolete ! User Area de Trabalho.List!")>
        Public Function List(userId As Int32, Optional ByVal processoId As Integer = 0, _
                            Optional ByVal etapaId As Integer = 0, Optional ByVal itemName As String = "", _
                           Optional ByVal itemId As Integer = 0, _
                            Optional ByVal dateStart As Date = Nothing, _
                            Optional ByVal dateEnd As Date = Nothing, _
                            Optional ByVal sortBy As String = "", _
                            Optional ByVal ownerId As Integer = 0, Optional ByVal finished As Boolean = False, _
                            Optional ByVal MaximumRows As Int32 = 0, Optional ByVal StartRowIndex As Int32 = 0, _
                            Optional ByVal advSearchText As String = "", Optional getMetaDados As Boolean = False) As List(Of Item)
            ' An empty or whitespace sortBy leaves the sort list as Nothing. Any other value
            ' becomes a one-item list.
            Dim sSortFields As List(Of String) = Nothing
            If Not String.IsNullOrWhiteSpace(sortBy) Then
                sSortFields = New List(Of String)
                sSortFields.Add(sortBy)
            End If

            ' The finished parameter maps to AddFinished. This is the only place the listing type
            ' differs from the pending-process listing.
            Return WFWorkflow.Domain.Listagens.WorkArea.List(New ListParameters() With {.ListType = ListType.ItensObservando,
                                                                    .CurrentUser = userId,
                                                                    .ItemId = itemId,
                                                                     .ItemName = itemName,
                                                                     .ItemOwner = ownerId,
                                                                     .ProcessId = processoId,
                                                                     .SortFields = sSortFields,
                                                                     .StepId = etapaId,
                                                                     .StartDate = dateStart,
                                                                     .EndDate = dateEnd,
                                                                     .MaximumRows = MaximumRows,
                                                                     .StartRowIndex = StartRowIndex,
                                                                     .SearchText = advSearchText,
                                                                     .AddFinished = finished}).ToList
        End Function


        ''' <summary>
        ''' ownerId is the eighth parameter here, but the fourth in MeusProcessos.Count, so use
        ''' named arguments when switching between them.
        ''' </summary>
        <Obsolete("This method is obsolete ! User Area de Trabalho.Count!")>
        Public Function Count(
                            userId As Int32,
                            Optional ByVal processoId As Integer = 0,
                            Optional ByVal etapaId As Integer = 0,
                            Optional ByVal itemName As String = "",
                            Optional ByVal itemId As Integer = 0,
                            Optional ByVal dateStart As Date = Nothing,
                            Optional ByVal dateEnd As Date = Nothing,
                            Optional ByVal ownerId As Integer = 0,
                            Optional ByVal addFinished As Boolean = False) As Integer
            ' Leaves ListType, sorting, paging and search text at the ListParameters defaults, and
            ' counts through Domain.Observadores rather than WorkArea.
            Return WFWorkflow.Domain.Observadores.Count(New ListParameters() With {.CurrentUser = userId,
                                                                      .ItemId = itemId,
                                                                      .ItemName = itemName,
                                                                       .ItemOwner = ownerId,
                                                                      .ProcessId = processoId,
                                                                      .StepId = etapaId,
                                                                      .StartDate = dateStart,
                                                                      .EndDate = dateEnd,
                                                                      .AddFinished = addFinished})
        End Function


        ''' <summary>
        ''' areaId 0 is the default and reaches the domain unchanged.
        ''' </summary>
        Public Function ListProcessos(userId As Int32, Optional ByVal areaId As Int32 = 0) As IEnumerable(Of Objects.Processo)
            Return WFWorkflow.Domain.Observadores.ListProcessos(userId, areaId)
        End Function


        ''' <summary>
        ''' Supplies the step choices for the watched-items filter of one process.
        ''' </summary>
        Public Function ListEtapas(userId As Int32, processoId As Int32) As IEnumerable(Of Objects.EtapaProcesso)
            Return WFWorkflow.Domain.Observadores.ListEtapas(userId, processoId)
        End Function

#End Region
    End Module
End Namespace
