Imports DrataVia.WFWorkflow.Domain.Analytics
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports Configuracao = DrataVia.WFWorkflow.Objects.MarkerList.Configuracao
Imports DrataVia.ValdaRex.PortalCore

Imports System.Data.Common
Imports System.Linq.Expressions
Imports System.Collections.Generic

Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.WFWorkflow.Domain.Tools.Dados


Namespace Markers

''' <summary>
''' This module is responsible for listing and counting step items.
''' It is used to work with marker data at a step level, so the information loaded
''' will take the marker and the steps of each item in consideration.
''' </summary>
Public Module ListSteps

#Region "List"

    ''' <summary>
    ''' Counts items from marker list considering the step data. The result will represent all step items of the marker.
    ''' </summary>
    ''' <param name="markerConfig">Marker list configuration to be used to count list</param>
    ''' <param name="filtros">Marker list filters to be considered in the count.</param>
    ''' <returns>A number representing the number of step items, that is an item can be counted more the once corresponding of its steps</returns>
    ''' <remarks>This method will filter by step because it needs to load the data into memory to load step data before counting the items.</remarks>
    Public Function CountDetailed(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As Integer

        ' Clones information
        Dim tmpConfig As Configuracao = CloneObject(Of Configuracao)(markerConfig)
        ' The copies are what later code rewrites: FixFilterParams changes identifiers and
        ' operators, and GetStepFilters removes step filters from both lists in place.
        Dim tmpFilters As List(Of FiltroListagem) = CloneObject(Of List(Of FiltroListagem))(filtros)

        ' adjust filter params to correspond to data
        FixFilterParams(tmpFilters, tmpConfig)

        ' Counting by step needs the rows expanded in memory when closed steps are included, API
        ' formatting applies or a step field is filtered. Sorting is not checked because it does
        ' not change the count.
        If tmpConfig.ExibirHistoricoItem Or tmpConfig.FormatarAPI Or FilterByStep(tmpConfig, tmpFilters) Then
            ' For the case the marker requires closed steps in the result (it is not solely executing),
            ' or it will format during API extension or the filter should be applied in the step level.
            Return CountList(tmpConfig, tmpFilters)
        Else
            ' for all other cases, simply count the results of the marker search procedure using the filters
            ' This will add no load to the database or portal.
            Return List.Count(tmpConfig, tmpFilters)
        End If

    End Function

    ''' <summary>
    ''' Returns a collection of marker items represented by a collection of MarkerItems
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="filtros"></param>
    ''' <param name="maximumRows"></param>
    ''' <param name="startRowIndex"></param>
    ''' <returns>Details each marker item into its step items, returning its steps data</returns>
    ''' <remarks>The method will load all results to be able to fix filters to the step data and the 
    ''' closed steps and sort by the step fields. If will apply filters and sort the items using the memory
    ''' list and, finally, truncate the result as required.</remarks>
    Public Function ListDetailed(markerConfig As Configuracao, filtros As List(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(Of MarkerItem)

        ' Clones information
        Dim tmpConfig As Configuracao = CloneObject(Of Configuracao)(markerConfig)
        Dim tmpFilters As List(Of FiltroListagem) = CloneObject(Of List(Of FiltroListagem))(filtros)

        ' adjust filter params to correspond to data
        FixFilterParams(tmpFilters, tmpConfig)

        ' Unlike the count, a sort by a step field also forces the in-memory path, because the
        ' source query has no step rows to sort.
        If tmpConfig.ExibirHistoricoItem Or tmpConfig.FormatarAPI Or FilterByStep(tmpConfig, tmpFilters) Or SortByStep(tmpConfig) Then
            ' For the case the marker requires closed steps in the result (it is not solely executing),
            ' or it will format during API extension, or it had to filter by step values, or it had to 
            ' sort by a step field, the listing has to get all items to apply steps filters, if needed.

            ' Loads the entire list of marker information filtered and truncated using the original properties
            ' in order to avoid unwanted truncations by group or steps differentiation or sorting
            Return LoadList(tmpConfig, tmpFilters, maximumRows, startRowIndex, True)
        Else
            ' for all other cases, simply return the results of the marker search procedure using the filters and truncation
            ' This will add no load to the database or portal.
            Return List.ListItems(tmpConfig, tmpFilters, maximumRows, startRowIndex)
        End If

    End Function

    ''' <summary>
    ''' Returns a collection of grouped marker items represented by a collection of GroupedMarkers 
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="filtros"></param>
    ''' <returns>Returns marker step items grouped</returns>
    ''' <remarks>Will only perform filter and group by step for a simple truncated list. Otherwise, simply return grouped
    ''' results based on the original marker list configuration</remarks>
    Public Function GetGroupedDetailedList(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As IEnumerable(Of GroupedMarkers)

        ' Clones information
        Dim tmpConfig As Configuracao = CloneObject(Of Configuracao)(markerConfig)
        Dim tmpFilters As List(Of FiltroListagem) = CloneObject(Of List(Of FiltroListagem))(filtros)

        ' adjust filter params to correspond to data
        FixFilterParams(tmpFilters, tmpConfig)

        ' Only step filters and step grouping decide the path here. ExibirHistoricoItem and
        ' FormatarAPI are not checked.
        If FilterByStep(tmpConfig, tmpFilters) Or GroupByStep(tmpConfig) Then
            ' For the case the marker requires a group by a step field, and no fields of the main marker (it is not solely executing),
            ' or it will format during API extension, the list has to get all items to group by each item step (or unused properties)
            Dim groupedResults As IEnumerable(Of MarkerItem) = LoadList(tmpConfig, tmpFilters, 0, 0, False)

            ' A pending result is returned as its own WaitingResults type so callers can still
            ' tell that loading has not finished.
            If TypeOf groupedResults Is WaitingResults(Of MarkerItem) Then

                Return New WaitingResults(Of GroupedMarkers)

            ElseIf groupedResults IsNot Nothing AndAlso groupedResults.Any Then

                Return GroupList(groupedResults, tmpConfig)

            Else

                ' No rows returns Nothing here, not an empty collection.
                Return Nothing

            End If
        Else
            ' for all other cases, simply return the results of the marker search procedure using the filters
            ' This will add no load to the database or portal.
            Return List.ListGrouped(tmpConfig, tmpFilters)
        End If

    End Function

    ''' <summary>
    ''' Counts the step items of the marker list loaded with the filters.
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="filtros"></param>
    ''' <returns></returns>
    Public Function CountList(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As Integer
        ' A count needs neither order nor paging, so it loads everything unsorted and with 0 rows
        ' meaning no truncation.
        Dim loadedList As IEnumerable(Of MarkerItem) = LoadList(markerConfig, filtros, 0, 0, False)
        ' LoadList returns Nothing when the source query found no items.
        If loadedList Is Nothing Then Return 0
        Return loadedList.Count
    End Function

    ''' <summary>
    ''' Loads the entire list of marker information filtered and truncated using the original properties
    ''' in order to get all data from the original marker list. The results could be then filtered by step
    ''' and sorted or truncated by step information
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="filtros"></param>
    ''' <param name="maximumRows"></param>
    ''' <param name="startRowIndex"></param>
    ''' <param name="sortList">For the case of detailed search, the sorting will only be done by the configured steps later in the actual caller method</param>
    ''' <returns></returns>
    Public Function LoadList(markerConfig As Configuracao,
                             filtros As List(Of FiltroListagem), ByVal maximumRows As Integer,
                             ByVal startRowIndex As Integer, ByVal sortList As Boolean) As IEnumerable(Of MarkerItem)

        ' creates an empty list to avoid nulls
        Dim detailedList As New List(Of MarkerItem)

        Try
            ' list of filters to be applied to the results
            Dim stepFilters As List(Of FiltroListagem) = Nothing

            ' Step filters must be pulled out before List.ListItems runs. GetStepFilters removes
            ' them from both markerConfig.Filtros and filtros, so the source query only receives
            ' filters it can evaluate.
            If FilterByStep(markerConfig, filtros) Then
                ' hold a list of steps specific filters
                stepFilters = GetStepFilters(markerConfig, filtros)
            End If

            ' get a list of marker information filtered and truncated using the original properties
            ' in order to avoid unwanted truncations by group or steps differentiation
            Dim originalSortField As String = markerConfig.SortField
            ' The sort field is cleared before the source query, so that query neither sorts nor
            ' pages by a step field it cannot see. Sorting is redone in memory below on the
            ' expanded rows.
            markerConfig.SortField = String.Empty

            ' Gets the results from the original marker list without filtering and truncation by step
            Dim myResults As IEnumerable(Of MarkerItem) = List.ListItems(markerConfig, filtros, Nothing, Nothing)

            If TypeOf myResults Is WaitingResults(Of MarkerItem) Then

                Return myResults

            ElseIf myResults Is Nothing OrElse Not myResults.Any Then

                Return Nothing

            Else

                Dim mainMarkerName As String = MarkerListTools.GetMainMarker(markerConfig).MarkerName

                ' adds the execution step information for all options
                detailedList = AppendActiveSteps(myResults, markerConfig, mainMarkerName)

                ' Add past steps to the result for older marker items
                If markerConfig.ExibirHistoricoItem Then
                    ' Adds the closed steps information for the case it is required
                    ' This procedure will add new items as needed
                    detailedList = AppendClosedSteps(detailedList, markerConfig, mainMarkerName)
                End If

                ' After getting the entire detailed list, it is time to apply step filters
                ' in order to remove remaining items that are beyond required step filters
                If stepFilters IsNot Nothing AndAlso stepFilters.Any Then
                    ' Filter the detailed list according to the steps information
                    ApplyFilters(detailedList, stepFilters, mainMarkerName)
                End If

                ' reestablish the original sorting setting for the case it is required by the method call
                markerConfig.SortField = originalSortField

                ' if the caller requires the method to handle sorting, do it
                If sortList AndAlso Not String.IsNullOrWhiteSpace(markerConfig.SortField) Then

                    ' Sorting has to run before the Skip/Take below, so that each page is cut from
                    ' the list in step order.
                    CollectionLoading.SortList(detailedList, markerConfig)

                End If

                ' if the caller requires, handle compensation for the truncation
                ' and extract only the required items to be passed to the response
                If maximumRows > 0 Then

                    ' truncates the list with step values
                    detailedList = detailedList.Skip(startRowIndex).Take(maximumRows).ToList

                End If

            End If

        Catch ex As Exception

            ' If a problem occurs, it is better to return an empty list instead of an a null value

            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "Markers.ListSteps.LoadList", ex.ToString, Monitoring.EventCodes.FuncaoExtensao, Nothing)

        End Try

        ' load all results
        Return detailedList

    End Function

    ''' <summary>
    ''' Adds all items information concerning active steps in the marker list
    ''' </summary>
    ''' <param name="baseList"></param>
    ''' <param name="markerConfig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AppendActiveSteps(ByVal baseList As IEnumerable(Of MarkerItem), ByVal markerConfig As Configuracao, ByVal mainMarkerName As String) As List(Of MarkerItem)

        ' creates a list to store the steps
        Dim detailedList As New List(Of MarkerItem)

        ' List all items as processed, each step's information as a different entry
        For Each itemInfo As MarkerItem In baseList

            ' FinishedText is set on the original before it is cloned, so every step row made from
            ' it inherits the text.
            itemInfo.FinishedText = IIf(itemInfo.Finished, MngGlossary.GetText("finished"), MngGlossary.GetText("notfinished"))

            ' if the item has steps, split the item in many steps
            ' PS: This option excludes closed steps that was being 
            ' classified with itemStepinfo.StepEnd > DateTimeMinValue
            If itemInfo.StepItems?.Any Then

                ' Creates a temporary Negative Id for generating itens ID for lists with more than 1 step info
                Dim tempIdNg As Integer = -10000
                ' The owner name is resolved once per item before cloning. Items without steps are
                ' added below without this lookup.
                itemInfo.ItemOwnerName = GetUserName(itemInfo.ItemOwner)

                ' Add a new item for each additional step information
                For Each itemStepInfo As MarkerItem.StepItemInfo In itemInfo.StepItems

                    ' Create a new step item instance based on the original marker info
                    Dim newStepItem As MarkerItem = CloneObject(Of MarkerItem)(itemInfo)

                    ' Adds an unique ID to the generated items
                    ' Create a negative Item Id in which more than 1 step exists
                    ' Item Id will be the ItemStep Id
                    newStepItem.Id = tempIdNg

                    ' Add the step item information to the new object
                    newStepItem.SetSingleStepItemList(itemStepInfo)

                    ' Set ItemSteps as only one stepItem
                    newStepItem.ItemSteps = String.Format("<STEPITEM><ID>{0}</ID></STEPITEM>", newStepItem.StepItems(0).StepItemId)

                    ' Get all fields from the configuration
                    Dim exects = From tfld In markerConfig.Campos Where MarkerListTools.IsDynamicField(tfld.Identificador, mainMarkerName)

                    ' Setup backwards compatibility
                    If exects?.Any Then

                        For Each tfld In exects

                            ' Get the origin DB field name for this description (infer this name from the main marker
                            Dim origdbField As String = MarkerListTools.GetFieldName(tfld.Identificador, mainMarkerName)

                            ' Set the data for this step from the original field ID (with hard coded field name) and the origin DB field (as the DB dynamic column)
                            UpdateStepValues(newStepItem, tfld.Identificador, origdbField)

                        Next
                    End If

                    ' Add new item corresponding to the step to the
                    ' resulting list with only steps information
                    detailedList.Add(newStepItem)

                    ' updates Id for the next step item
                    tempIdNg += 1

                Next

            Else

                detailedList.Add(itemInfo)

            End If
        Next

        Return detailedList

    End Function

    ''' <summary>
    ''' Gets information for all closed steps relating to older items
    ''' </summary>
    ''' <param name="baseList"></param>
    ''' <param name="markerConfig"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This procedure does not attempt to deal with DAO loading. It already assume the information was previously 
    ''' loaded in the collection with all items, including closed ones.
    ''' </remarks>
    Public Function AppendClosedSteps(ByVal baseList As IEnumerable(Of MarkerItem), ByVal markerConfig As Configuracao, ByVal mainMarkerName As String) As List(Of MarkerItem)

        ' creates a list to store the steps
        Dim detailedList As New List(Of MarkerItem)

        ' Temporary negative Id for the generated items
        Dim tempId As Integer = -20000

        ' List all items already processed in order to add a single step item to each item,
        ' regardless if it is closed or not
        Dim itemphist As New List(Of Integer)

        ' In order to speed up loading, avoiding too many queries to the database, the engine 
        ' loads items not found in analytics table first, calling analytics methods
        For Each itemInfo As MarkerItem In baseList

            ' adds positive itens steps
            If itemInfo.StepItems?.Any Then

                ' Only rows that carry step items are kept here. A row without active steps is not
                ' copied, so that item appears only through any closed-step rows added below.
                detailedList.Add(itemInfo)

            End If

            ' Avoid duplicating content
            If itemphist.Contains(itemInfo.ItemProcessId) Then

                Continue For

            Else

                itemphist.Add(itemInfo.ItemProcessId)

                ' Query steps
                Dim analList As IEnumerable(Of StepsAnalyticsList) = AnalyticsManager.ListItemStepAnalytics(itemInfo.ItemWorkflowId, itemInfo.ItemProcessId, Not itemInfo.Finished)

                If analList Is Nothing OrElse Not analList.Any Then

                    Continue For

                End If

                ' Add corresponding step items
                ' negative itens steps control
                For Each itemhObj As StepsAnalyticsList In (From h As StepsAnalyticsList In analList Where h.EndDate.HasValue Select h)

                    ' Create a new marker with closed step items
                    Dim newMrk As MarkerItem = CloneObject(Of MarkerItem)(itemInfo)

                    ' Adds an unique ID to the generated items
                    ' Create a negative Item Id in which more than 1 step exists
                    ' Item Id will be the ItemStep Id
                    newMrk.Id = tempId

                    ' ItemSteps as only one stepItem
                    newMrk.ItemSteps = String.Format("<STEPITEM><ID>{0}</ID></STEPITEM>", itemhObj.StepItemId)

                    ' Get firstly all active Step Info
                    Dim actualstep As Objects.EtapaProcesso = EtapaProcesso.GetInfo(itemhObj.StepId, Nothing)
                    ' "-" is shown when the step can no longer be found by its id.
                    Dim stepname As String = "-"

                    If Not actualstep Is Nothing Then

                        stepname = actualstep.Nome

                    End If

                    ' Add the step item information to the new object
                    Dim newStInfo As MarkerItem.StepItemInfo

                    ' Update overriding values
                    newStInfo.AttUserId = itemhObj.ExecutorId
                    ' GetDateTime returns the default Date for an empty offset, so a missing due
                    ' date is stored as DateTime.MinValue with HasValue True. The deadline column
                    ' below checks for MinValue for that reason.
                    newStInfo.StepDeadLine = GetDateTime(itemhObj.DueDate)
                    newStInfo.StepId = itemhObj.StepId
                    newStInfo.StepItemId = itemhObj.StepItemId
                    newStInfo.StepName = stepname
                    newStInfo.stepSLA = itemhObj.SLAValue
                    newStInfo.StepStart = GetDateTime(itemhObj.StartDate)
                    ' EndDate always has a value here because of the filter above, so every
                    ' closed-step row has StepEnd set and counts as finished.
                    newStInfo.StepEnd = GetDateTime(itemhObj.EndDate)

                    newMrk.SetSingleStepItemList(newStInfo)

                    ' Get all fields from the configuration
                    Dim exects = From tfld In markerConfig.Campos Where MarkerListTools.IsDynamicField(tfld.Identificador, mainMarkerName)

                    ' Setup backwards compatibility
                    If exects?.Any Then

                        For Each tfld In exects

                            ' Get the origin DB field name for this description (infer this name from the main marker
                            Dim origdbField As String = MarkerListTools.GetFieldName(tfld.Identificador, mainMarkerName)

                            ' Set the data for this step from the original field ID (with hard coded field name) and the origin DB field (as the DB dynamic column)
                            UpdateStepValues(newMrk, tfld.Identificador, origdbField)

                        Next

                    End If

                    ' Add new item corresponding to the step to the
                    ' resulting list with only steps information
                    detailedList.Add(newMrk)
                    tempId += 1

                Next

            End If

        Next

        ' load all results
        Return detailedList

    End Function

    ''' <summary>
    ''' Format Fields and values in a stepItemInfo based list
    ''' </summary>
    ''' <param name="markerInfo">The MarkerItem (standar based) formated for steps</param>
    ''' <remarks></remarks>
    Public Sub UpdateStepValues(ByRef markerInfo As MarkerItem, ByVal fieldIdentifier As String, ByVal fieldName As String)

        ' in case the field value is the result of multiple steps
        If fieldIdentifier.Equals("ITEM:ETAPA") Then

            ' With no step items the field is set to an empty string, so the column is always
            ' assigned.
            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                ' Join steps info into a single string
                Dim sb As New System.Text.StringBuilder

                For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                    If stn > 0 Then

                        ' Several steps on one row are joined with HTML line breaks, one line per
                        ' step.
                        sb.Append("<br />")

                    End If

                    sb.Append(markerInfo.StepItems.Item(stn).StepName)

                Next

                markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

            End If

        ElseIf fieldIdentifier.Equals("ITEM:ATTACHED") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                    If stn > 0 Then

                        sb.Append("<br />")

                    End If

                    sb.Append(GetUserName(markerInfo.StepItems.Item(stn).AttUserId))

                Next

                markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                ' Set attached ids information for filtering for a single step
                If markerInfo.StepItems.Count = 1 Then

                    ' Only an AttUserId above 0 counts as attached. Anything else becomes id 0
                    ' with the "notattached" text, so unassigned rows filter and group together.
                    If markerInfo.StepItems.Item(0).AttUserId > 0 Then

                        markerInfo.StepAttachedUserId = markerInfo.StepItems.Item(0).AttUserId
                        markerInfo.StepAttachedUserName = sb.ToString

                    Else

                        markerInfo.StepAttachedUserId = 0
                        markerInfo.StepAttachedUserName = MngGlossary.GetText("notattached")

                    End If

                End If

            End If

        ElseIf fieldIdentifier.Equals("ITEM:STEPSTART") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")

                        End If

                        sb.Append(String.Format("{0} {1}", markerInfo.StepItems.Item(stn).StepStart.ToShortDateString, markerInfo.StepItems.Item(stn).StepStart.ToShortTimeString))

                    Next

                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

            End If

        ElseIf fieldIdentifier.Equals("ITEM:ETAPASLA") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")

                        End If

                        sb.Append(markerInfo.StepItems.Item(stn).stepSLA)

                    Next

                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

                ' Set SLA information for filtering for a single step
                If markerInfo.StepItems.Count = 1 Then

                    ' The SLA order is kept as well as the name because GetSortExpression sorts
                    ' this column by StepSLAOrder, not by the SLA id.
                    Dim sla = EtapaSla.GetInfo(markerInfo.StepItems.Item(0).stepSLA)

                    If Not sla Is Nothing Then

                        markerInfo.StepSLAText = sla.Nome
                        markerInfo.StepSLAOrder = sla.Ordem

                    End If

                End If

            End If

            ' filter and sort fields for Execution Analytics
        ElseIf fieldIdentifier.Equals("ITEM:ETAPAFINALIZADA") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")

                        End If

                        ' A step counts as finished exactly when StepEnd has a value.
                        sb.Append(GetStepFinishedText(If(markerInfo.StepItems.Item(stn).StepEnd.HasValue AndAlso markerInfo.StepItems.Item(stn).StepEnd.HasValue, True, False)))

                    Next

                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

                ' Set finished information for filtering for a single step
                If markerInfo.StepItems.Count = 1 Then

                    ' Text has to be used in order to filter based on what is shown to the user (good for the case of drop down editors)
                    markerInfo.StepFinishedText = sb.ToString

                    ' Number has to be used when interacting with the UI (good for the case of radio button editors)
                    markerInfo.StepFinished = If(markerInfo.StepItems.Item(0).StepEnd.HasValue, True, False)

                End If

            End If

        ElseIf fieldIdentifier.Equals("ITEM:TERMINOETAPA") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")

                        End If

                        If markerInfo.StepItems.Item(stn).StepEnd.HasValue AndAlso markerInfo.StepItems.Item(stn).StepEnd.HasValue Then

                            sb.Append(String.Format("{0} {1}", markerInfo.StepItems.Item(stn).StepEnd.Value.ToShortDateString, markerInfo.StepItems.Item(stn).StepEnd.Value.ToShortTimeString))

                        Else

                            sb.Append("-")

                        End If
                    Next

                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

                If markerInfo.StepItems.Count = 1 Then

                    markerInfo.StepEnd = markerInfo.StepItems.Item(0).StepEnd

                End If

            End If

        ElseIf fieldIdentifier.Equals("ITEM:ETAPADEADLINE") Then

            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")

                        End If

                        ' MinValue is excluded because an empty due date from history arrives as
                        ' DateTime.MinValue with a value.
                        If markerInfo.StepItems.Item(stn).StepDeadLine.HasValue AndAlso _
                            markerInfo.StepItems.Item(stn).StepDeadLine.HasValue AndAlso _
                            markerInfo.StepItems.Item(stn).StepDeadLine.Value <> DateTime.MinValue Then

                            ' short time does not have the year in the format
                            sb.Append(String.Format("{0} {1}",
                                                    markerInfo.StepItems.Item(stn).StepDeadLine.Value.ToShortDateString,
                                                    markerInfo.StepItems.Item(stn).StepDeadLine.Value.ToShortTimeString))
                        Else

                            sb.Append("-")

                        End If
                    Next

                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

            End If

            ' Run time for current step in current process/Item
        ElseIf fieldIdentifier.Equals("ITEM:TEMPONAETAPA") Then

            ' execution time of each step by each item
            If markerInfo.StepItems Is Nothing OrElse markerInfo.StepItems.Count = 0 Then
                markerInfo.SetMarkerPropertyValue(fieldName, String.Empty)
            Else
                Dim sb As New System.Text.StringBuilder
                Dim sbv As New System.Text.StringBuilder
                Dim stepElapsedTime As Double ' in minutes

                If markerInfo.StepItems IsNot Nothing Then

                    For stn As Integer = 0 To markerInfo.StepItems.Count - 1

                        If stn > 0 Then

                            sb.Append("<br />")
                            sbv.Append("<br />")

                        End If

                        ' Steps still open are measured up to the current time, so their elapsed
                        ' time grows on every load.
                        Dim stEnd As Date = Now
                        If markerInfo.StepItems.Item(stn).StepEnd.HasValue Then
                            If markerInfo.StepItems.Item(stn).StepEnd.HasValue Then
                                stEnd = markerInfo.StepItems.Item(stn).StepEnd.Value
                            End If
                        End If

                        ' With total hours the difference is plain calendar time, for example 90
                        ' seconds gives 1.5 minutes. Otherwise Markers.Prazo.CalcPrazo computes it
                        ' for the item's process, item and location.
                        If Settings.UseTotalHours = True Then
                            stepElapsedTime = DateDiff(DateInterval.Second, markerInfo.StepItems.Item(stn).StepStart, stEnd) / 60
                        Else
                            Dim ppd As New CalcPrazo(markerInfo.ProcessId, markerInfo.ItemProcessId, markerInfo.LocationId, markerInfo.StepItems.Item(stn).StepStart)
                            stepElapsedTime = ppd.ElapsedTime(stEnd).Time.TotalSeconds / 60
                        End If

                        ' The raw minutes go to the "_VALUE" property so filters can compare
                        ' numbers rather than the formatted text.
                        sbv.Append(stepElapsedTime)
                        sb.Append(GetElapsedTimeText(stepElapsedTime))

                    Next

                    markerInfo.SetMarkerPropertyValue(String.Format("{0}_VALUE", fieldName), sbv.ToString)
                    markerInfo.SetMarkerPropertyValue(fieldName, sb.ToString)

                End If

                ' stepElapsedTime holds the value from the last loop pass, which with a single
                ' step is that step's time.
                If markerInfo.StepItems.Count = 1 Then

                    markerInfo.StepTime = stepElapsedTime
                    markerInfo.StepTimeText = sb.ToString

                End If

            End If

        ElseIf fieldIdentifier.Equals("ITEM:TEMPOPROCESSO") Then

            Dim processElapsedTime As Double

            Dim itStEnd As Date = Now
            If markerInfo.ItemFinish.HasValue Then
                If markerInfo.ItemFinish.HasValue Then
                    itStEnd = markerInfo.ItemFinish.Value
                End If
            End If

            If Settings.UseTotalHours = True Then
                ' ItemStart must have a value; reading .Value on an empty nullable throws
                ' InvalidOperationException.
                processElapsedTime = DateDiff(DateInterval.Second, markerInfo.ItemStart.Value, itStEnd) / 60
            Else

                Dim ppd As New CalcPrazo(markerInfo.ProcessId, markerInfo.ItemProcessId, markerInfo.LocationId, markerInfo.ItemStart.Value)

                If markerInfo.Finished AndAlso markerInfo.ItemFinish.HasValue Then

                    processElapsedTime = ppd.ElapsedTime(markerInfo.ItemFinish.Value).Time.TotalSeconds / 60

                Else

                    processElapsedTime = ppd.ElapsedTime(itStEnd).Time.TotalSeconds / 60

                End If

            End If

            ' The process time is stored as a Double under "{field}_VALUE". FixFilterList points
            ' ITEM:TEMPOPROCESSO filters at that same name.
            markerInfo.SetMarkerPropertyValue(String.Format("{0}_VALUE", fieldName), processElapsedTime)
            markerInfo.SetMarkerPropertyValue(fieldName, GetElapsedTimeText(processElapsedTime))

            markerInfo.ProcessTime = processElapsedTime
            markerInfo.ProcessTimeText = GetElapsedTimeText(processElapsedTime)

        End If

        ' Adjusts the field to group by name based on the internal methods and field names since
        ' the original marker fields will conflict with the aggregated step fields
        Dim grouField As String = GetStepGroupField(markerInfo.GroupByPropertyName)

        If Not String.IsNullOrWhiteSpace(grouField) Then

            markerInfo.GroupByPropertyName = grouField

        End If

    End Sub

    ''' <summary>
    ''' Verify if a given marker is the last selected value in field list
    ''' </summary>
    ''' <param name="campos">List of fields </param>
    ''' <param name="markerName">Marker name in question</param>
    ''' <returns>If THE FIELDS lIST HAS THE GIVEN MARKER IS THE LAST VALUE</returns>
    ''' <remarks></remarks>
    Public Function IsMakerLastValue(ByVal campos As List(Of CampoListagem), ByVal markerName As String) As Boolean

        ' True when any "MKR:" field for the same marker, compared by GetMarkerName on both sides,
        ' has Unico set.
        Return (From t In campos Where t.Identificador.StartsWith("MKR:") AndAlso
                                    MarkerListTools.GetMarkerName(t.Identificador) = MarkerListTools.GetMarkerName(markerName) AndAlso
                                    t.Unico Select t).Any

    End Function

    ''' <summary>
    ''' Cleanup grouped list to avoid groupback by none valid fields 
    ''' </summary>
    ''' <param name="campos">List of fields to verify unsuported identifiers</param>
    ''' <returns>A filter free list</returns>
    ''' <remarks></remarks>
    Public Function RemoveUngroupableFields(ByVal campos As IEnumerable(Of CampoListagem)) As IEnumerable(Of CampoListagem)
        If campos?.Any Then
            ' ToArray evaluates the filter once; an empty or Nothing input returns Nothing.
            Return (From t In campos Where Not IsUngroupable(t.Identificador) Select t).ToArray
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Check if a Field Identifier is not supported by list grouping as dynamic field
    ''' </summary>
    ''' <param name="identifier">FieldIdentifier</param>
    ''' <returns>Boolean, true if not a valid field for a group back</returns>
    ''' <remarks></remarks>
    Public Function IsUngroupable(ByVal identifier As String) As Boolean

        Select Case identifier
            ' These are dates, times and per-item values, which would give nearly one group per
            ' row.
            Case "ITEM:ITEMID",
                 "ITEM:INICIO",
                 "ITEM:FINAL",
                 "ITEM:STEPSTART",
                 "ITEM:ITEMNAME",
                 "ITEM:PROCESSODEADLINE",
                 "ITEM:TEMPOPROCESSO",
                 "ITEM:TERMINOETAPA",
                 "ITEM:ETAPADEADLINE",
                 "ITEM:TEMPONAETAPA"
                Return True
            Case Else
                ' Marker date columns are treated the same way as the fixed date fields.
                If identifier.StartsWith("MKR:") AndAlso identifier.EndsWith("DATE") Then
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function

#End Region

#Region "Grouping"

    ''' <summary>
    ''' Grouping data in a step level
    ''' </summary>
    ''' <param name="baseList"></param>
    ''' <param name="markerConfig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GroupList(baseList As IEnumerable(Of MarkerItem), ByVal markerConfig As Configuracao) As IEnumerable(Of GroupedMarkers)

        ' gets the field used to group by name
        Dim grouField As String = GetStepGroupField((From t In markerConfig.Campos Where t.Agrupamento <> TipoAgrupamento.SEM_AGRUPAMENTO Select t).FirstOrDefault.Identificador)

        ' Call Group items with the common data to retrieve resulting Dictionary of items grouped
        Return Collection.GroupList(baseList, markerConfig, grouField)

    End Function

    ''' <summary>
    ''' Gets the dynamic field name for the main marker of the process based on the original field identifier
    ''' </summary>
    ''' <param name="identificador"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStepGroupField(ByVal identificador As String) As String

        ' Both the colon form and the underscore form of the identifier are accepted.
        Select Case identificador
                ' Execution detail fields
            Case "ITEM:ETAPA", "ITEM_ETAPA"
                Return "StepId"
            Case "ITEM:ATTACHED", "ITEM_ATTACHED"
                Return "StepAttachedUserId"
            Case "ITEM:ETAPASLA", "ITEM_ETAPASLA"
                Return "StepSLA"
            Case "ITEM:ETAPAFINALIZADA", "ITEM_ETAPAFINALIZADA"
                Return "StepFinished"
            Case Else
                Return Nothing
        End Select

    End Function

#End Region

#Region "Filter And Sort"

    ''' <summary>
    ''' Handle filters to be detailed
    ''' </summary>
    ''' <param name="filtros"></param>
    ''' <param name="markerConfig"></param>
    ''' <remarks>It only gets filters values to main marker</remarks>
    Public Sub FixFilterParams(ByRef filtros As List(Of FiltroListagem), ByRef markerConfig As Configuracao)


        ' get main markerinstance
        Dim mainMarkerName As String = MarkerListTools.GetMainMarkerName(markerConfig)

        ' Create a dictionary of process to be used for processing the values of lookup fields
        Dim processos As New Dictionary(Of Integer, String)

        ' gets processes 
        For Each procId As Integer In markerConfig.Processos

            ' Dictionary.Add throws on a repeated key, so markerConfig.Processos must not list the
            ' same process id twice.
            Dim process As WFWorkflow.Objects.Processo = Domain.Processo.GetInfo(procId)
            processos.Add(procId, process.Nome)

        Next

        ' Sends the filters for the process
        FixFilterList(filtros, mainMarkerName, processos)
        ' The configuration's own filters are passed to the query as well, so they need the same
        ' rewriting.
        FixFilterList(markerConfig.Filtros, mainMarkerName, processos)

    End Sub

    ''' <summary>
    ''' Replaces relative item values to absolute ids for filters
    ''' </summary>
    ''' <param name="fList">Filter list to be converted</param>
    ''' <param name="processos">Available processes</param>
    ''' <remarks>Avoid the need to create separated methods to handle filters</remarks>
    Public Sub FixFilterList(ByRef fList As List(Of FiltroListagem), ByVal mainMarkerName As String, ByVal processos As Dictionary(Of Integer, String))

        ' Apply Fields fix for sort and filter
        For Each filt As FiltroListagem In fList

            ' Check the field name to adjust filters
            If filt.Identificador = "ITEM:OWNER" OrElse filt.Identificador.ToUpper = "ITEM:SOLICITANTE" Then

                ' Changes post the fields names
                filt.Identificador = "ItemOwner"

            ElseIf filt.Identificador = "ITEM:PROCESSO" Then

                ' In the case the operator could be a value other than a number, look if one of the processos includes the value string in its name
                If Not IsNumeric(filt.Operador1) Then

                    ' list of id's containing the process name
                    Dim procIdLst As New List(Of Integer)

                    ' attempt to isolate process id's
                    If filt.Operador1.Contains(";") Then

                        Dim proIdAr As String() = filt.Operador1.Split(";")

                        For Each tid As String In proIdAr

                            If IsNumeric(tid) Then

                                If Not procIdLst.Contains(CInt(tid)) Then
                                    procIdLst.Add(CInt(tid))
                                End If

                            Else
                                ' Update to absolute Process Ids
                                Dim itemIds = From p As Integer In processos.Keys
                                              Where processos.Item(p).Equals(tid, StringComparison.InvariantCultureIgnoreCase) OrElse processos.Item(p).ToLower.Contains(tid.ToLower)

                                ' Add results if any
                                For Each tidq As Integer In (From p In itemIds Select p).ToList()

                                    If Not procIdLst.Contains(tidq) Then
                                        procIdLst.Add(tidq)
                                    End If

                                Next

                            End If
                        Next

                    Else

                        ' Update to absolute Process Ids
                        Dim itemIds = From p As Integer In processos.Keys
                                      Where processos.Item(p).Equals(filt.Operador1, StringComparison.InvariantCultureIgnoreCase) OrElse processos.Item(p).ToLower.Contains(filt.Operador1.ToLower)

                        ' Add results if any
                        procIdLst = (From p In itemIds Select p).ToList()

                    End If

                    If procIdLst.Count = 0 Then

                        ' update values for no process id is found
                        filt.Operacao = "EQUAL"
                        ' Even when no process matches, an EQUAL filter is kept, with -999 as its
                        ' value, rather than the filter being removed.
                        filt.Operador1 = "-999"

                    ElseIf procIdLst.Count = 1 Then

                        ' update values for a single process id is found
                        filt.Operacao = "EQUAL"
                        filt.Operador1 = procIdLst.First.ToString

                    Else

                        ' update values for a list of process id is found
                        filt.Operacao = "IN"
                        ' Several matches become an IN filter with ";"-separated ids, for example
                        ' "3;7".
                        filt.Operador1 = String.Join(";", procIdLst)

                    End If

                    filt.Identificador = "ProcessId"

                Else

                    ' If not a string, update to  equal filter for the ID
                    filt.Operacao = "EQUAL"
                    ' A numeric operand is kept as given; only the operation is forced to EQUAL.
                    filt.Identificador = "ProcessId"

                End If

                ' Fix temporal properties
            ElseIf filt.Identificador = "ITEM:TEMPOPROCESSO" Then

                ' Filter on the numeric value column of the process time
                filt.Identificador = String.Format("{0}_VALUE", MarkerListTools.GetFieldName(filt.Identificador, mainMarkerName))

                ' time filters only accept integers
                If IsNumeric(filt.Operador1) Then

                    ' time filters only accept integers
                    filt.Operador1 = CStr(CInt(filt.Operador1))

                End If

                ' apply to operator 2 as well
                If IsNumeric(filt.Operador2) Then

                    ' time filters only accept integers
                    filt.Operador2 = CStr(CInt(filt.Operador2))

                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Filter the detailed list according to the steps information
    ''' </summary>
    ''' <param name="baselist"></param>
    ''' <param name="stepFilters"></param>
    ''' <remarks></remarks>
    Public Sub ApplyFilters(ByRef baselist As List(Of MarkerItem), _
                            stepFilters As List(Of FiltroListagem), _
                            ByVal mainMarkerName As String)

        ' changes identifiers to fit in user interface list
        For Each tmpFilt As FiltroListagem In stepFilters

            ' adjust step filters fields
            FixStepFilter(tmpFilt)

        Next

        ' load all information filtered by filters
        CollectionLoading.FilterList(baselist, stepFilters, mainMarkerName, False)

    End Sub

    ''' <summary>
    ''' Fix the filter identifier field for Step Filters
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <remarks>This method is also responsible for fixing borked property names to change it</remarks>
    Public Sub FixStepFilter(ByRef filter As FiltroListagem)

        Select Case filter.Identificador
            Case "ITEM:ETAPA", "StepName"

                ' A list is typed by its first entry only. For example, "12;Review" is treated as
                ' a list of step ids.
                If filter.Operador1.Contains(";") Then

                    ' In the case the operator contains a list of step values, choose to use Id or Name based on first item value
                    If IsNumeric(filter.Operador1.Split(";")(0)) Then

                        filter.Identificador = "StepId"

                    Else

                        filter.Identificador = "StepName"

                    End If

                Else

                    ' In the case the operator contains a single step value, choose to use Id or Name based on value
                    If Not IsNumeric(filter.Operador1) Then

                        filter.Identificador = "StepName"

                    Else

                        ' Step by Id 
                        filter.Identificador = "StepId"

                    End If

                End If
            ' A filter on the attached user's name is applied to the id property.
            Case "ITEM:ATTACHED", "StepAttachedUserName"

                filter.Identificador = "StepAttachedUserId"

            Case "ITEM:STEPSTART"

                filter.Identificador = "StepStart"

            ' SLA filters given as text or order are applied to the SLA id property.
            Case "ITEM:ETAPASLA", "StepSLAOrder", "StepSLAText"

                filter.Identificador = "StepSLA"

            Case "ITEM:TERMINOETAPA"

                filter.Identificador = "StepEnd"

            Case "ITEM:ETAPAFINALIZADA", "StepFinishedText"

                filter.Identificador = "StepFinished"

            Case "ITEM:ETAPADEADLINE"

                filter.Identificador = "StepDeadline"
                ' Run time for current step in current process/Item
            Case "ITEM:TEMPONAETAPA", "StepTimeText"

                filter.Identificador = "StepTime"

        End Select

        ' in the case it is filtering by time, operator 1 and 2 must be integers
        If filter.Identificador = "StepTime" Then

            ' Operador2 is converted only when it is numeric as well, since a single operand
            ' leaves it empty.
            If IsNumeric(filter.Operador1) Then

                filter.Operador1 = CStr(CInt(filter.Operador1))
                If IsNumeric(filter.Operador2) Then filter.Operador2 = CStr(CInt(filter.Operador2))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Gets the dynamic field name for the main marker of the process based on the original field identifier
    ''' </summary>
    ''' <param name="fieldName"></param>
    ''' <param name="markerConfig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSortExpression(ByVal fieldName As String, markerConfig As Configuracao) As String

        Return GetSortExpression(fieldName, MarkerListTools.GetMainMarkerName(markerConfig))

    End Function

    ''' <summary>
    ''' Gets the dynamic field name for the main marker of the process based on the original field identifier
    ''' </summary>
    ''' <param name="fieldName"></param>
    ''' <param name="mainMarkerName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSortExpression(ByVal fieldName As String, mainMarkerName As String) As String

        ' Some columns sort by a helper property rather than the displayed text: SLA by its order,
        ' and step time by minutes.
        Select Case fieldName
            Case "ITEM:ETAPA", "ITEM_ETAPA"
                Return "StepName"
            Case "ITEM:ATTACHED", "ITEM_ATTACHED"
                Return "StepAttachedUserName"
            Case "ITEM:STEPSTART", "ITEM_STEPSTART"
                Return "StepStart"
            Case "ITEM:ETAPASLA", "ITEM_ETAPASLA"
                Return "StepSLAOrder"
            Case "ITEM:TERMINOETAPA", "ITEM_TERMINOETAPA"
                Return "StepEnd"
            Case "ITEM:ETAPAFINALIZADA", "ITEM_ETAPAFINALIZADA"
                Return "StepFinishedText"
            Case "ITEM:ETAPADEADLINE", "ITEM_ETAPADEADLINE"
                Return "StepDeadline"
                ' Run time for current step in current process/Item
            Case "ITEM:TEMPONAETAPA", "ITEM_TEMPONAETAPA"
                Return "StepTime"
            Case "ITEM:PROCESSOSLA", "ITEM_PROCESSOSLA"
                Return "ProcessSLAOrder"
            Case "ITEM:PROCESSODEADLINE", "ITEM_PROCESSODEADLINE"
                Return "ProcessDeadline"
            Case "ITEM:TEMPOPROCESSO", "ITEM_TEMPOPROCESSO"
                Return "ProcessTime"
            Case Else

                ' Gets a legacy field name from the DAO
                Dim legFieldName As String = MarkerListTools.GetDBFieldName(fieldName, mainMarkerName)

                ' If the DAO provided a valid legacy name, use it. Otherwise, flatten the original ID
                If Not String.IsNullOrWhiteSpace(legFieldName) Then

                    Return legFieldName

                Else

                    ' With no database name the identifier is flattened, for example "MKR:ABC"
                    ' becomes "MKR_ABC".
                    Return fieldName.Replace(":", "_")

                End If

        End Select

    End Function

#End Region

#Region "Filter Values"

    ''' <summary>
    ''' Gets distinct collection values for a specific field
    ''' </summary>
    ''' <param name="markerConfig">Marker LSit configuration</param>
    ''' <param name="identificador">Field Name</param>
    ''' <returns>A Dictionary containing only values</returns>
    ''' <remarks>Object is formated before serialization and cached</remarks>
    Friend Function GetDistinctCollectionValues(ByVal markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)

        ' Create a cache key
        Dim ckey As String = String.Format("Lorvavex.Marker.Distinct.{0}.{1}", markerConfig.ContentId, identificador)

        Dim updChk As New UpdateCheck(markerConfig)

        ' With an online update pending the cache is neither read nor written, and the values are
        ' rebuilt on every call.
        If Not updChk.HasOnlineUpdate Then

            ' if is in cache return the values
            Dim vals As Object = CacheManagement.GetFromCache(ckey)

            If vals IsNot Nothing Then

                Return CType(vals, Dictionary(Of String, String))

            End If

            ' no values were found, then add the values 
        End If

        ' declare an empty Dictionary
        Dim valueList As Dictionary(Of String, String) = Nothing

        Try

            ' Get the main marker name
            Dim mainMarkerName As String = MarkerListTools.GetMainMarkerName(markerConfig)

            ' process the identifiers for step fields
            If MarkerListTools.IsStepField(identificador) Then

                ' gets as step distincts
                valueList = GetStepDistinctValues(markerConfig, identificador)

            ElseIf MarkerListTools.IsMainMarkerField(identificador, mainMarkerName) OrElse
                        MarkerListTools.IsOtherMarkerField(identificador, mainMarkerName) Then

                ' gets a distinct values from a marker list
                valueList = GetMarkerDistinctValues(markerConfig, identificador)

            ElseIf MarkerListTools.IsMarkerTableField(identificador, mainMarkerName) Then

                ' gets distinct values from marker fields and values stored in the database
                valueList = GetMarkerTableDistinctValues(markerConfig, identificador, mainMarkerName)

            Else

                ' gets as list distincts
                valueList = GetDataDistinctValues(markerConfig, identificador)

            End If

        Catch ex As Exception

            Monitoring.Events.Raise(Monitoring.EventTypes.Erro, "Markers.ListSteps.GetDistinctCollectionValues", ex.ToString, Monitoring.EventCodes.FuncaoExtensao, Nothing)

            Return New Dictionary(Of String, String)

        End Try

        ' An empty lookup is also turned into an empty dictionary, and that empty result
        ' is cached like any other. A failed lookup returns an empty dictionary without caching.
        If valueList Is Nothing Then

            ' create empty list to avoid nulls
            valueList = New Dictionary(Of String, String)

        End If

        If Not updChk.HasOnlineUpdate Then

            CacheManagement.SaveToCache(ckey, valueList)

        End If

        Return valueList

    End Function

    ''' <summary>
    ''' Gets distinct values for text steps in the marker config
    ''' </summary>
    ''' <param name="markerConfig">The marker config involved in the calculation</param>
    ''' <param name="identificador">THe marker field name to be used</param>
    ''' <returns></returns>
    Public Function GetStepDistinctValues(ByVal markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)

        ' start time fields are not in use right now for step list filter
        If identificador.Equals("ITEM:STEPSTART") OrElse identificador.EndsWith("ITEM:TERMINOETAPA") OrElse
            identificador.EndsWith("ITEM:ETAPADEADLINE") OrElse identificador.EndsWith("ITEM:TEMPONAETAPA") Then

            ' no distinct value available
            Return Nothing

        ElseIf identificador.Equals("ITEM:ETAPAFINALIZADA") Then

            ' limits options for executing / finished
            ' At this point, text properties were set already
            Return New Dictionary(Of String, String) From {{"0", MngGlossary.GetText("executing")}, {"1", MngGlossary.GetText("finished")}}

        End If

        ' fix type for SSQL Command parameter
        Dim itemsType As String = GetListScope(markerConfig)

        ' Else, gets the items step's filter list from the DB
        Dim oCmd As New DataAccess.Controls.DACommand

        With oCmd
            .CommandText = "wpr_GetDistinctMarkerStepValues"
            .CommandType = CommandType.StoredProcedure
            ' Process ids are sent as one comma-separated string, for example "3,7".
            .Parameters.Add(New DataAccess.Controls.DAParameter("@PROCESSIDS", String.Join(",", markerConfig.Processos), DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@MARKERNAME", MarkerListTools.GetMainMarker(markerConfig).MarkerName, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@SCOPE", itemsType, DataAccess.Controls.DATypes.dtObject))
            ' CInt of a Boolean in VB gives -1 for True and 0 for False, so @ADDHISTORY receives
            ' -1 when closed steps are shown, not 1.
            .Parameters.Add(New DataAccess.Controls.DAParameter("@ADDHISTORY", CInt(markerConfig.ExibirHistoricoItem), DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@SEARCHVALUE", identificador, DataAccess.Controls.DATypes.dtObject))
        End With

        Dim dt As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", oCmd, "")

        ' Nothing is returned when no rows come back; GetDistinctCollectionValues replaces it with
        ' an empty dictionary.
        If dt.Rows.Count > 0 Then

            ' Update the process id's list
            Dim procIds As New Generic.Dictionary(Of String, String)

            ' Update the filter based on process if the field is process
            For Each row As DataRow In dt.Rows

                ' Rows with a null value are skipped, and for a repeated key the first text read
                ' is kept.
                If Not IsDBNull(row("FIELDVALUE")) Then

                    ' get key and value
                    ' the value might change if the field is a looup field with data in other tables
                    Dim key As String = CStr(row("FIELDVALUE"))
                    Dim value As String = key

                    ' Now get the lookup Value
                    If Not IsDBNull(row("FIELDTEXT")) AndAlso Not String.IsNullOrWhiteSpace(CStr(row("FIELDTEXT"))) Then

                        value = CStr(row("FIELDTEXT"))

                    End If

                    ' Add a new item if it does not exist
                    If Not procIds.ContainsKey(key) Then

                        procIds.Add(key, value)

                    End If

                End If

            Next

            Return procIds

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets distinct values for text steps in the marker config
    ''' </summary>
    ''' <param name="markerConfig">The marker config involved in the calculation</param>
    ''' <param name="identificador">THe marker field name to be used</param>
    ''' <returns></returns>
    Public Function GetMarkerDistinctValues(ByVal markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)

        ' Most marker values are not interesting in a dictionary context
        If identificador.Equals("DATAEXEC") OrElse identificador.EndsWith("COUNT") OrElse identificador.EndsWith("DATE") Then

            ' no distinct value available
            Return Nothing

        End If

        ' The instance reference could be a main marker or an other process marker
        ' The main marker might or might not have an instance and, of any case, the
        ' first marker must come from the main or an other marker with an instance

        ' Get the instance name based on the field identifier (if not, get the Main marker
        Dim instancename As String = MarkerListTools.GetMainMarkerName(markerConfig)

        ' Check if it is in fact from the main marker instance
        If Not MarkerListTools.IsMainMarkerField(identificador, instancename) Then

            instancename = MarkerListTools.GetMarkerName(identificador)

        End If

        ' Gets the value column name
        ' default is marker value
        Dim valueField As String = "MARKERVALUE"

        ' An "EXEC" field lists executors, so the ids are shown as user names below. CInt requires
        ' each key to be numeric.
        If identificador.EndsWith("EXEC") Then

            ' gets the executor Id
            valueField = "EXECUTORID"

        End If

        ' fix type for SSQL Command parameter
        Dim itemsType As String = GetListScope(markerConfig)

        ' Else, gets the items step's filter list from the DB
        Dim oCmd As New DataAccess.Controls.DACommand

        With oCmd
            .CommandText = "wpr_GetDistinctMarkerValues"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New DataAccess.Controls.DAParameter("@PROCESSIDS", String.Join(",", markerConfig.Processos), DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@MARKERNAME", instancename, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@VALUENAME", valueField, DataAccess.Controls.DATypes.dtObject))
            ' The same column is sent for value and text, so the text is the raw value unless it
            ' is replaced by a user name below.
            .Parameters.Add(New DataAccess.Controls.DAParameter("@TEXTNAME", valueField, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@SCOPE", itemsType, DataAccess.Controls.DATypes.dtObject))
        End With

        Dim dt As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", oCmd, "")

        If dt.Rows.Count > 0 Then

            ' Update the process id's list
            Dim procIds As New Generic.Dictionary(Of String, String)

            ' Update the filter based on process if the field is process
            For Each row As DataRow In dt.Rows

                If Not IsDBNull(row("FIELDVALUE")) Then

                    ' get key and value
                    ' the value might change if the field is a looup field with data in other tables
                    Dim key As String = CStr(row("FIELDVALUE"))
                    Dim value As String = key

                    ' Now get the lookup Value
                    If valueField = "EXECUTORID" Then

                        value = GetUserName(CInt(key))

                    End If

                    ' Add a new item if it does not exist
                    If Not procIds.ContainsKey(key) Then
                        procIds.Add(key, value)
                    End If

                End If

            Next

            Return procIds

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets distinct values for specific marker fixed values based on column values
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="identificador"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMarkerTableDistinctValues(ByVal markerConfig As Configuracao, identificador As String, ByVal mainMarkerName As String) As Dictionary(Of String, String)

        ' Try to get a legacy name from the DAO for the field
        Dim flegName As String = MarkerListTools.GetDBFieldName(identificador, mainMarkerName)

        ' Check if the legacy name is valid, otherwise skip
        If String.IsNullOrWhiteSpace(flegName) Then
            ' no filters for unsupported fields
            Return New Dictionary(Of String, String)
        End If

        ' Get field used for the text based on field name
        Dim fieldTextName As String = flegName

        ' Get fields used for the actual values
        Select Case identificador

            Case "ITEM:PROCESSO"

                flegName = "ProcessId"

            Case "ITEM:FINALIZADO"

                ' The finished options follow the list scope, so a list of active items never
                ' offers "finished".
                Select Case GetListScope(markerConfig)

                    Case "ACTIVE"

                        Return New Dictionary(Of String, String) From {
                            {"0", MngGlossary.GetText("notfinished")}}

                    Case "CLOSED"

                        Return New Dictionary(Of String, String) From {
                            {"1", MngGlossary.GetText("finished")}}

                    Case Else

                        Return New Dictionary(Of String, String) From {
                            {"0", MngGlossary.GetText("notfinished")},
                            {"1", MngGlossary.GetText("finished")}}

                End Select

            Case "ITEM:SUBPROCESSO"

                flegName = "SubProcessId"

            Case "ITEM:PROCESSOSLA"

                fieldTextName = "ProcessSLAName"

            Case "ITEM:INICIO", "ITEM:FINAL", "ITEM:PROCESSODEADLINE"

                ' Those are dates, no check required
                Return Nothing

        End Select

        ' param required
        Dim itemsType As String = GetListScope(markerConfig)

        ' Gets the items step's filter list from the DB
        Dim oCmd As New DataAccess.Controls.DACommand

        With oCmd
            .CommandText = "wpr_GetDistinctMarkerValues"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New DataAccess.Controls.DAParameter("@PROCESSIDS", String.Join(",", markerConfig.Processos), DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@MARKERNAME", MarkerListTools.GetMainMarker(markerConfig).MarkerName, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@VALUENAME", flegName.ToUpper, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@TEXTNAME", fieldTextName.ToUpper, DataAccess.Controls.DATypes.dtObject))
            .Parameters.Add(New DataAccess.Controls.DAParameter("@SCOPE", itemsType, DataAccess.Controls.DATypes.dtObject))
        End With

        Dim dt As DataTable = DataAccess.DAContext.ExecuteDataTable("WFWorkflow", oCmd, "")

        If dt.Rows.Count > 0 Then

            ' Update the process id's list
            Dim flist As New Generic.Dictionary(Of String, String)

            ' Update the filter based on process if the field is process
            For Each row As DataRow In dt.Rows

                If Not IsDBNull(row("FIELDVALUE")) Then

                    ' get key and value
                    ' the value might change if the field is a looup field with data in other tables
                    Dim key As String = CStr(row("FIELDVALUE"))
                    Dim value As String = key

                    ' Now get the lookup Value
                    If Not IsDBNull(row("FIELDTEXT")) AndAlso Not String.IsNullOrWhiteSpace(CStr(row("FIELDTEXT"))) Then

                        value = CStr(row("FIELDTEXT"))

                    End If

                    ' Owner values are shown by user name, replacing any text the procedure
                    ' returned. CInt requires a numeric key.
                    If flegName = "ItemOwner" Then

                        value = GetUserName(CInt(key))

                    End If

                    ' Add a new item if it does not exist
                    If Not flist.ContainsKey(key) Then

                        flist.Add(key, value)

                    End If

                End If

            Next

            Return flist

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets distinct values for specific marker fixed values based on column values
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <param name="identificador"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDataDistinctValues(ByVal markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)
        ' gets the list of distinct values to display options
        Dim dlist = Collection.GetDistinctListValues(markerConfig, identificador)

        ' Check if data is constant before creating the list
        If dlist?.Any Then
            Dim nlist = New Dictionary(Of String, String)
            'at the moment the like selector only looks for the first lookup value, this selects the first value
            ' that contains the search criteria
            For Each val As String In dlist
                If Not String.IsNullOrWhiteSpace(val) Then
                    ' A value holding "þ" carries several lookup values. Each part becomes a
                    ' "LIKE:" key so the filter matches rows that contain that part.
                    If val.Contains("þ") Then
                        Dim lvals = val.Split("þ"c)
                        For Each lval In lvals
                            If Not String.IsNullOrWhiteSpace(lval) Then
                                If Not nlist.ContainsKey(String.Format("LIKE:{0}", lval)) Then
                                    nlist.Add(String.Format("LIKE:{0}", lval), lval)
                                End If
                            End If
                        Next
                    Else
                        ' Plain values are added without a key check, so a repeated value in dlist
                        ' would make Dictionary.Add throw.
                        nlist.Add(val, val)
                    End If
                End If
            Next
            Return nlist
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the scope of items based on the configuration filtered fields classification
    ''' </summary>
    ''' <param name="markerConfig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListScope(markerConfig As Configuracao) As String

        ' fix type for SSQL Command parameter
        If MarkerListTools.HasActiveFilter(markerConfig, New List(Of FiltroListagem)) Then

            Return "ACTIVE"

        Else

            If MarkerListTools.HasFinishedFilter(markerConfig, New List(Of FiltroListagem)) Then

                Return "CLOSED"

            Else

                Return "ALL"

            End If

        End If

    End Function

#End Region

#Region "Support"

    ''' <summary>
    ''' Verify if any step field is found in marker config or filters lists
    ''' </summary>
    ''' <param name="markerConfig">The marker Config</param>
    ''' <param name="filtros">filters to be set for the listagem</param>
    ''' <returns>Returns wheather any step filter is set</returns>
    ''' <remarks>Used to identify if filter list item should be detailed by step or not</remarks>
    Public Function FilterByStep(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As Boolean

        ' Set steps filters in Config and this list for both needs to be fixed before filering
        If (From t In markerConfig.Filtros Where MarkerListTools.IsStepField(t.Identificador) Select t).Any Then
            Return True
        ElseIf (From t In filtros Where MarkerListTools.IsStepField(t.Identificador) Select t).Any Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Check if any step field is in grouping rule
    ''' </summary>
    ''' <param name="markerConfig">The marker Config</param>
    ''' <returns>True if any group by step field is set, otherwise return false</returns>
    ''' <remarks>Used to identify if filter list item should be detailed by step or not</remarks>
    Public Function GroupByStep(markerConfig As Configuracao) As Boolean

        ' Set steps filters in Config and this list for both needs to be fixed before filering
        If (From t In markerConfig.Campos
            Where Not t.Agrupamento = TipoAgrupamento.SEM_AGRUPAMENTO AndAlso MarkerListTools.IsStepField(t.Identificador) Select t).Any Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks if a list must be sorted by a step field
    ''' </summary>
    ''' <param name="markerConfig">The marker Config</param>
    ''' <returns>A boolean value representing the needs of sorting by steps</returns>
    ''' <remarks></remarks>
    Public Function SortByStep(markerConfig As Configuracao) As Boolean
        ' Returns if sorting field is a step field
        Return MarkerListTools.IsStepField(markerConfig.SortField)
    End Function

    ''' <summary>
    ''' Clone marker info object to avoid memory managment issues
    ''' </summary>
    ''' <typeparam name="T">The object type</typeparam>
    ''' <param name="objectInfo">The object to be cloned</param>
    ''' <returns></returns>
    ''' <remarks>Used to clone list info items</remarks>
    Public Function CloneObject(Of T)(objectInfo As T) As T
        ' serialize and deserialize object to create a duplicate instance
        Dim sobj As String = Library.Objects.ConvertObjectToString(objectInfo, System.Configuration.SettingsSerializeAs.Binary)
        ' The copy is made by a binary round trip, so T must be serializable in that form.
        Return CType(Library.Objects.GetObjectFromString(GetType(T), System.Configuration.SettingsSerializeAs.Binary, sobj), T)
    End Function

    ''' <summary>
    ''' Converts a date time offset to date time
    ''' </summary>
    ''' <param name="dtValue">Value to be converted</param>
    ''' <returns>A converted value</returns>
    ''' <remarks></remarks>
    Public Function GetDateTime(ByVal dtValue As DateTimeOffset?) As Date

        If dtValue.HasValue AndAlso dtValue.HasValue Then
            ' The offset is converted to the server's local time zone before its DateTime is
            ' taken.
            Return dtValue.Value.ToLocalTime().DateTime
        Else
            ' An empty input returns the default Date, 01/01/0001, not an empty value.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Fix filters in the configuration and creates a new list for steps filters
    ''' </summary>
    ''' <param name="markerConfig">The marker configuration</param>
    ''' <param name="filtros">THe filters</param>
    ''' <returns>A list of step filters</returns>
    ''' <remarks>This method changes the markerConfig.Filters by removing an unnecessary filter.</remarks>
    Public Function GetStepFilters(ByRef markerConfig As Configuracao, ByRef filtros As List(Of FiltroListagem)) As List(Of FiltroListagem)
        ' The matches are copied with ToArray before anything is removed. Removing from a List
        ' while a live LINQ query still enumerates it throws InvalidOperationException.
        Dim sfilst As New List(Of FiltroListagem)

        ' Clear step filters from the marker configuration
        Dim sFilters() As FiltroListagem = (From tfilt In markerConfig.Filtros Where MarkerListTools.IsStepField(tfilt.Identificador) Select tfilt).ToArray

        ' Remove from marker filter
        If sFilters?.Any Then

            For Each itfilt As FiltroListagem In sFilters
                markerConfig.Filtros.Remove(itfilt)
                sfilst.Add(itfilt)
            Next

        End If

        ' get filters set for steps from the parameters
        sFilters = (From tfilt In filtros Where MarkerListTools.IsStepField(tfilt.Identificador) Select tfilt).ToArray

        ' Remove from parameters
        If sFilters?.Any Then

            For Each itfilt As FiltroListagem In sFilters
                filtros.Remove(itfilt)
                sfilst.Add(itfilt)
            Next

        End If

        Return sfilst
    End Function

    ''' <summary>
    ''' Return a string informing if a step is finished or executing
    ''' </summary>
    ''' <param name="finished">true if step has finished</param>
    ''' <returns>The translated text for finished or executing state based on boolean value</returns>
    ''' <remarks>Return a text based on either char or text based on culture Id</remarks>
    Public Function GetStepFinishedText(finished As Boolean) As String
        Return If(finished, MngGlossary.GetText("finishedf"), MngGlossary.GetText("executing"))
    End Function

    ''' <summary>
    ''' Return a text representing the elapsed or executing time
    ''' </summary>
    ''' <param name="minutes">The elapsed time in minutes</param>
    ''' <returns>The text version for the value</returns>
    ''' <remarks></remarks>
    Public Function GetElapsedTimeText(ByVal minutes As Double) As String

        Dim timerange As String = "tmsecond"
        Dim timevalue As Integer = 0

        ' Examples: 0.5 gives 30 seconds; 45 gives 45 minutes; 150 gives CInt(2.5) = 2 hours; 3000
        ' gives 2 days. Negative values fall into the seconds branch.
        If minutes < 1 Then
            timevalue = CInt(minutes * 60)
        ElseIf minutes >= 1 AndAlso minutes < 60 Then
            timevalue = CInt(minutes)
            timerange = "tmminute"
        ElseIf minutes >= 60 AndAlso minutes < 1440 Then
            timevalue = CInt(minutes / 60)
            timerange = "tmhour"
        ElseIf minutes >= 1440 Then
            timevalue = CInt(minutes / 1440)
            timerange = "tmday"
        End If

        ' Only values above 1 use the plural text key, such as "tmhours"; 0 and 1 use the singular
        ' key.
        If timevalue > 1 Then
            Return String.Format(MngGlossary.GetText(String.Format("{0}s", timerange)), timevalue)
        Else
            Return String.Format(MngGlossary.GetText(timerange), timevalue)
        End If

    End Function

    ''' <summary>
    ''' Returns the Name of a SLA based on Id
    ''' </summary>
    ''' <param name="id">The SLA Id</param>
    ''' <returns>name or empty text</returns>
    ''' <remarks></remarks>
    Public Function GetSlaName(id As Integer) As String
        ' Gets the SLA information from DAO
        Dim osla = EtapaSla.List.FirstOrDefault(Function(x) x.Id = id)

        ' An unknown SLA id gives an empty string instead of Nothing.
        If osla Is Nothing Then
            Return String.Empty
        Else
            Return osla.Nome
        End If
    End Function

    ''' <summary>
    ''' Formats a date time based on a format or default culture
    ''' </summary>
    ''' <param name="dt">the value to be changed</param>
    ''' <param name="format">the original format</param>
    ''' <returns>A formated string</returns>
    ''' <remarks>If no format is given, try default</remarks>
    Public Function FormatDateTime(ByVal dt As DateTime?, Optional ByVal format As String = Nothing) As String
        ' With no format given, the culture from Library.Settings.CurrentCulture is used. An empty
        ' date returns Nothing in both cases.
        If String.IsNullOrWhiteSpace(format) Then
            Return If(dt.HasValue, dt.GetValueOrDefault().ToString(System.Globalization.CultureInfo.GetCultureInfo(Library.Settings.CurrentCulture)), Nothing)
        Else
            Return If(dt.HasValue, dt.GetValueOrDefault().ToString(format), Nothing)
        End If
    End Function

#End Region

End Module

End Namespace
