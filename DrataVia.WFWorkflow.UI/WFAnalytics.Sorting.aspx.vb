Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports DrataVia.WFWorkflow.Services.Analytics
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports Telerik.Web.UI
Imports DrataVia.WFWorkflow.Objects.Analytics.List
Imports DrataVia.WFWorkflow.Objects.Analytics

Partial Public Class WFAnalytics
    Inherits ModuleFactory

#Region "SLA sorting"

    Private Sub DoSLASort(inicialList As IEnumerable(Of Object), ByRef grid As RadGrid)
        Dim filteredList As List(Of Object) = Nothing

        If CurrentSortDetails IsNot Nothing AndAlso CurrentSortDetails.SortExpression IsNot Nothing AndAlso CurrentSortDetails.SLASort Then
            'where sorting was done
            Dim slaOrderList As List(Of KeyValuePair(Of Integer, Integer?)) = New List(Of KeyValuePair(Of Integer, Integer?))

            If inicialList.Any Then

                Dim index As Integer = 0
                For Each i As Object In inicialList
                    Dim slaName As String

                    'Search for a match in the SLA values collection
                    Dim sortexp As String = CurrentSortDetails.SortExpression.Replace("sevira_", "")
                    ' This is late-bound on Object, so each item must expose SLAValues with
                    ' Name and Percentage at run time. Only the first matching SLA of an item
                    ' is used.
                    For Each val As Object In i.SLAValues
                        slaName = val.Name.Replace(" ", "")
                        If sortexp.ToLower.Equals(slaName.ToLower) Then
                            slaOrderList.Add(New KeyValuePair(Of Integer, Integer?)(index, CInt(val.Percentage)))
                            Exit For
                        End If
                    Next

                    index += 1
                Next

            End If


            'if no SLAs were configured for this process, then sort puts it on the beginning or the end of the list (according with the sort direction,
            'respectively for ascending and descending) and still goes by the other criterias

            Dim idx As Integer = 0
            ' Items with no matching SLA get a Nothing value. OrderBy places Nothing before
            ' every number, so these items come first ascending and last descending. OrderBy
            ' is stable, so equal values keep their incoming order.
            If slaOrderList.Count < inicialList.Count Then
                For Each i In inicialList
                    If Not slaOrderList.Exists(Function(p) p.Key.Equals(idx)) Then slaOrderList.Add(New KeyValuePair(Of Integer, Integer?)(idx, Nothing))
                    idx += 1
                Next
            End If


            Select Case CurrentSortDetails.Direction
                Case SortDetails.SortDirection.Ascending
                    'sort item by the SLA criteria by the expression
                    slaOrderList = slaOrderList.OrderBy(Function(item) item.Value).ToList()

                    filteredList = New List(Of Object)
                    For Each o In slaOrderList
                        ' Keys are source positions, so the result holds every input item
                        ' exactly once.
                        filteredList.Add(inicialList.ElementAtOrDefault(o.Key))
                    Next

                Case SortDetails.SortDirection.Descending
                    'sort item by the SLA criteria by the expression
                    slaOrderList = slaOrderList.OrderByDescending(Function(item) item.Value).ToList()

                    filteredList = New List(Of Object)
                    For Each o In slaOrderList
                        filteredList.Add(inicialList.ElementAtOrDefault(o.Key))
                    Next

            End Select

        End If

        'bind latest sorted list to the grid
        If filteredList IsNot Nothing AndAlso filteredList.Any Then
            grid.DataSource = filteredList
        Else
            grid.DataSource = inicialList
        End If
    End Sub

    Private Sub DoLastLevelSLASort(inicialList As IEnumerable(Of Object), ByRef grid As RadGrid)
        Dim filteredList As List(Of Object) = Nothing

        If CurrentSortDetails IsNot Nothing AndAlso CurrentSortDetails.SortExpression IsNot Nothing AndAlso CurrentSortDetails.SLASort Then
            'where sorting was done
            Dim slaOrderList As List(Of LastLevelSLAOrder) = New List(Of LastLevelSLAOrder)

            If inicialList.Any Then

                Dim index As Integer = 0
                ' The cast requires the sequence to really be IEnumerable(Of ReqDetailItem),
                ' or it throws InvalidCastException.
                For Each i As ReqDetailItem In DirectCast(inicialList, IEnumerable(Of ReqDetailItem))

                    Dim time As Double
                    Dim sortexp As String = CurrentSortDetails.SortExpression.Replace("sevira_", "")
                    Select Case sortexp
                        Case "PROCESSSLANAME"
                            ' A TimeSpan compared with Nothing is compared with TimeSpan.Zero.
                            ' Overdue items keep positive seconds and items still in time get
                            ' negative seconds, so a larger value is more urgent; 2 h overdue
                            ' gives 7200, and 30 min left gives -1800.
                            If i.ItemDelayedTime <> Nothing Then
                                time = i.ItemDelayedTime.TotalSeconds
                            Else
                                If i.ItemTimeToDueDate.TotalSeconds > 0 Then
                                    time = i.ItemTimeToDueDate.TotalSeconds * -1
                                Else
                                    time = i.ItemTimeToDueDate.TotalSeconds
                                End If
                            End If

                        Case "STEPSLANAME"
                            If i.StepDelayedTime <> Nothing Then
                                time = i.StepDelayedTime.TotalSeconds
                            Else
                                If i.StepTimeToDueDate.TotalSeconds > 0 Then
                                    time = i.StepTimeToDueDate.TotalSeconds * -1
                                Else
                                    time = i.StepTimeToDueDate.TotalSeconds
                                End If
                            End If
                    End Select

                    ' The primary key is always the process SLA name, for both sort
                    ' expressions.
                    slaOrderList.Add(New LastLevelSLAOrder(index, i.ProcessSLAName, time))
                    index += 1
                Next


                'if no SLAs were configured for this process, then sort puts it on the beginning or the end of the list (according with the sort direction,
                'respectively for ascending and descending) and still goes by the other criterias

                Select Case CurrentSortDetails.Direction
                    Case SortDetails.SortDirection.Ascending
                        'sort item by the SLA criteria by the expression
                        slaOrderList = slaOrderList.OrderBy(Function(item) item.SLAName).ThenByDescending(Function(item) item.Time).ToList()

                        filteredList = New List(Of Object)
                        For Each o In slaOrderList
                            filteredList.Add(inicialList.ElementAtOrDefault(o.Index))
                        Next


                    Case SortDetails.SortDirection.Descending
                        'sort item by the SLA criteria by the expression
                        slaOrderList = slaOrderList.OrderByDescending(Function(item) item.SLAName).ThenBy(Function(item) item.Time).ToList()

                        filteredList = New List(Of Object)
                        For Each o In slaOrderList
                            filteredList.Add(inicialList.ElementAtOrDefault(o.Index))
                        Next

                End Select

            End If

        End If

        'bind latest sorted list to the grid
        If filteredList IsNot Nothing AndAlso filteredList.Any Then
            grid.DataSource = filteredList
        Else
            grid.DataSource = inicialList
        End If

    End Sub

