' Drives a drill-down analytics page of Telerik RadGrid-based grids for processes, process steps,
' roles, role users, users and user requests. The ItemDataBound handlers fill each row's link,
' labels and SLA cells (through MakeSLAs) from the bound data item. The ItemCommand handlers turn
' a click on a row link into a new CurrentBindDetails and call BindList, so the drill-down
' position is carried by CurrentBindDetails together with hddLevel1Id. Every grid's own
' SortCommand is cancelled, and sorting state goes through CurrentSortDetails with LoadSortState
' and SaveSortState in grid_SortCommandClick. Request rows also decide which action buttons appear
' and build the javascript that opens an item popup, and export rebinds before sending the first
' visible grid to Excel.
Imports System.Drawing
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.Text
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.ValdaRex.UI
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Analytics.List
Imports DrataVia.WFWorkflow.Services
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.Management.Providers
Imports DrataVia.Objects
Imports DrataVia.ServerControls
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement

Partial Public Class WFAnalytics
    Inherits ModuleFactory

#Region " WebControls "
    ''' <summary>
    ''' Read with CInt as the first-level id when a step or role-user row is clicked, so it must
    ''' hold an integer string by then.
    ''' </summary>
    Protected WithEvents hddLevel1Id As HiddenField
    ''' <summary>
    ''' Visible state of these grids decides which one btnexport_Click exports, tested in
    ''' declaration order from grdProcesses to grdUsers.
    ''' </summary>
    Protected WithEvents grdProcesses As LorvavexGrid
    Protected WithEvents grdProcessSteps As LorvavexGrid
    Protected WithEvents grdRoles As LorvavexGrid
    Protected WithEvents grdRoleUsers As LorvavexGrid
    Protected WithEvents grdUserRequests As LorvavexGrid
    Protected WithEvents grdUsers As LorvavexGrid
    ''' <summary>
    ''' AjustaBotoes hides all four action buttons; Requests_ItemDataBound only ever sets
    ''' btndelitems, btnfinishitems and btndetach visible, so their visibility accumulates over the
    ''' rows bound after that.
    ''' </summary>
    Protected WithEvents btnexport As Button
    Protected WithEvents btndelitems As Button
    Protected WithEvents btnfinishitems As Button
    Protected WithEvents btndetach As Button
    Protected WithEvents LorvavexLoader As LorvavexLoader
#End Region

#Region " Log Items "
    ''' <summary>
    ''' DataItem is Nothing for rows without a ProcessItem, such as header and footer rows, so those
    ''' are left as they are. Owner label: two or more owners show the "severalmanagers" glossary
    ''' text with every name on its own tooltip line (owners A and B give tooltip "A", newline, "B",
    ''' newline); exactly one shows that name; a Nothing or empty list shows
    ''' "managersnotconfigured".
    ''' </summary>
    Private Sub grdProcesses_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdProcesses.ItemDataBound
        Dim processItem As ProcessItem = CType(e.Item.DataItem, ProcessItem)
        If processItem Is Nothing Then
            Exit Sub
        End If

        Dim lnkProcessName As LinkButton = CType(e.Item.FindControl("lnkProcessName"), LinkButton)
        If lnkProcessName IsNot Nothing Then
            lnkProcessName.Text = processItem.ProcessName
            ' The process id travels as text in CommandArgument and is checked with IsNumeric and
            ' converted with CInt in grdProcesses_ItemCommand.
            lnkProcessName.CommandArgument = processItem.ProcessId.ToString()
            lnkProcessName.CommandName = "ProcessesProcessName"
        End If

        Dim lblOwners As Label = CType(e.Item.FindControl("lblOwners"), Label)
        If lblOwners IsNot Nothing Then
            If processItem.ProcessOwners IsNot Nothing AndAlso processItem.ProcessOwners.Count > 0 Then
                If processItem.ProcessOwners.Count > 1 Then
                    lblOwners.Text = MngGlossary.GetText("severalmanagers")
                    Dim sbOwners As New StringBuilder
                    For Each owner As Global.DrataVia.Objects.User In processItem.ProcessOwners
                        sbOwners.AppendLine(owner.FullName)
                    Next
                    lblOwners.ToolTip = sbOwners.ToString
                Else
                    lblOwners.Text = processItem.ProcessOwners(0).FullName
                End If
            Else
                lblOwners.Text = MngGlossary.GetText("managersnotconfigured")
            End If
        End If

        ' The grid that raised the event is passed on, so MakeSLAs builds the SLA cells for
        ' whichever grid is binding.
        Dim grdItens As RadGrid = CType(sender, RadGrid)
        MakeSLAs(e, processItem.SLAValues, grdItens)

    End Sub

    ''' <summary>
    ''' A click on a process link makes that process the first level (id and link text), with
    ''' second-level id 0 and name Nothing, then rebinds. Sort commands are compared in lower case
    ''' and pass through untouched; any other command is cancelled and the list is rebound instead.
    ''' </summary>
    Private Sub grdProcesses_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdProcesses.ItemCommand
        If e.CommandName = "ProcessesProcessName" Then
            If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument) Then
                Dim lnkProcessName As LinkButton = CType(e.Item.FindControl("lnkProcessName"), LinkButton)
                CurrentBindDetails = New BindDetails(CurrentItemType, CInt(e.CommandArgument), lnkProcessName.Text, 0, Nothing)
                BindList(False, True)
            End If
        ElseIf Not e.CommandName.ToLower.Equals("sort") Then
            e.Canceled = True
            BindList(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Cancelling stops the grid from running its own sort; sort state is kept in
    ''' CurrentSortDetails instead.
    ''' </summary>
    Private Sub grdProcesses_SortCommand(sender As Object, e As GridSortCommandEventArgs) Handles grdProcesses.SortCommand
        e.Canceled = True
    End Sub

    ''' <summary>
    ''' Does nothing when CommandArgument is Nothing. Otherwise the argument becomes the sort
    ''' expression: the saved state for that expression and grid ID is loaded first,
    ''' CurrentSortDetails is created on first use or else only its expression is replaced, and the
    ''' state is saved back before BindList(True, False).
    ''' </summary>
    Public Sub grid_SortCommandClick(sender As Object, e As Telerik.Web.UI.GridSortCommandEventArgs)
        If e.CommandArgument IsNot Nothing Then
            Me.LoadSortState(e.CommandArgument, CType(sender, RadGrid).ID)
            If Me.CurrentSortDetails Is Nothing Then
                Me.CurrentSortDetails = New SortDetails(e.CommandArgument)
            Else
                Me.CurrentSortDetails.SortExpression = (e.CommandArgument)
            End If
            ' SLASort follows e.SortExpression, not the CommandArgument stored above: an
            ' expression starting with "sevira" (case-sensitive) gives True, anything else False.
            If e.SortExpression.StartsWith("sevira") Then
                Me.CurrentSortDetails.SLASort = True
            Else
                Me.CurrentSortDetails.SLASort = False
            End If
            Me.SaveSortState(e.CommandArgument, CType(sender, RadGrid).ID)
            Me.BindList(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Same row filling as grdProcesses_ItemDataBound, using the step's name, id, owners and SLA
    ''' values, with command name "StepsStepName".
    ''' </summary>
    Private Sub grdProcessSteps_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdProcessSteps.ItemDataBound
        Dim stepItem As StepItem = CType(e.Item.DataItem, StepItem)
        If stepItem Is Nothing Then
            Exit Sub
        End If

        Dim lnkStepName As LinkButton = CType(e.Item.FindControl("lnkStepName"), LinkButton)
        If lnkStepName IsNot Nothing Then
            lnkStepName.Text = stepItem.StepName
            lnkStepName.CommandArgument = stepItem.StepId.ToString()
            lnkStepName.CommandName = "StepsStepName"
        End If

        Dim lblOwners As Label = CType(e.Item.FindControl("lblOwners"), Label)
        If lblOwners IsNot Nothing Then
            If stepItem.StepOwners IsNot Nothing AndAlso stepItem.StepOwners.Count > 0 Then
                If stepItem.StepOwners.Count > 1 Then
                    lblOwners.Text = MngGlossary.GetText("severalmanagers")
                    Dim sbOwners As New StringBuilder
                    For Each owner As Global.DrataVia.Objects.User In stepItem.StepOwners
                        sbOwners.AppendLine(owner.FullName)
                    Next
                    lblOwners.ToolTip = sbOwners.ToString
                Else
                    lblOwners.Text = stepItem.StepOwners(0).FullName
                End If
            Else
                lblOwners.Text = MngGlossary.GetText("managersnotconfigured")
            End If
        End If
        Dim grdItens As RadGrid = CType(sender, RadGrid)
        MakeSLAs(e, stepItem.SLAValues, grdItens)

    End Sub

    ''' <summary>
    ''' A step click keeps the first level from hddLevel1Id and passes the current
    ''' CurrentBindDetails.Level2Name with the clicked step's id and link text, so
    ''' CurrentBindDetails must already be set when a step grid is shown. Non-sort commands are
    ''' cancelled and rebound as in the process grid.
    ''' </summary>
    Private Sub grdProcessSteps_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdProcessSteps.ItemCommand
        If e.CommandName = "StepsStepName" Then
            If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument) Then
                Dim lnkStepName As LinkButton = CType(e.Item.FindControl("lnkStepName"), LinkButton)
                CurrentBindDetails = New BindDetails(CurrentItemType, CInt(hddLevel1Id.Value), CurrentBindDetails.Level2Name, CInt(e.CommandArgument), lnkStepName.Text)
                BindList(False, True)
            End If
        ElseIf Not e.CommandName.ToLower.Equals("sort") Then
            e.Canceled = True
            BindList(False, True)
        End If
    End Sub

    Private Sub grdProcessSteps_SortCommand(sender As Object, e As GridSortCommandEventArgs) Handles grdProcessSteps.SortCommand
        e.Canceled = True
    End Sub

#End Region

#Region " Requests "
    ''' <summary>
    ''' Not bound through Handles, so it runs only where the grid markup attaches it. The whole row
    ''' is bound inside one Try: any exception is raised to Monitoring.Events under this method's
    ''' name and the row is left as far as it got.
    ''' </summary>
    Public Sub Requests_ItemDataBound(sender As Object, e As GridItemEventArgs)
        Try
            Dim requestDetailItem As ReqDetailItem = CType(e.Item.DataItem, ReqDetailItem)

            If requestDetailItem Is Nothing Then
                Exit Sub
            End If

            Dim permiteGestao As Boolean = False
            ' The role string is "u" plus the item owner's id (owner 42 gives "u42"). Management
            ' applies only when that check passes and ItemConfig.PermitirGestao is set; an active
            ' item then gets encoded workflow and step ids in the row's hidden fields.
            If (AccessManagement.Security.IsInRoles("u" & requestDetailItem.ItemOwner.Id.ToString())) AndAlso ItemConfig.PermitirGestao Then

                If requestDetailItem.IsActive Then
                    permiteGestao = True
                    Dim idItemRun As HiddenField = CType(e.Item.FindControl("hiddenitemid"), HiddenField)
                    If idItemRun IsNot Nothing Then
                        idItemRun.Value = "DEL_" & Encryption.EncNumber(requestDetailItem.ItemWorkflowId)
                    End If
                    If requestDetailItem.IsReadOnly Then
                        ' A read-only item switches the hidden id prefix from "DEL_" to "CLOSE_"
                        ' only when the setting WFWorkflow.DenyProtectedDelete is true (it
                        ' defaults to False).
                        If Settings.GetSetting(Of Boolean)("WFWorkflow.DenyProtectedDelete", False) Then
                            idItemRun.Value = "CLOSE_" & Encryption.EncNumber(requestDetailItem.ItemWorkflowId)
                        End If
                    End If
                    Dim hiddenetiid As HiddenField = CType(e.Item.FindControl("hiddenetiid"), HiddenField)
                    If hiddenetiid IsNot Nothing Then
                        hiddenetiid.Value = "ETI_" & Encryption.EncNumber(requestDetailItem.StepId)
                    End If
                Else
                    ' The type test is exact, so only plain GridDataItem rows lose the first
                    ' control of cell index 2; the fixed index depends on the grid's column
                    ' layout.
                    If e.Item.GetType() = GetType(Telerik.Web.UI.GridDataItem) Then
                        Dim inputCheck As System.Web.UI.Control
                        inputCheck = e.Item.Cells(2).Controls(0)
                        If inputCheck IsNot Nothing Then
                            inputCheck.Visible = False
                        End If
                    End If
                End If
            Else
                If e.Item.GetType() = GetType(Telerik.Web.UI.GridDataItem) Then
                    Dim inputCheck As System.Web.UI.Control
                    inputCheck = e.Item.Cells(2).Controls(0)
                    If inputCheck IsNot Nothing Then
                        inputCheck.Visible = False
                    End If
                End If
            End If

            ' Delete visibility follows ItemConfig.PermitirExclusao for any active row that passes
            ' the owner role check, even without PermitirGestao; finish and detach need
            ' permiteGestao.
            If (AccessManagement.Security.IsInRoles("u" & requestDetailItem.ItemOwner.Id.ToString()) AndAlso requestDetailItem.IsActive) Then
                btndelitems.Visible = ItemConfig.PermitirExclusao
            End If
            If (permiteGestao) Then
                btnfinishitems.Visible = True
                btndetach.Visible = True
            End If

            Dim itemLink As HyperLink = CType(e.Item.FindControl("itemLink"), HyperLink)
            If itemLink IsNot Nothing Then
                itemLink.Text = requestDetailItem.ItemName
                ' permiteGestao is passed as isAdmin, so only managed active rows get the
                ' process-management option in the popup link.
                itemLink.NavigateUrl = OpenItemCommand(requestDetailItem, permiteGestao)
            End If

            Dim lblOwners As Label = CType(e.Item.FindControl("lblOwners"), Label)
            If lblOwners IsNot Nothing Then
                ' Assigned users: Nothing or an empty list gives an empty label, two or more give
                ' "severalresponsables" plus a tooltip of every name, one gives that name.
                If requestDetailItem.StepAssignedUsers Is Nothing Then
                    lblOwners.Text = String.Empty
                Else
                    If requestDetailItem.StepAssignedUsers.Count > 1 Then
                        lblOwners.Text = MngGlossary.GetText("severalresponsables")
                        Dim sbOwners As New StringBuilder
                        For Each owner As Global.DrataVia.Objects.User In requestDetailItem.StepAssignedUsers
                            sbOwners.AppendLine(owner.FullName)
                        Next
                        lblOwners.ToolTip = sbOwners.ToString
                    ElseIf requestDetailItem.StepAssignedUsers.Count = 1 Then
                        lblOwners.Text = requestDetailItem.StepAssignedUsers(0).FullName
                    Else
                        lblOwners.Text = String.Empty
                    End If
                End If
            End If

            Dim lblItemOwners As Label = CType(e.Item.FindControl("lblItemOwners"), Label)
            If lblItemOwners IsNot Nothing Then
                lblItemOwners.Text = requestDetailItem.ItemOwner.FullName
            End If

            Dim lblElapsedTime As Label = CType(e.Item.FindControl("lblElapsedTime"), Label)
            If lblElapsedTime IsNot Nothing Then
                ' The last two arguments are False here; the SLA tooltips below pass True and
                ' whether the figures are delay values.
                lblElapsedTime.Text = GetTimeSpanText(requestDetailItem.ElapsedTime, requestDetailItem.ElapsedDays, False, False)
            End If

            Dim lblIsActive As Label = CType(e.Item.FindControl("lblIsActive"), Label)
            If lblIsActive IsNot Nothing Then
                lblIsActive.Text = GetStatusText(requestDetailItem.IsActive)
            End If

            Dim lblIsStepActive As Label = CType(e.Item.FindControl("lblIsStepActive"), Label)
            If lblIsStepActive IsNot Nothing Then
                lblIsStepActive.Text = GetStatusText(requestDetailItem.IsStepActive)
            End If

            Dim pnlBackProcess As Panel = CType(e.Item.FindControl("pnlBackProcess"), Panel)
            Dim pnlBackStep As Panel = CType(e.Item.FindControl("pnlBackStep"), Panel)

            If pnlBackProcess IsNot Nothing Then
                ' The SLA colour is given a leading "#" when missing, written back onto the data
                ' item, so ColorTranslator.FromHtml reads it as hex (for example "FF0000" becomes
                ' "#FF0000"). A Nothing colour throws here and ends in the Catch.
                If Not requestDetailItem.ProcessSLAColor.StartsWith("#") Then
                    requestDetailItem.ProcessSLAColor = "#" & requestDetailItem.ProcessSLAColor
                End If
                Dim cleurProcess As Color = ColorTranslator.FromHtml(requestDetailItem.ProcessSLAColor)
                Dim lblProcessSLAName As Literal = CType(pnlBackProcess.FindControl("lblProcessSLAName"), Literal)
                pnlBackProcess.CssClass = "ebadge"
                ' Background comes from RGBAConverter on the parsed colour and the text colour is
                ' the hex string. The panel's parent must be a GridTableCell for the CType below,
                ' which sets the cell to relative positioning and 50px height.
                pnlBackProcess.Attributes.Add("style", "background-color: " & RGBAConverter(cleurProcess) & "; color: " & requestDetailItem.ProcessSLAColor & ";")

                Dim processDelayed As Boolean = False

                Dim timeToDue As TimeSpan
                Dim daysToDue As Integer

                ' For a TimeSpan, "<> Nothing" compares against TimeSpan.Zero, and TotalSeconds >
                ' 0 further drops negatives. A positive delay (say 2 hours) shows the delay
                ' figures with the delayed flag; zero or negative falls back to the time and days
                ' left to the due date.
                If (requestDetailItem.ItemDelayedTime <> Nothing AndAlso requestDetailItem.ItemDelayedTime.TotalSeconds > 0) Then
                    timeToDue = requestDetailItem.ItemDelayedTime
                    daysToDue = requestDetailItem.ItemDelayedDays
                    processDelayed = True
                Else
                    timeToDue = requestDetailItem.ItemTimeToDueDate
                    daysToDue = requestDetailItem.ItemDaysToDueDate
                    processDelayed = False
                End If

                pnlBackProcess.ToolTip = GetTimeSpanText(timeToDue, daysToDue, True, processDelayed)
                lblProcessSLAName.Text = requestDetailItem.ProcessSLAName
                CType(pnlBackProcess.Parent, GridTableCell).Attributes.Add("style", "position: relative;height: 50px;")
            End If

            If pnlBackStep IsNot Nothing Then
                If Not requestDetailItem.StepSLAColor.StartsWith("#") Then
                    requestDetailItem.StepSLAColor = "#" & requestDetailItem.StepSLAColor
                End If
                Dim cleurStep As Color = ColorTranslator.FromHtml(requestDetailItem.StepSLAColor)
                ' The step label is looked up on the whole row rather than inside pnlBackStep.
                Dim lblStepSLAName As Literal = CType(e.Item.FindControl("lblStepSLAName"), Literal)

                Dim stepDelayed As Boolean = False
                Dim timeToDue As TimeSpan
                Dim daysToDue As Integer

                ' Same choice as for the process badge, using the step's delay and due-date
                ' values.
                If (requestDetailItem.StepDelayedTime <> Nothing AndAlso requestDetailItem.StepDelayedTime.TotalSeconds > 0) Then
                    timeToDue = requestDetailItem.StepDelayedTime
                    daysToDue = requestDetailItem.StepDelayedDays
                    stepDelayed = True
                Else
                    timeToDue = requestDetailItem.StepTimeToDueDate
                    daysToDue = requestDetailItem.StepDaysToDueDate
                    stepDelayed = False
                End If
                pnlBackStep.ToolTip = GetTimeSpanText(timeToDue, daysToDue, True, stepDelayed)
                pnlBackStep.CssClass = "ebadge"
                pnlBackStep.Attributes.Add("style", "background-color: " & RGBAConverter(cleurStep) & "; color: " & requestDetailItem.StepSLAColor & ";")
                lblStepSLAName.Text = requestDetailItem.StepSLAName
                CType(pnlBackStep.Parent, GridTableCell).Attributes.Add("style", "position: relative;height: 50px;")

            End If

            ' Runs after the management branch and overwrites hiddenitemid: "DEL_" when the
            ' current user owns the item and it is not read-only, otherwise "LST_". A manager who
            ' is not the owner therefore ends with "LST_", and "CLOSE_" set above never survives
            ' to this point.
            Dim itemId As HiddenField = CType(e.Item.FindControl("hiddenitemid"), HiddenField)
            If (requestDetailItem.ItemOwner.Id = AdvancedManagement.UserInfoManager.CurrentUser.Id And Not requestDetailItem.IsReadOnly) Then
                If itemId IsNot Nothing Then itemId.Value = "DEL_" & Encryption.EncNumber(requestDetailItem.ItemWorkflowId)
            Else
                If itemId IsNot Nothing Then itemId.Value = "LST_" & Encryption.EncNumber(requestDetailItem.ItemWorkflowId)
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFAnalytics.Requests_ItemDataBound", ex.Message.ToString, EventCodes.ExecErrors, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the javascript href for the item link. Active items get a role list such as "u5;u9;"
    ''' from the assigned users; with PermitirGestao, isAdmin adds both PROCESSMGMNT and STEPMGMNT
    ''' parameters, otherwise membership in those roles adds STEPMGMNT only. Inactive items instead
    ''' pass EncQueryStr("MYPROCESSES") and the encoded LorvavexLoader config id.
    ''' </summary>
    Private Function OpenItemCommand(itemInfo As ReqDetailItem, isAdmin As Boolean) As String
        Dim comando As String
        If itemInfo.IsActive Then
            Dim users As String = String.Empty
            If itemInfo.StepAssignedUsers IsNot Nothing AndAlso itemInfo.StepAssignedUsers.Count > 0 Then
                For Each user As Global.DrataVia.Objects.User In itemInfo.StepAssignedUsers
                    users &= "u" & user.Id.ToString() & ";"
                Next
            End If
            Dim options As String = String.Empty
            If ItemConfig.PermitirGestao Then
                If isAdmin Then
                    options &= String.Format("&PROCESSMGMNT={0}&STEPMGMNT={1}", Encryption.EncNumber(itemInfo.ItemWorkflowId), Encryption.EncNumber(itemInfo.StepId))
                ElseIf AccessManagement.Security.IsInRoles(users) Then
                    options &= String.Format("&STEPMGMNT={0}", Encryption.EncNumber(itemInfo.StepId))
                End If
            End If

            comando = String.Format("javascript:LoadItemPopUp('{0}','{1}', '{2}','{3}');", Encryption.EncNumber(itemInfo.ItemWorkflowId), Encryption.EncNumber(itemInfo.ProcessId), options, Me.ConfigString)
        Else
            Dim options As String = String.Empty
            ' The %LOADITEM% placeholder is replaced with an empty string, so the call ends with
            ' the four quoted arguments.
            comando = String.Format("javascript:LoadItemPopUp('{0}','{1}','{2}','{3}'%LOADITEM%);", Encryption.EncNumber(itemInfo.ItemWorkflowId), Encryption.EncNumber(itemInfo.ProcessId), Encryption.EncQueryStr("MYPROCESSES"), Encryption.EncNumber(Me.LorvavexLoader.GetConfigId())).Replace("%LOADITEM%", String.Empty)
        End If
        Return comando
    End Function
    ''' <summary>
    ''' Cancelled like the other grids' sort commands, leaving sort state to CurrentSortDetails.
    ''' </summary>
    Private Sub grdUserRequests_SortCommand(ByVal sender As Object, e As Telerik.Web.UI.GridSortCommandEventArgs) Handles grdUserRequests.SortCommand
        e.Canceled = True
    End Sub
#End Region

#Region " Roles events "
    ''' <summary>
    ''' Role rows have no owner label; only the link (command "RolesRoleName" with the role id) and
    ''' the SLA cells are filled.
    ''' </summary>
    Private Sub grdRoles_ItemDataBound(ByVal sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdRoles.ItemDataBound
        Dim roleItem As RoleItem = CType(e.Item.DataItem, RoleItem)
        If roleItem IsNot Nothing Then
            Dim lnkRoleName As LinkButton = CType(e.Item.FindControl("lnkRoleName"), LinkButton)
            If lnkRoleName IsNot Nothing Then
                lnkRoleName.Text = roleItem.RoleName
                lnkRoleName.CommandArgument = roleItem.RoleId.ToString()
                lnkRoleName.CommandName = "RolesRoleName"
            End If
            Dim grdItens As RadGrid = CType(sender, RadGrid)
            MakeSLAs(e, roleItem.SLAValues, grdItens)
        End If
    End Sub

    ''' <summary>
    ''' A role click makes the role the first level with second-level id 0, then rebinds; other
    ''' non-sort commands are cancelled and rebound.
    ''' </summary>
    Private Sub grdRoles_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdRoles.ItemCommand
        If e.CommandName = "RolesRoleName" Then
            If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument) Then
                Dim lnkRoleName As LinkButton = CType(e.Item.FindControl("lnkRoleName"), LinkButton)
                CurrentBindDetails = New BindDetails(CurrentItemType, CInt(e.CommandArgument), lnkRoleName.Text, 0, Nothing)
                BindList(False, True)
            End If
        ElseIf Not e.CommandName.ToLower.Equals("sort") Then
            e.Canceled = True
            BindList(False, True)
        End If
    End Sub

    Private Sub grdRoles_SortCommand(sender As Object, e As GridSortCommandEventArgs) Handles grdRoles.SortCommand
        e.Canceled = True
    End Sub
#End Region

#Region " RoleUsers events "
    ''' <summary>
    ''' Uses the same "UsersUserName" command name as grdUsers, but each grid's ItemCommand handles
    ''' it separately.
    ''' </summary>
    Private Sub grdRoleUsers_ItemDataBound(ByVal sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdRoleUsers.ItemDataBound
        Dim userItem As UserItem = CType(e.Item.DataItem, UserItem)
        If userItem IsNot Nothing Then
            Dim lnkUserName As LinkButton = CType(e.Item.FindControl("lnkUserName"), LinkButton)
            If lnkUserName IsNot Nothing Then
                lnkUserName.Text = userItem.UserName
                lnkUserName.CommandArgument = userItem.UserId.ToString()
                lnkUserName.CommandName = "UsersUserName"
            End If
            Dim grdItens As RadGrid = CType(sender, RadGrid)
            MakeSLAs(e, userItem.SLAValues, grdItens)
        End If
    End Sub
    ''' <summary>
    ''' Here a user click is a second-level choice under the role held in hddLevel1Id, keeping the
    ''' current Level2Name and adding the user's id and link text.
    ''' </summary>
    Private Sub grdRoleUsers_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdRoleUsers.ItemCommand
        If e.CommandName = "UsersUserName" Then
            If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument) Then
                Dim lnkUserName As LinkButton = CType(e.Item.FindControl("lnkUserName"), LinkButton)
                CurrentBindDetails = New BindDetails(CurrentItemType, CInt(hddLevel1Id.Value), CurrentBindDetails.Level2Name, CInt(e.CommandArgument), lnkUserName.Text)
                BindList(False, True)
            End If
        ElseIf Not e.CommandName.ToLower.Equals("sort") Then
            e.Canceled = True
            BindList(False, True)
        End If
    End Sub
    Private Sub grdRoleUsers_SortCommand(sender As Object, e As GridSortCommandEventArgs) Handles grdRoleUsers.SortCommand
        e.Canceled = True
    End Sub
#End Region

#Region " User Items "

    ''' <summary>
    ''' Same filling as grdRoleUsers_ItemDataBound, for the top-level users grid.
    ''' </summary>
    Private Sub grdUsers_ItemDataBound(ByVal sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles grdUsers.ItemDataBound
        Dim userItem As UserItem = CType(e.Item.DataItem, UserItem)
        If userItem IsNot Nothing Then
            Dim lnkUserName As LinkButton = CType(e.Item.FindControl("lnkUserName"), LinkButton)
            If lnkUserName IsNot Nothing Then
                lnkUserName.Text = userItem.UserName
                lnkUserName.CommandArgument = userItem.UserId.ToString()
                lnkUserName.CommandName = "UsersUserName"
            End If
            Dim grdItens As RadGrid = CType(sender, RadGrid)
            MakeSLAs(e, userItem.SLAValues, grdItens)
        End If
    End Sub
    ''' <summary>
    ''' In this grid a user click makes the user the first level with second-level id 0, unlike
    ''' grdRoleUsers_ItemCommand.
    ''' </summary>
    Private Sub grdUsers_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdUsers.ItemCommand
        If e.CommandName = "UsersUserName" Then
            If e.CommandArgument IsNot Nothing AndAlso IsNumeric(e.CommandArgument) Then
                Dim lnkUserName As LinkButton = CType(e.Item.FindControl("lnkUserName"), LinkButton)
                CurrentBindDetails = New BindDetails(CurrentItemType, CInt(e.CommandArgument), lnkUserName.Text, 0, Nothing)
                BindList(False, True)
            End If
        ElseIf Not e.CommandName.ToLower.Equals("sort") Then
            e.Canceled = True
            BindList(False, True)
        End If
    End Sub
    Private Sub grdUsers_SortCommand(sender As Object, e As GridSortCommandEventArgs) Handles grdUsers.SortCommand
        e.Canceled = True
    End Sub
#End Region

#Region " Functions "
    ''' <summary>
    ''' Hides every action button; an exception is raised to Monitoring.Events rather than thrown.
    ''' </summary>
    Private Sub AjustaBotoes()
        Try
            btndelitems.Visible = False
            btnexport.Visible = False
            btndetach.Visible = False
            btnfinishitems.Visible = False
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "WFAnalytics.AjustaBotoes", ex.Message.ToString, EventCodes.ExecErrors, Nothing)
        End Try
    End Sub

#End Region

#Region " Export "
    ''' <summary>
    ''' BindList(False, False) rebinds first so the grid holds its data for export. Only the first
    ''' visible grid in the fixed order is exported, and nothing happens if none is visible.
    ''' </summary>
    Private Sub btnexport_Click(sender As Object, e As EventArgs) Handles btnexport.Click
        Me.BindList(False, False)

        If grdProcesses.Visible Then
            grdProcesses.MasterTableView.ExportToExcel()
        ElseIf grdProcessSteps.Visible Then
            grdProcessSteps.MasterTableView.ExportToExcel()
        ElseIf grdRoles.Visible Then
            grdRoles.MasterTableView.ExportToExcel()
        ElseIf grdRoleUsers.Visible Then
            grdRoleUsers.MasterTableView.ExportToExcel()
        ElseIf grdUserRequests.Visible Then
            grdUserRequests.MasterTableView.ExportToExcel()
        ElseIf grdUsers.Visible Then
            grdUsers.MasterTableView.ExportToExcel()
        End If

    End Sub

    Private Sub grdProcesses_ExcelExportCellFormatting(sender As Object, e As Telerik.Web.UI.ExportCellFormattingEventArgs) Handles grdProcesses.ExportCellFormatting
        Dim cellDateTime As Date
        ' Empty cells and cells rendered as "&nbsp" are skipped. Only text that Date.TryParse
        ' accepts under the current culture is treated as a date.
        If Not (IsNothing(e.Cell) OrElse String.IsNullOrEmpty(e.Cell.Text.Trim)) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso Date.TryParse(e.Cell.Text, cellDateTime) Then
            ' Parsed dates are rewritten as year-month-day with 24-hour time, and the
            ' mso-number-format style tells Excel to treat the cell as a date.
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = cellDateTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    ''' <summary>
    ''' Same date handling as grdProcesses_ExcelExportCellFormatting; the other grids are exported
    ''' without it.
    ''' </summary>
    Private Sub grdProcessSteps_ExcelExportCellFormatting(sender As Object, e As Telerik.Web.UI.ExportCellFormattingEventArgs) Handles grdProcessSteps.ExportCellFormatting
        Dim cellDateTime As Date
        If Not (IsNothing(e.Cell) OrElse String.IsNullOrEmpty(e.Cell.Text.Trim)) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso Date.TryParse(e.Cell.Text, cellDateTime) Then
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            e.Cell.Text = cellDateTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

#End Region

End Class
