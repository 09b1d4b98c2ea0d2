' Generates random sample analytics data for processes, steps, roles, users and requests, with no
' data source behind it. Every list method builds fresh objects on each call from the one shared
' Random, so two calls with the same arguments return different results. The item builders attach
' owner and user lists from GetUsers and SLA breakdowns from GetSLA. ListRequests is the common
' request generator behind the three request-listing entry points, and it picks per-row SLA
' results through GetSlaValue, which draws one entry from a fresh GetSLA breakdown.
Imports DrataVia.Objects.ModuleInfo
Imports DrataVia.WFWorkflow.Objects.Analytics.List

Namespace Analytics

    Public Class ListAnalyticsMock

        ''' <summary>
        ''' One Random instance is shared by every method, so all generated values come from one
        ''' sequence instead of a new one per call.
        ''' </summary>
        Shared rnd As New Random()

        ''' <summary>
        ''' Returns between 5 and 19 process items, since the upper bound of Random.Next is
        ''' exclusive. They are numbered 1 to cnt, each with random active and closed counts, its
        ''' own owner list and its own SLA breakdown.
        ''' </summary>
        Public Shared Function ListProcesses(ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal currentUserId As Integer) As IEnumerable(Of ProcessItem)

            Dim items As New List(Of ProcessItem)

            Dim cnt As Integer = rnd.Next(5, 20)

            For n As Integer = 1 To cnt

                ' ActiveItemsCount falls in 10–199 and ClosedItemsCount in 25–249. ProcessId
                ' equals the loop index, so ids are unique only within one call.
                Dim newItem As New ProcessItem With {.ActiveItemsCount = rnd.Next(10, 200) _
                                                     , .ClosedItemsCount = rnd.Next(25, 250) _
                                                     , .ProcessId = n _
                                                     , .ProcessName = String.Format("Processo Exemplo {0}", n) _
                                                     , .ProcessOwners = ListAnalyticsMock.GetUsers _
                                                     , .SLAValues = ListAnalyticsMock.GetSLA
                                                    }

                items.Add(newItem)

            Next

            Return items

        End Function

        ''' <summary>
        ''' Returns between 10 and 29 step items. Each is tagged with the given processId and
        ''' numbered from 1, and owners and assigned users are drawn separately, so the two lists
        ''' can differ.
        ''' </summary>
        Public Shared Function ListSteps(ByVal processId As Integer, ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal currentUserId As Integer) As IEnumerable(Of StepItem)

            Dim items As New List(Of StepItem)

            Dim cnt As Integer = rnd.Next(10, 30)

            For n As Integer = 1 To cnt
                Dim newItem As New StepItem With {.ProcessId = processId, .ItemsCount = rnd.Next(10, 200) _
                                                     , .ExecutionCount = rnd.Next(20, 300) _
                                                     , .StepId = n _
                                                     , .StepName = String.Format("Teste Etapa {0}", n) _
                                                     , .StepOwners = ListAnalyticsMock.GetUsers _
                                                     , .StepAssignedUsers = ListAnalyticsMock.GetUsers _
                                                     , .SLAValues = ListAnalyticsMock.GetSLA
                                                    }

                items.Add(newItem)

            Next

            Return items

        End Function

        ''' <summary>
        ''' Passes stepId through to ListRequests, so every generated row carries that step id
        ''' unless stepId is 0, in which case each row gets a random step.
        ''' </summary>
        Public Shared Function ListRequestsbyStep(ByVal stepId As Integer, ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal maximumRows As Integer, ByVal startRowIndex As Integer,
                    ByVal currentUserId As Integer) As IEnumerable(Of ReqDetailItem)

            Return ListRequests(stepId, maximumRows, startRowIndex)

        End Function

        ''' <summary>
        ''' Returns between 10 and 39 role items numbered from 1, each with attached and unattached
        ''' counts in 20–299, a random user list and an SLA breakdown.
        ''' </summary>
        Public Shared Function ListRoles(ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal currentUserId As Integer) As IEnumerable(Of RoleItem)

            Dim items As New List(Of RoleItem)

            Dim cnt As Integer = rnd.Next(10, 40)

            For n As Integer = 1 To cnt
                Dim newItem As New RoleItem With {.AttachedItemCount = rnd.Next(20, 300) _
                                                     , .UnattachedItemCount = rnd.Next(20, 300) _
                                                     , .RoleId = n _
                                                     , .RoleName = String.Format("Grupo {0}", n) _
                                                     , .Users = ListAnalyticsMock.GetUsers _
                                                     , .SLAValues = ListAnalyticsMock.GetSLA
                                                    }

                items.Add(newItem)

            Next

            Return items

        End Function

        ''' <summary>
        ''' Builds between 10 and 39 user rows numbered from 1, with the same count ranges as
        ''' ListRoles. User ids restart at 1 on every call and do not match the users returned by
        ''' GetUsers.
        ''' </summary>
        Public Shared Function ListRoleUsers(ByVal roleId As Integer, ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal currentUserId As Integer) As IEnumerable(Of UserItem)

            Dim items As New List(Of UserItem)

            Dim cnt As Integer = rnd.Next(10, 40)

            For n As Integer = 1 To cnt
                Dim newItem As New UserItem With {.UserId = n _
                                                  , .UserName = String.Format("Usuário {0}", n) _
                                                  , .AttachedItemCount = rnd.Next(20, 300) _
                                                  , .UnattachedItemCount = rnd.Next(20, 300) _
                                                  , .SLAValues = ListAnalyticsMock.GetSLA
                                                    }

                items.Add(newItem)

            Next

            Return items

        End Function

        ''' <summary>
        ''' Calls ListRequests with a step id of 0, so each row gets its own random step between 2
        ''' and 4.
        ''' </summary>
        Public Shared Function ListRequestsbyRoleUsers(ByVal roleId As Integer, ByVal userId As Integer,
                    ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal maximumRows As Integer, ByVal startRowIndex As Integer,
                    ByVal currentUserId As Integer) As IEnumerable(Of ReqDetailItem)

            Return ListRequests(0, maximumRows, startRowIndex)

        End Function

        ''' <summary>
        ''' Generates user rows in the same way as ListRoleUsers: between 10 and 39 users, counts in
        ''' 20–299 and an SLA breakdown for each.
        ''' </summary>
        Public Shared Function ListUsers(ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal currentUserId As Integer) As IEnumerable(Of UserItem)

            Dim items As New List(Of UserItem)

            Dim cnt As Integer = rnd.Next(10, 40)

            For n As Integer = 1 To cnt
                Dim newItem As New UserItem With {.UserId = n _
                                                     , .UserName = String.Format("Usuário {0}", n) _
                                                     , .AttachedItemCount = rnd.Next(20, 300) _
                                                     , .UnattachedItemCount = rnd.Next(20, 300) _
                                                     , .SLAValues = ListAnalyticsMock.GetSLA
                                                    }

                items.Add(newItem)

            Next

            Return items

        End Function

        ''' <summary>
        ''' Like ListRequestsbyRoleUsers, this passes a step id of 0, so steps are random per row
        ''' and only the paging arguments shape the result.
        ''' </summary>
        Public Shared Function ListRequestsbyUser(ByVal userId As Integer,
                    ByVal name As String,
                    ByVal execDateStart As Date, ByVal execdateEnd As Date,
                    ByVal closeDateStart As Date, ByVal closeDateEnd As Date,
                    ByVal includeActive As Boolean, ByVal includeClosed As Boolean,
                    ByVal orderbyPropertyName As String, ByVal orderbyAscending As Boolean,
                    ByVal maximumRows As Integer, ByVal startRowIndex As Integer,
                    ByVal currentUserId As Integer) As IEnumerable(Of ReqDetailItem)

            Return ListRequests(0, maximumRows, startRowIndex)

        End Function

        ''' <summary>
        ''' Produces exactly maximumRows request rows, numbered from startRowIndex. For example,
        ''' startRowIndex 11 and maximumRows 10 yield rows 11 to 20. A negative maximumRows makes
        ''' the loop run zero times and returns an empty list.
        ''' </summary>
        Public Shared Function ListRequests(ByVal setstepid As Integer,
                ByVal maximumRows As Integer, ByVal startRowIndex As Integer) As IEnumerable(Of ReqDetailItem)

            Dim items As New List(Of ReqDetailItem)

            ' A maximumRows of 0 means no paging was asked for. The start is reset to 1 and a
            ' random row count from 20 to 199 is used instead.
            If maximumRows = 0 Then
                startRowIndex = 1
                maximumRows = rnd.Next(20, 200)
            End If
            ' Numbering starts at 1 instead of 0, so row names and ids begin with 1 even when a
            ' zero-based start index is passed.
            If startRowIndex = 0 Then startRowIndex = 1

            For n As Integer = startRowIndex To startRowIndex + maximumRows - 1

                ' The step id is resolved inside the loop so that, when setstepid is 0, each row
                ' draws its own step from 2 to 4.
                Dim stepid As Integer = setstepid
                If stepid = 0 Then stepid = rnd.Next(2, 5)

                ' ElapsedTime is 30 to 299,999 seconds. StepItemId is n plus the step id, so with
                ' row 5 on step 3 it is 8. StepSLADueDate is the current time plus n minutes.
                ' ItemOwner takes First from GetUsers, which never throws because GetUsers always
                ' adds at least one user.
                Dim newItem As New ReqDetailItem With {.ElapsedTime = New TimeSpan(0, 0, rnd.Next(30, 300000)) _
                                                      , .ItemName = String.Format("Solicitação {0}", n) _
                                                      , .IsActive = ListAnalyticsMock.GetActive _
                                                      , .ItemOwner = ListAnalyticsMock.GetUsers.First _
                                                      , .ItemWorkflowId = n _
                                                      , .ProcessId = 1 _
                                                      , .ProcessName = "Processo teste 1" _
                                                      , .StepId = stepid _
                                                      , .StepItemId = n + stepid _
                                                      , .StepAssignedUsers = ListAnalyticsMock.GetUsers _
                                                      , .StepName = String.Format("Etapa {0}", stepid) _
                                                      , .StepSLADueDate = Now.AddMinutes(n) _
                                                      }
                ' Closed requests keep only the first assigned user, while active ones keep the
                ' whole list from GetUsers.
                If Not newItem.IsActive Then
                    Dim users As New List(Of DrataVia.Objects.User)
                    users.Add(newItem.StepAssignedUsers.First)
                    newItem.StepAssignedUsers = users
                End If
                ' GetSlaValue is called twice, so the step SLA and the process SLA are drawn
                ' independently and can differ on the same row.
                Dim sla As SLAResult = ListAnalyticsMock.GetSlaValue
                newItem.StepSLAColor = sla.Color
                newItem.StepSLAName = sla.Name
                newItem.StepSLAValue = sla.Value
                sla = ListAnalyticsMock.GetSlaValue
                newItem.ProcessSLAColor = sla.Color
                newItem.ProcessSLAName = sla.Name
                newItem.ProcessSLAValue = sla.Value


                items.Add(newItem)
            Next

            Return items

        End Function

        ''' <summary>
        ''' Random.Next(1, 10) yields 1 to 9, and only 6 to 9 pass the test, so about 4 in 9 results
        ''' are True.
        ''' </summary>
        Public Shared Function GetActive() As Boolean

            Return (rnd.Next(1, 10) > 5)

        End Function

        ''' <summary>
        ''' Returns one to three users, picked by a single draw from 100 to 499.
        ''' </summary>
        Public Shared Function GetUsers() As IEnumerable(Of DrataVia.Objects.User)

            Dim items As New List(Of DrataVia.Objects.User)

            Dim rndUser As Integer = rnd.Next(100, 500)

            ' The first user is always one of ids 1–3. Values 100–149 and 451–499 give id 1,
            ' values 150–199 and 351–450 give id 2, and values 200–350 give id 3.
            If rndUser < 150 Or rndUser > 450 Then
                items.Add(New DrataVia.Objects.User With {
                    .FullName = "Carla Mendes",
                    .Id = 1,
                    .Email = "usuario1@usuario.example"
                })
            ElseIf rndUser < 200 Or rndUser > 350 Then
                items.Add(New DrataVia.Objects.User With {
                    .FullName = "Bruno Tavares",
                    .Id = 2,
                    .Email = "usuario2@usuario.example"
                })
            Else
                items.Add(New DrataVia.Objects.User With {
                    .FullName = "Diana Lopes",
                    .Id = 3,
                    .Email = "usuario3@usuario.example"
                })
            End If
            ' These checks are independent of the branch above. For example, 420 gives ids 2, 4
            ' and 5, 320 gives ids 3 and 4, and 250 gives only id 3.
            If rndUser > 300 Then
                items.Add(New DrataVia.Objects.User With {
                    .FullName = "Eduardo Reis",
                    .Id = 4,
                    .Email = "usuario4@usuario.example"
                })
            End If
            If rndUser > 400 Then
                items.Add(New DrataVia.Objects.User With {
                    .FullName = "Fernanda Costa",
                    .Id = 5,
                    .Email = "usuario5@usuario.example"
                })
            End If
            Return items

        End Function

        ''' <summary>
        ''' Splits a random total of 150 to 299 into three SLA buckets. Their counts always add up
        ''' to that total, and each Percentage is its count divided by the total, as a fraction
        ''' rather than a percentage.
        ''' </summary>
        Public Shared Function GetSLA() As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

            Dim items As New List(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult)

            ' The total is kept separate from the first two bucket counts so the third bucket can
            ' take the remainder.
            Dim count As Integer = rnd.Next(150, 300)

            Dim slaItem = New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {
                .Color = "ff0000",
                .Name = "Atrasado",
                .Count = rnd.Next(0, 70)
            }
            ' The operator / is floating-point division in VB, so with a total of 200 and a count
            ' of 40 the result is 0.2, not 0.
            slaItem.Percentage = slaItem.Count / count
            slaItem.Value = 3

            Dim sum = slaItem.Count
            items.Add(slaItem)

            slaItem = New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {
                .Color = "ffb800",
                .Name = "Expirando",
                .Count = rnd.Next(0, 50)
            }
            slaItem.Percentage = slaItem.Count / count
            slaItem.Value = 3

            sum = sum + slaItem.Count
            items.Add(slaItem)

            ' The last bucket takes count − sum. Since the first two counts are at most 69 and 49,
            ' the remainder is at least 150 − 118 = 32 and is never negative. For example, a total
            ' of 200 split 40 and 10 leaves 150, giving fractions of 0.2, 0.05 and 0.75.
            slaItem = New DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult With {
                .Color = "049d01",
                .Name = "No Prazo",
                .Count = count - sum
            }
            slaItem.Percentage = slaItem.Count / count
            slaItem.Value = 3

            items.Add(slaItem)

            Return items

        End Function

        ''' <summary>
        ''' Builds a new GetSLA breakdown on each call and returns one of its three buckets. Next(1,
        ''' 9) yields 1 to 8: values 1–3 pick the first bucket, 4–6 the second and 7–8 the third, so
        ''' the odds are 3/8, 3/8 and 2/8. ElementAtOrDefault always finds an element here because
        ''' GetSLA always returns three items.
        ''' </summary>
        Public Shared Function GetSlaValue() As DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult
            Dim newValue As DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult
            Dim sLALIst As IEnumerable(Of DrataVia.WFWorkflow.Objects.Analytics.List.SLAResult) = ListAnalyticsMock.GetSLA()
            Dim rndSLA As Integer = rnd.Next(1, 9)
            If rndSLA < 4 Then
                newValue = sLALIst.ElementAtOrDefault(0)
            ElseIf rndSLA < 7 Then
                newValue = sLALIst.ElementAtOrDefault(1)
            Else
                newValue = sLALIst.ElementAtOrDefault(2)
            End If
            Return newValue
        End Function

    End Class

End Namespace
