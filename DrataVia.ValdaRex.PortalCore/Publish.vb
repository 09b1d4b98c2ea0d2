' Publishes pages and runs the staged approval that can come before publishing. VerifyPublishMode
' uses the area's approval groups to decide whether a page publishes directly or goes through
' approval. Publishing happens in steps on the published content: StartPublish marks it for
' deletion, RollbackPublish removes the marks, and EndPublish deletes the marked items, stamps the
' page and clears caches. Approval keeps one stored flow per page. StartApproval creates it,
' UpdateApproval records approvers and moves through the groups in list order via GetNextRole, and
' EndApproval logs the approvers and deletes the flow.
Imports System.Web
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports Settings = DrataVia.ValdaRex.Management.Settings

Public Class Publish

    ''' <summary>
    ''' AuditAndPublish has the same value as Bypass, so only two distinct modes exist.
    ''' </summary>
    Public Enum PublishMode As Byte
        Bypass = 0
        Flow = 1
        AuditAndPublish = Bypass
    End Enum
    ''' <summary>
    ''' Approve has the same value as Ended, so a finished flow reads as approved.
    ''' </summary>
    Public Enum ApprovalStatus As Byte
        Pending = 0
        Ended = 1
        Approve = Ended
    End Enum


    ''' <summary>
    ''' A page publishes directly only when the area has no groups, or has exactly one group that
    ''' needs a single approver and the current user belongs to it. Two or more groups always
    ''' require approval.
    ''' </summary>
    Public Shared Function VerifyPublishMode(ByVal Pageid As Integer) As PublishMode

        Dim lst As ArrayList = Approval.Group.List(Management.PortalPage.GetInfo(Pageid).Area.Id)
        If lst.Count = 0 Then
            Return PublishMode.Bypass
        ElseIf lst.Count = 1 Then
            Dim onlyGroup As ApprovalGroup = CType(lst(0), ApprovalGroup)
            If onlyGroup.Quantity = 1 AndAlso Security.User.IsInRoles(onlyGroup.GroupId) Then
                Return PublishMode.Bypass
            Else
                Return PublishMode.Flow
            End If
        Else
            Return PublishMode.Flow
        End If

    End Function

    ''' <summary>
    ''' One of RollbackPublish or EndPublish must follow, or the content stays marked.
    ''' </summary>
    Public Shared Sub StartPublish(ByVal PageId As Integer)
        Management.Content.Published.MarkDeleteAll(PageId)
    End Sub

    Public Shared Sub RollbackPublish(ByVal PageId As Integer)
        Management.Content.Published.UnMarkDeleteAll(PageId)
    End Sub

    Public Shared Sub EndPublish(ByVal PageId As Integer)

        Management.Content.Published.DeleteAllMarked(PageId)

        Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)

        pageInfo.Published = True
        pageInfo.Status = Constants.PageStatus.Published
        pageInfo.LastPublish = Now()

        Dim request As HttpRequest = HttpContext.Current.Request

        ' A non-empty PUBLISHLOGIN value in the request names the publisher; otherwise the current
        ' user is recorded.
        If Not String.IsNullOrEmpty(request("PUBLISHLOGIN")) Then
            pageInfo.LastPublisher = request("PUBLISHLOGIN")
        Else
            pageInfo.LastPublisher = Settings.CurrentUser.ToString()
        End If

        Dim updated As Boolean = False
        Management.PortalPage.Update(pageInfo, updated)
        Management.Content.Config.RemoveDeleted(PageId)

        If Management.PortalPage.IsHeaderFooter(pageInfo) Then
            ' Header and footer pages are cached under HEADER_ plus their alias with the WFHF_
            ' prefix removed.
            Library.CacheManagement.RemoveFromCache("HEADER_" + pageInfo.Alias.Replace("WFHF_", ""))
        End If

        If (Settings.AppSettings.EnablePageExport) Then
            ExportPage.Export(pageInfo)
        End If

        ' Remove fro cache
        Dim cacheKey As String = "LastPublish." & pageInfo.Area.Id
        ' Both this area's entry and the global entry under area 0 are dropped.
        Library.CacheManagement.RemoveFromCache(cacheKey)

        cacheKey = "LastPublish.0"
        ' GLOBAL
        Library.CacheManagement.RemoveFromCache(cacheKey)

        PagePublishListenerBase.OnAfterPagePublishSuccess(PageId)
    End Sub


    ''' <summary>
    ''' Earlier publish files and the old flow are removed first, so approval restarts at the first
    ''' group. The sentinel -9999 makes GetNextRole start there. If no group has members, the result
    ''' is Ended and no flow is created.
    ''' </summary>
    Public Shared Function StartApproval(ByVal PageId As Integer) As ApprovalStatus

        ClearPublishContent(PageId)

        Dim pinfo As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)


        Dim nextRole As New RoleInfoFactory()
        nextRole.RoleId = -9999
        nextRole.AreaId = pinfo.Area.Id

        If GetNextRole(nextRole) = ApprovalStatus.Ended Then
            Return ApprovalStatus.Ended
        End If

        Dim flow As New ApprovalFlow()


        Dim role As DrataVia.Objects.Interfaces.IRole = AccessManagement.RoleManager.RoleManagement.GetRole(nextRole.RoleId)

        With flow
            .ApprovalDetails = New List(Of ApprovalDetails)()
            .AreaId = pinfo.Area.Id
            .Counter = nextRole.Missing
            .PageId = pinfo.Id
            .RoleId = nextRole.RoleId
            .RoleName = role.Name
            .TimeStamp = Now()
            .UserName = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName
        End With
        Approval.Flow.Create(flow)

        ' The creator's approval is recorded at once, and it may already complete a stage.
        Return UpdateApproval(PageId)

    End Function

    Public Shared Function UpdateApproval(ByVal PageId As Integer) As ApprovalStatus

        Dim flow As ApprovalFlow = Approval.Flow.GetInfo(PageId)

        ' The approver is saved before the membership check below, so this happens even when the
        ' result is Pending.
        flow.ApprovalDetails.Add(New ApprovalDetails(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName, AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id))

        Approval.Flow.Update(flow)

        Dim usersInRole As String() = System.Web.Security.Roles.GetUsersInRole(flow.RoleId)
        Dim roleUserCount As Short

        If usersInRole Is Nothing Then
            roleUserCount = 0
        Else
            roleUserCount = CShort(UBound(usersInRole) + 1)
        End If

        ' A counter larger than the member count becomes 0, and 0 means every member must approve.
        If flow.Counter > roleUserCount Then
            flow.Counter = 0
        End If

        Dim roleApproved As Boolean = False

        If roleUserCount = 0 Then
            roleApproved = True
        Else
            If Not AccessManagement.Security.IsInRoles(flow.RoleId) Then
                ' nao faço mais do que isso que nao pertenço à role!!!!
                Return ApprovalStatus.Pending
            End If
            ' The detail list keeps approvers from earlier stages, so anyone who is also in this
            ' role counts here. Example: with counter 2 and approvers A, B and C, where only A and
            ' C are in the role, the count is 2 and the stage is approved.
            Dim approvals As Short = 0
            For i As Short = 0 To flow.ApprovalDetails.Count - 1
                If AccessManagement.Security.IsUserInRoles(flow.ApprovalDetails(i).UserId, flow.RoleId) Then
                    approvals += 1
                End If
            Next

            If flow.Counter = 0 Then
                If roleUserCount <= approvals Then
                    roleApproved = True
                End If
            ElseIf flow.Counter <= approvals Then
                roleApproved = True
            End If

        End If

        If Not roleApproved Then
            Return ApprovalStatus.Pending
        End If

        ' Moves to the next group. Ended means no later group has members.
        Dim nextRole As New RoleInfoFactory()
        nextRole.RoleId = flow.RoleId
        nextRole.AreaId = flow.AreaId

        If GetNextRole(nextRole) = ApprovalStatus.Ended Then
            Return ApprovalStatus.Ended
        End If

        flow.Counter = nextRole.Missing
        flow.RoleId = nextRole.RoleId
        Approval.Flow.Update(flow)

        Return ApprovalStatus.Pending

    End Function

    ''' <summary>
    ''' Marks the content, logs the approvers, deletes the flow and clears the area and global
    ''' LastPublish caches.
    ''' </summary>
    Public Shared Sub EndApproval(ByVal PageId As Integer)

        Management.Content.Published.MarkDeleteAll(PageId)

        ' Log Aprovation
        Dim flow As ApprovalFlow = Approval.Flow.GetInfo(PageId)

        Dim pageInfo As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)

        Dim pageLink As String = pageInfo.Area.Portal.Alias + "/" + pageInfo.Area.Alias + "/" + pageInfo.Alias + "<br />"
        Dim approvers As String = vbCrLf & "======================================================" & vbCrLf

        For i As Short = 0 To flow.ApprovalDetails.Count - 1
            With flow.ApprovalDetails(i)
                approvers = approvers + "    " & .UserName & "[" & .UserId & "] - " & .ApprovalDate.ToShortDateString() + " " + .ApprovalDate.ToShortTimeString() & vbCrLf
            End With
        Next

        approvers = approvers + "======================================================" & vbCrLf

        Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Page Publish", String.Format(Management.MngGlossary.GetText("pagepublished"), pageLink, approvers), Monitoring.EventCodes.WFPPageApproved, Nothing)

        ' Remove Flow
        Approval.Flow.Delete(PageId)

        ' Remove fro cache
        Dim cacheKey As String = "LastPublish." & pageInfo.Area.Id
        Library.CacheManagement.RemoveFromCache(cacheKey)

        cacheKey = "LastPublish.0"
        ' GLOBAL
        Library.CacheManagement.RemoveFromCache(cacheKey)

    End Sub

    Private Shared Sub ClearPublishContent(ByVal PageId As Integer)


        Dim strFolder As String = Settings.AppSettings.Paths.PagesPhysical & "Publish\"

        Library.Folders.Create(strFolder, Nothing)

        Dim dv1 As DataView = Library.Folders.List(strFolder, "PAG_" & PageId & "*.APP")

        Dim strFile As String

        For i As Short = 0 To dv1.Count - 1
            strFile = dv1(i).Row(0)
            ' The pattern PAG_12*.APP also matches PAG_123.APP. The digit check after "PAG_12"
            ' keeps that file and still deletes PAG_12.APP.
            If Not Char.IsDigit(strFile, ("PAG_" & PageId).Length) Then
                Library.Files.DeleteFile(strFolder & strFile, Nothing)
            End If
        Next

        Approval.Flow.Delete(PageId)

    End Sub

    ''' <summary>
    ''' Missing is the number of approvals the role needs, and 0 means all members.
    ''' </summary>
    <Serializable()> Private Class RoleInfoFactory
        Public RoleId, AreaId, Missing As Integer
    End Class

    ''' <summary>
    ''' Chooses the group after RoleInfo.RoleId, or the first group when RoleId is -9999, and writes
    ''' its role and quantity back into RoleInfo.
    ''' </summary>
    Private Shared Function GetNextRole(ByRef RoleInfo As RoleInfoFactory) As ApprovalStatus
        ' valida grupos que tem aprovadores
        Dim groups As ArrayList = Approval.Group.List(RoleInfo.AreaId)

        If groups.Count = 0 Then
            Return ApprovalStatus.Ended
        End If

        Dim i As Short = 0

        If RoleInfo.RoleId <> -9999 Then

            For i = 0 To groups.Count - 1
                If CType(groups(i), ApprovalGroup).GroupId = RoleInfo.RoleId Then Exit For
            Next

            ' A role that is not in the list leaves i at groups.Count, so the increment goes past
            ' the end and Ended is returned.
            i += 1

            If i >= groups.Count Then
                Return ApprovalStatus.Ended
            End If

        End If


        RoleInfo.RoleId = CType(groups(i), ApprovalGroup).GroupId
        RoleInfo.Missing = CType(groups(i), ApprovalGroup).Quantity

        Dim aUsers As String() = System.Web.Security.Roles.GetUsersInRole(RoleInfo.RoleId)

        Dim roleUserCount As Short

        If aUsers Is Nothing Then
            roleUserCount = 0
        Else
            roleUserCount = CShort(UBound(aUsers) + 1)
        End If

        ' A role without members is skipped by recursing from it. Each call moves one step on, so
        ' the recursion ends when the list runs out.
        If roleUserCount = 0 Then
            Return GetNextRole(RoleInfo)
        Else
            If RoleInfo.Missing > roleUserCount Then
                RoleInfo.Missing = 0
            End If
            Return ApprovalStatus.Pending
        End If

    End Function

    ''' <summary>
    ''' Returns the flows whose current role includes the user and that the user has not yet
    ''' approved, each with its page loaded.
    ''' </summary>
    Public Shared Function ListPendingPages() As ArrayList


        Dim pending As ArrayList = Approval.Flow.List(0)

        If pending Is Nothing Then
            Return Nothing
        Else
            Dim result As New ArrayList()

            Dim af As ApprovalFlow
            For i As Short = 0 To pending.Count - 1
                af = CType(pending(i), ApprovalFlow)
                If Security.User.IsInRoles(af.RoleId) Then
                    Dim j As Short
                    For j = 0 To af.ApprovalDetails.Count - 1
                        If af.ApprovalDetails(j).UserId = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id Then
                            Exit For
                        End If
                    Next
                    ' j equals the detail count only when the loop did not find the user.
                    If (j = af.ApprovalDetails.Count) Then
                        ' A Pagina não pode ter sido aprovada
                        af.Page = Management.PortalPage.GetInfo(af.PageId)
                        result.Add(af)
                    End If
                End If
            Next

            Return result

        End If

    End Function

End Class