#End Region

#Region "Parent Child sorting"

    Private Function FindItems(searchId As Integer) As IEnumerable(Of ReqDetailItem)

        Dim Params As New FindParams() With {
            .ItemWorkflowId = searchId,
            .Name = Nothing,
            .IncludeActive = chkstarted.Checked,
            .IncludeClosed = chkfinished.Checked,
            .OrderbyPropertyName = Nothing,
            .OrderbyAscending = True
        }

        Return ListAnalytics.FindItems(Params.ItemWorkflowId, Params.Name, Params.IncludeActive, Params.IncludeClosed, Params.OrderbyPropertyName, Params.OrderbyAscending, 0, 0, 0)

    End Function

    Private Function GroupbyParents(fullList As IEnumerable(Of Item)) As IEnumerable(Of Item)
        Dim workflowIds = From i In fullList
                          Select i.ItemWorkflowId
                          Distinct
        ' A parent is an item whose origin is not a workflow in this list, or that is its own
        ' origin.
        Dim parents = From i In fullList
                      Where Not workflowIds.Contains(i.ItemOrigem) OrElse i.ItemOrigem = i.ItemWorkflowId
                      Select i
        If CurrentParentSelected > 0 Then
            Dim cvtList As List(Of Item) = parents.ToList()

            ' Children of the selected parent have an origin inside the list and different
            ' from their own id, so they are never in parents and are not duplicated.
            Dim subitems = From i In fullList
                           Where i.ItemOrigem <> i.ItemWorkflowId AndAlso i.ItemOrigem = CurrentParentSelected
                           Select i

            For index As Integer = 0 To cvtList.Count - 1
                Dim item As Item = cvtList(index)
                ' The match is on ItemWorkflowId. Exit For stops the loop right after the inserts,
                ' so the list growing during the loop does no harm.
                If item.ItemWorkflowId = CurrentParentSelected Then
                    For Each child In subitems
                        ' Each child is inserted at the same index + 1, so children end up in
                        ' reverse order of subitems; children A, B, C give parent, C, B, A.
                        cvtList.Insert(index + 1, child)
                    Next
                    Exit For
                End If
            Next
            parents = cvtList
        End If
        Return parents
    End Function

#End Region

End Class
