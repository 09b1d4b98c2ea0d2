' Exposes inbox queries as a module of stateless wrappers over the Domain layer. List and Count,
' both marked Obsolete, pack their loose arguments into a ListParameters object. List sends it to
' the work area listing, while Count sends it to Domain.CaixadeEntrada. ListProcessos and
' ListEtapas pass their arguments straight to Domain.CaixadeEntrada to fetch the processes and
' steps seen by a user. No state is kept between calls, so they can be made in any order.
Imports System.Linq
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.AreadeTrabalho
Imports DrataVia.WFWorkflow.Domain

Namespace Listagens
    ''' <summary>
    ''' As a Module, every member is shared and is called through the module name without creating
    ''' an instance.
    ''' </summary>
    Public Module CaixadeEntrada

        ''' <summary>
        ''' Kept for existing callers; it builds ListParameters with ListType CaixadeEntrada and
        ''' forwards them to the work area listing.
        ''' </summary>
        <Obsolete("This method is obsolete ! User Area de Trabalho.List!")>
        Public Function List(ByVal userId As Integer, Optional ByVal processoId As Integer = 0, Optional ByVal etapaId As Integer = 0, Optional ByVal ownerId As Integer = 0, Optional ByVal itemName As String = "", Optional ByVal itemId As Integer = 0, Optional ByVal dateStart As Date = Nothing, Optional ByVal dateEnd As Date = Nothing, Optional addDecisoes As Boolean = False, Optional sortBy As String = "", Optional maximumRows As Integer = 0, Optional startRowIndex As Integer = 0, Optional advSearchText As String = "", Optional getMetaDados As Boolean = False) As List(Of Listagem.Item)
            ' A blank sortBy leaves SortFields as Nothing; otherwise it becomes a one-field list.
            Dim sfields As List(Of String) = Nothing
            ' IsNullOrWhiteSpace treats Nothing, an empty string and spaces alike, so sortBy "  "
            ' also leaves SortFields as Nothing.
            If Not String.IsNullOrWhiteSpace(sortBy) Then
                ' The list is built only when a sort value exists, so a request without sorting
                ' never carries an empty list.
                sfields = New List(Of String)
                ' sortBy is added untrimmed, so a value such as " Nome " reaches the listing with
                ' its spaces.
                sfields.Add(sortBy)
            End If
            ' Omitted dateStart and dateEnd arrive as Date.MinValue, the VB Nothing for Date.
            ' addDecisoes maps to ExecuteBatch, and ToList materializes the result.
            Return Domain.Listagens.WorkArea.List(New ListParameters() With {.ListType = Constantes.ListType.CaixadeEntrada,
                                                                    .CurrentUser = userId,
                                                                    .EndDate = dateEnd,
                                                                    .ItemId = itemId,
                                                                    .ExecuteBatch = addDecisoes,
                                                                    .ItemName = itemName,
                                                                    .ItemOwner = ownerId,
                                                                    .MaximumRows = maximumRows,
                                                                    .ProcessId = processoId,
                                                                    .SearchText = advSearchText,
                                                                    .SortFields = sfields,
                                                                    .StartDate = dateStart,
                                                                    .StartRowIndex = startRowIndex,
                                                                    .StepId = etapaId}).ToList()
        End Function

        ''' <summary>
        ''' Obsolete only raises a compiler warning at call sites, so existing callers still run.
        ''' Count takes no search text, sort or paging arguments. A caller that pages through List
        ''' with advSearchText gets a total that does not apply that search.
        ''' </summary>
        <Obsolete("This method is obsolete ! User Area de Trabalho.Count!")>
        Public Function Count(ByVal userId As Integer, Optional ByVal processoId As Integer = 0, Optional ByVal etapaId As Integer = 0, Optional ByVal ownerId As Integer = 0, Optional ByVal itemName As String = "", Optional ByVal itemId As Integer = 0, Optional ByVal dateStart As Date = Nothing, Optional ByVal dateEnd As Date = Nothing) As Integer
            ' Unlike List, this sets no ListType, search text or paging, and calls
            ' Domain.CaixadeEntrada.Count rather than the work area listing.
            Return Domain.CaixadeEntrada.Count(New ListParameters() With {.CurrentUser = userId,
                                                                    .EndDate = dateEnd,
                                                                    .ItemId = itemId,
                                                                    .ItemName = itemName,
                                                                    .ItemOwner = ownerId,
                                                                    .ProcessId = processoId,
                                                                    .StartDate = dateStart,
                                                                    .StepId = etapaId})
        End Function

        ''' <summary>
        ''' areaId 0 is the default and is passed through unchanged.
        ''' </summary>
        Public Function ListProcessos(ByVal userId As Integer, Optional ByVal areaId As Integer = 0) As IEnumerable(Of Objects.Processo)
            ' The domain result is returned as it comes, without the ToList that List applies.
            Return Domain.CaixadeEntrada.ListProcessos(userId, areaId)
        End Function

        ''' <summary>
        ''' processoId has no default here, unlike in List, so every step query names one process.
        ''' </summary>
        Public Function ListEtapas(ByVal userId As Integer, ByVal processoId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
            ' userId and processoId go to the domain unchanged; nothing here checks them for zero
            ' or negative values.
            Return Domain.CaixadeEntrada.ListEtapas(userId, processoId)
        End Function

    End Module

End Namespace
