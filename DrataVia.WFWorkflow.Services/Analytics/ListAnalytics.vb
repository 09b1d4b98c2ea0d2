' Exposes the workflow analytics lists by passing each shared function's arguments, unchanged and
' in the same order, to the function of the same name in Domain.Analytics.ListAnalytics. The
' parameters form a drill-down: ListSteps takes a processId and ListRequestsbyStep a stepId;
' ListRoleUsers takes a roleId and ListRequestsbyRoleUsers a roleId and userId; ListRequestsbyUser
' takes a userId; FindItems takes an itemWorkflowId. The class has no fields, so nothing carries
' over between calls. Filtering, ordering and paging rules belong to the domain functions that
' receive the arguments.
Imports DrataVia.WFWorkflow.Objects.Analytics.List

Namespace Analytics

    ''' <summary>
    ''' Static service facade over the analytics lists: processes, steps, roles, users and the
    ''' requests under each.
    ''' </summary>
    Public Class ListAnalytics

        ''' <summary>
        ''' Filters processes by creation and close date ranges. Each Date? bound, Nothing included,
        ''' is passed on as given, and currentUserId goes along with the filters.
        ''' </summary>
        Public Shared Function ListProcesses(name As String, createDateStart As Date?, createDateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of ProcessItem)
            Return Domain.Analytics.ListAnalytics.ListProcesses(name, createDateStart, createDateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, currentUserId)
        End Function

        ''' <summary>
        ''' Same filter set as ListProcesses, except that processId comes first and the first date
        ''' range is named for execution rather than creation.
        ''' </summary>
        Public Shared Function ListSteps(processId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of StepItem)
            Return Domain.Analytics.ListAnalytics.ListSteps(processId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, currentUserId)
        End Function

        ''' <summary>
        ''' Adds maximumRows and startRowIndex after the ordering arguments. The function takes four
        ''' Integer parameters (stepId, maximumRows, startRowIndex, currentUserId), so a positional
        ''' swap still compiles; keep the order when editing calls.
        ''' </summary>
        Public Shared Function ListRequestsbyStep(stepId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of ReqDetailItem)
            Return Domain.Analytics.ListAnalytics.ListRequestsbyStep(stepId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)
        End Function

        ''' <summary>
        ''' Role list with the same execution and close ranges as ListSteps but no parent id.
        ''' </summary>
        Public Shared Function ListRoles(name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of RoleItem)
            Return Domain.Analytics.ListAnalytics.ListRoles(name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, currentUserId)
        End Function

        ''' <summary>
        ''' roleId comes first and selects the role whose users are listed. The result is the same
        ''' UserItem type that ListUsers returns.
        ''' </summary>
        Public Shared Function ListRoleUsers(roleId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of UserItem)
            Return Domain.Analytics.ListAnalytics.ListRoleUsers(roleId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, currentUserId)
        End Function

        ''' <summary>
        ''' Takes two leading ids, roleId then userId, plus the trailing paging pair. That makes
        ''' five Integer parameters, so mixing up their positions type-checks silently.
        ''' </summary>
        Public Shared Function ListRequestsbyRoleUsers(roleId As Integer, userId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of ReqDetailItem)
            Return Domain.Analytics.ListAnalytics.ListRequestsbyRoleUsers(roleId, userId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)
        End Function

        ''' <summary>
        ''' Lists users with no role filter; the arguments match ListRoles.
        ''' </summary>
        Public Shared Function ListUsers(name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, currentUserId As Integer) As IEnumerable(Of UserItem)
            Return Domain.Analytics.ListAnalytics.ListUsers(name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, currentUserId)
        End Function

        ''' <summary>
        ''' Requests of one user, paged like ListRequestsbyStep, with userId in the leading
        ''' position.
        ''' </summary>
        Public Shared Function ListRequestsbyUser(userId As Integer, name As String, execDateStart As Date?, execdateEnd As Date?, closeDateStart As Date?, closeDateEnd As Date?, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of ReqDetailItem)
            Return Domain.Analytics.ListAnalytics.ListRequestsbyUser(userId, name, execDateStart, execdateEnd, closeDateStart, closeDateEnd, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)
        End Function

        ''' <summary>
        ''' The only function here without date ranges: it narrows by itemWorkflowId and name, plus
        ''' the active and closed switches, ordering and paging.
        ''' </summary>
        Public Shared Function FindItems(itemWorkflowId As Integer, name As String, includeActive As Boolean, includeClosed As Boolean, orderbyPropertyName As String, orderbyAscending As Boolean, maximumRows As Integer, startRowIndex As Integer, currentUserId As Integer) As IEnumerable(Of ReqDetailItem)
            Return Domain.Analytics.ListAnalytics.FindItems(itemWorkflowId, name, includeActive, includeClosed, orderbyPropertyName, orderbyAscending, maximumRows, startRowIndex, currentUserId)
        End Function

    End Class

End Namespace
