' A button click walks the analytics listing calls in three chains. The first goes from processes
' to the last process's steps and then to the last step's requests. The second goes from roles to
' the last role's users and then to that role and user's requests, and the third from all users to
' the last user's requests. Each chain stops at the first result that is Nothing or empty, so
' every later call gets an id taken from an existing item.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Analytics
Imports DrataVia.AccessManagement.AdvancedManagement

Partial Public Class TestPage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here
    End Sub

    Private Sub test_Click(sender As Object, e As EventArgs) Handles test.Click


        ' *****  List Processes *************
        Dim processes As IEnumerable(Of Objects.Analytics.List.ProcessItem) = ListAnalytics.ListProcesses(
            Nothing, Nothing, Nothing, Nothing, Nothing, True, True, Nothing, True, 0)

        ' *****  List Steps with given processId *************
        If processes IsNot Nothing AndAlso processes.Any() Then
            ' The chosen item is the last one returned, so which process is used depends on the
            ' order ListProcesses gives.
            Dim steps As IEnumerable(Of Objects.Analytics.List.StepItem) =
                    ListAnalytics.ListSteps(processes.Last.ProcessId, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0)

            ' *****  List requests with given step *************
            If steps IsNot Nothing AndAlso steps.Any() Then
                ' Runs only when the chosen process has at least one step.
                Dim requests = ListAnalytics.ListRequestsbyStep(steps.Last.StepId, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0, 0, 0)
            End If
        End If

        ' *****  List roles  *************
        Dim roles As IEnumerable(Of Objects.Analytics.List.RoleItem) = ListAnalytics.ListRoles(Nothing, Nothing, Nothing, Nothing, Nothing, True, True, Nothing, True, 0)

        ' *****  List requests with given role and user *************
        If roles IsNot Nothing AndAlso roles.Any() Then
            ' The role is kept because its id feeds both the user listing and the request listing.
            Dim role = roles.Last
            Dim users As IEnumerable(Of Objects.Analytics.List.UserItem) =
                    ListAnalytics.ListRoleUsers(role.RoleId, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0)

            If users IsNot Nothing AndAlso users.Any() Then
                Dim user = users.Last
                ' Both the role id and the user id come from the same chain.
                Dim requests As IEnumerable(Of Objects.Analytics.List.ReqDetailItem) =
                        ListAnalytics.ListRequestsbyRoleUsers(role.RoleId, user.UserId,
                                                              Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0, 0, 0)
            End If
        End If

        ' *****  List users  *************
        Dim allUsers As IEnumerable(Of Objects.Analytics.List.UserItem) = ListAnalytics.ListUsers(Nothing, Nothing, Nothing, Nothing, Nothing, True, True, Nothing, True, 0)
        ' This chain does not depend on the earlier two and runs even when no processes or roles
        ' were found.
        If allUsers IsNot Nothing AndAlso allUsers.Any() Then
            ' *****  List requests with given user  *************
            Dim requests As IEnumerable(Of Objects.Analytics.List.ReqDetailItem) =
                    ListAnalytics.ListRequestsbyUser(allUsers.Last.UserId, Nothing, Nothing, Nothing, Nothing, Nothing, True, False, Nothing, True, 0, 0, 0)
        End If

    End Sub

End Class
