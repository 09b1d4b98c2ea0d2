Imports System.Web
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports Settings = DrataVia.ValdaRex.Management.Settings

Public Class Publish

    Public Enum PublishMode As Byte
        Bypass = 0
        Flow = 1
        AuditAndPublish = Bypass
    End Enum
    Public Enum ApprovalStatus As Byte
        Pending = 0
        Ended = 1
        Approve = Ended
    End Enum


    Public Shared Function VerifyPublishMode(ByVal Pageid As Integer) As PublishMode

        Dim lst As ArrayList = Approval.Group.List(Management.PortalPage.GetInfo(Pageid).Area.Id)
        If lst.Count = 0 Then
            Return PublishMode.Bypass
        ElseIf lst.Count = 1 Then
            Dim approvalgroup1 As ApprovalGroup = CType(lst(0), ApprovalGroup)
            If approvalgroup1.Quantity = 1 AndAlso Security.User.IsInRoles(approvalgroup1.GroupId) Then
                Return PublishMode.Bypass
            Else
                Return PublishMode.Flow
            End If
        Else
            Return PublishMode.Flow
        End If

    End Function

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

        If Not String.IsNullOrEmpty(request("PUBLISHLOGIN")) Then
            pageInfo.LastPublisher = request("PUBLISHLOGIN")
        Else
            pageInfo.LastPublisher = Settings.CurrentUser.ToString()
        End If

        Dim updated As Boolean = False
        Management.PortalPage.Update(pageInfo, updated)
        Management.Content.Config.RemoveDeleted(PageId)

        If Management.PortalPage.IsHeaderFooter(pageInfo) Then
            Library.CacheManagement.RemoveFromCache("HEADER_" + pageInfo.Alias.Replace("WFHF_", ""))
        End If

        If (Settings.AppSettings.EnablePageExport) Then
            ExportPage.Export(pageInfo)
        End If

        ' Remove fro cache
        Dim longfubar As String = "LastPublish." & pageInfo.Area.Id
        Library.CacheManagement.RemoveFromCache(longfubar)

        longfubar = "LastPublish.0"
        ' GLOBAL
        Library.CacheManagement.RemoveFromCache(longfubar)

        PagePublishListenerBase.OnAfterPagePublishSuccess(PageId)
    End Sub


    Public Shared Function StartApproval(ByVal PageId As Integer) As ApprovalStatus

        ClearPublishContent(PageId)

        Dim pinfo As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)


        Dim roleinfo1 As New RoleInfoFactory()
        roleinfo1.RoleId = -9999
        roleinfo1.AreaId = pinfo.Area.Id

        If GetNextRole(roleinfo1) = ApprovalStatus.Ended Then
            Return ApprovalStatus.Ended
        End If

        Dim approvalflow1 As New ApprovalFlow()


        Dim roleInfo2 As DrataVia.Objects.Interfaces.IRole = AccessManagement.RoleManager.RoleManagement.GetRole(roleinfo1.RoleId)

        With approvalflow1
            .ApprovalDetails = New List(Of ApprovalDetails)()
            .AreaId = pinfo.Area.Id
            .Counter = roleinfo1.Missing
            .PageId = pinfo.Id
            .RoleId = roleinfo1.RoleId
            .RoleName = roleInfo2.Name
            .TimeStamp = Now()
            .UserName = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName
        End With
        Approval.Flow.Create(approvalflow1)

        Return UpdateApproval(PageId)

    End Function

    Public Shared Function UpdateApproval(ByVal PageId As Integer) As ApprovalStatus

        Dim approvalflow1 As ApprovalFlow = Approval.Flow.GetInfo(PageId)

        approvalflow1.ApprovalDetails.Add(New ApprovalDetails(AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.FullName, AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id))

        Approval.Flow.Update(approvalflow1)

        Dim usersInRole As String() = System.Web.Security.Roles.GetUsersInRole(approvalflow1.RoleId)
        Dim num1 As Short

        If usersInRole Is Nothing Then
            num1 = 0
        Else
            num1 = CShort(UBound(usersInRole) + 1)
        End If

        If approvalflow1.Counter > num1 Then
            approvalflow1.Counter = 0
        End If

        Dim flag1 As Boolean = False

        If num1 = 0 Then
            flag1 = True
        Else
            If Not AccessManagement.Security.IsInRoles(approvalflow1.RoleId) Then
                ' nao faço mais do que isso que nao pertenço à role!!!!
                Return ApprovalStatus.Pending
            End If
            Dim num2 As Short = 0
            For num3 As Short = 0 To approvalflow1.ApprovalDetails.Count - 1
                If AccessManagement.Security.IsUserInRoles(approvalflow1.ApprovalDetails(num3).UserId, approvalflow1.RoleId) Then
                    num2 += 1
                End If
            Next

            If approvalflow1.Counter = 0 Then
                If num1 <= num2 Then
                    flag1 = True
                End If
            ElseIf approvalflow1.Counter <= num2 Then
                flag1 = True
            End If

        End If

        If Not flag1 Then
            Return ApprovalStatus.Pending
        End If

        Dim roleinfo1 As New RoleInfoFactory()
        roleinfo1.RoleId = approvalflow1.RoleId
        roleinfo1.AreaId = approvalflow1.AreaId

        If GetNextRole(roleinfo1) = ApprovalStatus.Ended Then
            Return ApprovalStatus.Ended
        End If

        approvalflow1.Counter = roleinfo1.Missing
        approvalflow1.RoleId = roleinfo1.RoleId
        Approval.Flow.Update(approvalflow1)

        Return ApprovalStatus.Pending

    End Function

    Public Shared Sub EndApproval(ByVal PageId As Integer)

        Management.Content.Published.MarkDeleteAll(PageId)

        ' Log Aprovation
        Dim approvalflow1 As ApprovalFlow = Approval.Flow.GetInfo(PageId)

        Dim portalpage1 As ValueObjects.PortalPage = Management.PortalPage.GetInfo(PageId)

        Dim lnk1 As String = portalpage1.Area.Portal.Alias + "/" + portalpage1.Area.Alias + "/" + portalpage1.Alias + "<br />"
        Dim str2 As String = vbCrLf & "======================================================" & vbCrLf

        For i1 As Short = 0 To approvalflow1.ApprovalDetails.Count - 1
            With approvalflow1.ApprovalDetails(i1)
                str2 = str2 + "    " & .UserName & "[" & .UserId & "] - " & .ApprovalDate.ToShortDateString() + " " + .ApprovalDate.ToShortTimeString() & vbCrLf
            End With
        Next

        str2 = str2 + "======================================================" & vbCrLf

        Monitoring.Events.Raise(Monitoring.EventTypes.Information, "Page Publish", String.Format(Management.MngGlossary.GetText("pagepublished"), lnk1, str2), Monitoring.EventCodes.WFPPageApproved, Nothing)

        ' Remove Flow
        Approval.Flow.Delete(PageId)

        ' Remove fro cache
        Dim longfubar As String = "LastPublish." & portalpage1.Area.Id
        Library.CacheManagement.RemoveFromCache(longfubar)

        longfubar = "LastPublish.0"
        ' GLOBAL
        Library.CacheManagement.RemoveFromCache(longfubar)

    End Sub

    Private Shared Sub ClearPublishContent(ByVal PageId As Integer)


        Dim strFolder As String = Settings.AppSettings.Paths.PagesPhysical & "Publish\"

        Library.Folders.Create(strFolder, Nothing)

        Dim dv1 As DataView = Library.Folders.List(strFolder, "PAG_" & PageId & "*.APP")

        Dim strFile As String

        For i As Short = 0 To dv1.Count - 1
            strFile = dv1(i).Row(0)
            If Not Char.IsDigit(strFile, ("PAG_" & PageId).Length) Then
                Library.Files.DeleteFile(strFolder & strFile, Nothing)
            End If
        Next

        Approval.Flow.Delete(PageId)

    End Sub

    <Serializable()> Private Class RoleInfoFactory
        Public RoleId, AreaId, Missing As Integer
    End Class

    Private Shared Function GetNextRole(ByRef RoleInfo As RoleInfoFactory) As ApprovalStatus
        ' valida grupos que tem aprovadores
        Dim groups1 As ArrayList = Approval.Group.List(RoleInfo.AreaId)

        If groups1.Count = 0 Then
            Return ApprovalStatus.Ended
        End If

        Dim i1 As Short = 0

        If RoleInfo.RoleId <> -9999 Then

            For i1 = 0 To groups1.Count - 1
                If CType(groups1(i1), ApprovalGroup).GroupId = RoleInfo.RoleId Then Exit For
            Next

            i1 += 1

            If i1 >= groups1.Count Then
                Return ApprovalStatus.Ended
            End If

        End If


        RoleInfo.RoleId = CType(groups1(i1), ApprovalGroup).GroupId
        RoleInfo.Missing = CType(groups1(i1), ApprovalGroup).Quantity

        Dim aUsers As String() = System.Web.Security.Roles.GetUsersInRole(RoleInfo.RoleId)

        Dim num1 As Short

        If aUsers Is Nothing Then
            num1 = 0
        Else
            num1 = CShort(UBound(aUsers) + 1)
        End If

        If num1 = 0 Then
            Return GetNextRole(RoleInfo)
        Else
            If RoleInfo.Missing > num1 Then
                RoleInfo.Missing = 0
            End If
            Return ApprovalStatus.Pending
        End If

    End Function

    Public Shared Function ListPendingPages() As ArrayList


        Dim pending1 As ArrayList = Approval.Flow.List(0)

        If pending1 Is Nothing Then
            Return Nothing
        Else
            Dim result1 As New ArrayList()

            Dim af As ApprovalFlow
            For i1 As Short = 0 To pending1.Count - 1
                af = CType(pending1(i1), ApprovalFlow)
                If Security.User.IsInRoles(af.RoleId) Then
                    Dim j1 As Short
                    For j1 = 0 To af.ApprovalDetails.Count - 1
                        If af.ApprovalDetails(j1).UserId = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id Then
                            Exit For
                        End If
                    Next
                    If (j1 = af.ApprovalDetails.Count) Then
                        ' A Pagina não pode ter sido aprovada
                        af.Page = Management.PortalPage.GetInfo(af.PageId)
                        result1.Add(af)
                    End If
                End If
            Next

            Return result1

        End If

    End Function

End Class
