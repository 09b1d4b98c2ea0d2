' Offers up to three administrative batch tools over workflow processes: moving observers from a
' chosen access list onto a process's items, transferring step assignments from one user to
' another, and restarting a finished item at a chosen step. PrepareControls must run first. It
' loads the processes the current user manages, hides the control when none qualify, and binds
' that list into each requested panel. Observer moves go through a service that either finishes at
' once or returns an identifier that refreshTimer polls. User transfers run on a background task
' that writes its outcome into HttpRuntime.Cache, which refreshAssignTimer polls. Identifiers and
' the item picked for restart are kept in ViewState so they survive postbacks.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports dotless.Core.Loggers
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Globalization
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services

Partial Public Class ControlItem
    Inherits System.Web.UI.UserControl

#Region "Properties"
    ''' <summary>
    ''' Stays False until PrepareControls finds at least one manageable process; an unset ViewState
    ''' entry reads as False.
    ''' </summary>
    Friend Property IsActive As Boolean
        Get
            If ViewState("IsActive") Is Nothing Then Return False
            Return ViewState("IsActive")
        End Get
        Set(value As Boolean)
            ViewState.Add("IsActive", value)
        End Set
    End Property

#End Region

#Region "Observers Batch Operations"

    ''' <summary>
    ''' Identifier of an observer move still running on the service side; refreshTimer_Tick polls
    ''' with it, and an empty value makes each tick do nothing.
    ''' </summary>
    Private Property ObserverReassignIdentifier As String
        Get
            Return ViewState("ObserverReassignIdentifier")
        End Get
        Set(value As String)
            ViewState.Add("ObserverReassignIdentifier", value)
        End Set
    End Property

    ''' <summary>
    ''' Each flag opens one panel; with all three False the control hides itself without querying
    ''' any process.
    ''' </summary>
    Friend Sub PrepareControls(batchObservers As Boolean, batchAttach As Boolean, restartItem As Boolean)

        If Not batchObservers AndAlso Not batchAttach AndAlso Not restartItem Then
            Me.Visible = False
            Exit Sub
        End If


        ' Keeps only processes with Id above 1 whose Gestores roles include the current user; the
        ' same list feeds every panel's dropdown, so a process dropped here cannot be chosen in
        ' any tool.
        Dim processList = Services.Processo.List(0, True) _
                            .Where(Function(p) AccessManagement.Security.IsInRoles(p.Gestores) And p.Id > 1) _
                            .Select(Function(p) p).ToList()
        ' With no eligible process the whole control is hidden and marked inactive, and no panel
        ' is prepared.
        If processList Is Nothing OrElse Not processList.Any() Then
            IsActive = False
            Me.Visible = False
            Exit Sub
        End If

        IsActive = True


        If batchObservers Then
            PrepareObservers(processList)
        End If

        If batchAttach Then
            PrepareReassign(processList)
        End If

        If restartItem Then
            PrepareRestart(processList)
        End If

    End Sub

    ''' <summary>
    ''' The dropdown gets no "all processes" entry, unlike the transfer panel, so a concrete process
    ''' Id is always sent to the service.
    ''' </summary>
    Private Sub PrepareObservers(processList As IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.Processo))
        pnlObservers.Visible = True

        lblobserv.Text = MngGlossary.GetText("batchobservers")
        lblFilterobs.Text = MngGlossary.GetText("selprocess")
        lblcriacao.Text = MngGlossary.GetText("createdate")
        lblto.Text = MngGlossary.GetText("msgto")
        lblrole.Text = MngGlossary.GetText("attgroup")
        chkFinished.Text = MngGlossary.GetText("finisheditems")
        btnobserv.Text = MngGlossary.GetText("reassign")

        lblWaitMessage.Text = MngGlossary.GetText("executingobsupd")


        ddlFilterobs.DataTextField = "Nome"
        ddlFilterobs.DataValueField = "Id"
        ddlFilterobs.DataSource = processList
        ddlFilterobs.DataBind()

    End Sub

    Private Sub btnobserv_Click(sender As Object, e As EventArgs) Handles btnobserv.Click
        Try

            ' An access list is required; without one the user gets an alert and nothing is
            ' called.
            If String.IsNullOrWhiteSpace(listaAcesso.SelectedValues) Then
                ScriptManager.RegisterStartupScript(pnlObservers, GetType(String), "alerta", String.Format("alert('{0}');", MngGlossary.GetText("selacclist")), True)
                Exit Sub
            End If

            Dim datein As DateTime
            Dim dateout As DateTime

            ' An empty date box leaves the variable at the DateTime default (DateTime.MinValue).
            ' The end date gets 23:59:59 appended so the whole last day is inside the range: a day
            ' typed alone becomes that day at 23:59:59.
            If Not String.IsNullOrWhiteSpace(datefrom.Text) Then datein = CDate(datefrom.Text)
            If Not String.IsNullOrWhiteSpace(dateto.Text) Then dateout = CDate(dateto.Text & " 23:59:59")

            ' SelectedValue is the process Id, because the dropdown's DataValueField is "Id".
            Dim execResult As ItemReassignResult = Services.Configuration.Readers.ReassignObservers(CInt(ddlFilterobs.SelectedValue), listaAcesso.SelectedValues, chkFinished.Checked, datein, dateout)

            ' CompleteSuccess means the service already finished, and ReassignError means it
            ' failed; any other status is treated as still running and falls through to polling.
            If execResult.ExecutionStatus = ItemReassignResult.ExecStatus.CompleteSuccess Then
                ShowCompletedMessage(execResult)  'Execução síncrona e totalmente concluída
                Exit Sub

            ElseIf execResult.ExecutionStatus = ItemReassignResult.ExecStatus.ReassignError Then
                ShowErrorMsg()
                Exit Sub
            End If

            'Execução assíncrona
            ObserverReassignIdentifier = execResult.ExecIdentifier
            ' Swaps the input area for the wait message, starts polling and disables the button
            ' while the stored identifier is pending.
            phExecObs.Visible = False
            phWaitOBS.Visible = True
            refreshTimer.Enabled = True
            btnobserv.Enabled = False

        Catch ex As Exception
            ' Any exception, including a date text CDate cannot convert, is logged as an advisory
            ' monitoring event and answered with the generic error alert.
            Monitoring.Events.Raise(EventTypes.Advisory, "Observers Reassign", ex.ToString(), EventCodes.ObserversReassign, Nothing)
            ShowErrorMsg()

        End Try
    End Sub

    ''' <summary>
    ''' Statuses other than CompleteSuccess and ReassignError leave the timer running, so the next
    ''' tick asks the service again with the same identifier.
    ''' </summary>
    Private Sub refreshTimer_Tick(sender As Object, e As EventArgs) Handles refreshTimer.Tick
        If String.IsNullOrWhiteSpace(ObserverReassignIdentifier) Then Exit Sub

        Dim execResult = Services.Configuration.Readers.GetReassignResult(ObserverReassignIdentifier)
        If execResult.ExecutionStatus = ItemReassignResult.ExecStatus.CompleteSuccess Then
            ShowCompletedMessage(execResult)
            Exit Sub

        ElseIf execResult.ExecutionStatus = ItemReassignResult.ExecStatus.ReassignError Then
            ' On failure the inputs come back and the identifier is cleared, so later ticks stop
            ' at the first check.
            phExecObs.Visible = True
            phWaitOBS.Visible = False
            refreshTimer.Enabled = False
            btnobserv.Enabled = True
            ObserverReassignIdentifier = String.Empty
            ShowErrorMsg()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Resets every filter input, restores the idle layout and clears the identifier before
    ''' alerting, both for the synchronous path and the polled one.
    ''' </summary>
    Private Sub ShowCompletedMessage(execResult As ItemReassignResult)
        listaAcesso.SelectedValues = String.Empty
        datefrom.Text = String.Empty
        dateto.Text = String.Empty
        ddlFilterobs.ClearSelection()
        ddlFilterobs.SelectedIndex = 0
        chkFinished.Checked = False
        Dim updItemsText As String = MngGlossary.GetText("upditems")
        ' In VB this is a literal backslash followed by n; it becomes a line break only when the
        ' browser parses the alert string.
        Dim lineJump As String = "\n  "
        ' Placeholder {0} receives the line break, {1} the count of unfinished items and {2} the
        ' finished ones; with 3 open and 2 finished items the text gets 3 and 2.
        Dim updateMsg = String.Format(updItemsText, lineJump, execResult.Items.Where(Function(x) x.IsItemFinished = False).Count, execResult.Items.Where(Function(x) x.IsItemFinished = True).Count)

        phExecObs.Visible = True
        phWaitOBS.Visible = False
        refreshTimer.Enabled = False
        btnobserv.Enabled = True
        ObserverReassignIdentifier = String.Empty

        ScriptManager.RegisterStartupScript(pnlObservers, GetType(String), "alerta", String.Format("alert('{0}');", updateMsg), True)
    End Sub

    Private Sub ShowErrorMsg()
        ScriptManager.RegisterStartupScript(pnlObservers, GetType(String), "alerta", String.Format("alert('{0}');", MngGlossary.GetText("errobsattach")), True)
    End Sub
#End Region

#Region "Attach Batch Operations"
    ''' <summary>
    ''' GUID of the running background transfer; it is also the suffix of the cache key "REASSIGN_"
    ''' plus the GUID that the task writes and the timer reads.
    ''' </summary>
    Private Property ReassignIdentifier As String
        Get
            Return ViewState("ReassignIdentifier")
        End Get
        Set(value As String)
            ViewState.Add("ReassignIdentifier", value)
        End Set
    End Property


    Private Sub PrepareReassign(processList As IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.Processo))
        pnlReassign.Visible = True
        lblReassign.Text = MngGlossary.GetText("batchattach")
        lblFromUser.Text = MngGlossary.GetText("attfromuser")
        lblToUser.Text = MngGlossary.GetText("atttouser")
        btnAssign.Text = MngGlossary.GetText("reattach")
        lblprocess.Text = MngGlossary.GetText("selprocess")

        ddlprocess.DataTextField = "Nome"
        ddlprocess.DataValueField = "Id"
        ddlprocess.DataSource = processList
        ddlprocess.DataBind()
        ' The top entry "0" stands for all processes and reaches the background listing as
        ' ProcessId 0.
        ddlprocess.Items.Insert(0, New ListItem(MngGlossary.GetText("msgallprocesses"), "0"))

        usrFrom.Initialize()
        usrTo.Initialize()
    End Sub

    Private Sub btnAssign_Click(sender As Object, e As EventArgs) Handles btnAssign.Click

        ' Both users must be chosen and numeric, since their values are converted with CInt below.
        If String.IsNullOrWhiteSpace(usrFrom.SelectedValue) OrElse Not IsNumeric(usrFrom.SelectedValue) Then
            ScriptManager.RegisterStartupScript(pnlReassign, GetType(String), "alerta", String.Format("alert('{0}');", "Indicar um usuário de origem"), True)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(usrTo.SelectedValue) OrElse Not IsNumeric(usrTo.SelectedValue) Then
            ScriptManager.RegisterStartupScript(pnlReassign, GetType(String), "alerta", String.Format("alert('{0}');", "Indicar um usuário de destino"), True)
            Exit Sub
        End If

        ' Every value the task needs is read here on the request thread and captured in locals,
        ' because the task keeps running after this request has finished.
        Dim userFromId As Integer = CInt(usrFrom.SelectedValue)
        Dim userFromName As String = usrFrom.SelectedItem.Text
        Dim userToId As Integer = CInt(usrTo.SelectedValue)
        Dim userToName As String = usrTo.SelectedItem.Text
        Dim historyEvent As String = String.Format(MngGlossary.GetText("atthist"), userToName, UserInfoManager.CurrentUser.FullName)
        Dim processindx As Integer = CInt(ddlprocess.SelectedValue)
        Dim requester As Integer = UserInfoManager.CurrentUser.Id
        Dim message = MngGlossary.GetText("attresult")
        ' A fresh GUID per run keeps each run's cache entry apart from runs started on other
        ' pages.
        Dim execIdentifier As String = Guid.NewGuid.ToString

        ReassignIdentifier = execIdentifier

        ' The task is not awaited; the request returns at once and the outcome is visible only
        ' through the cache entry.
        Task.Run(
                    Sub()
                        Try
                            ' Lists all work items of the source user within the chosen process.
                            Dim processList = Listagens.AreadeTrabalho.List(New DrataVia.WFWorkflow.Objects.AreadeTrabalho.ListParameters() With {
                                                                                                                    .ListType = DrataVia.WFWorkflow.Objects.Constantes.ListType.All,
                                                                                                                    .ProcessId = processindx,
                                                                                                                    .CurrentUser = userFromId
                                                                                                                                        })
                            Dim result As Integer = 0
                            Dim execMessage As String

                            For Each item In processList
                                ' Items whose step cannot be loaded, or loads with Id 0, are
                                ' skipped and not counted.
                                Dim act As EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(CInt(item.EtapaItemId), Nothing)
                                If act Is Nothing Then Continue For
                                If act.Id = 0 Then Continue For

                                ' When the source user is the step's bound user, the step is
                                ' rebound and saved; otherwise UpdateEditor receives the step Id
                                ' and both user Ids.
                                If act.UsuVinculado = userFromId Then
                                    act.UsuVinculado = userToId
                                    Services.ItemProcesso.EtapaItem.Update(act)

                                Else
                                    Services.ItemProcesso.EtapaItem.UpdateEditor(act.Id, userFromId, userToId)
                                End If

                                ' Writes one history entry per handled step, attributed to the
                                ' requesting user, then counts the step.
                                Services.ItemWorkflow.Historico.Create(act, Services.ItemProcesso.GetInfo(act.ItemProcessoId), historyEvent, HistoryLogLevel.StepsTracking, ComponenteProcesso.Atividade, 0, 0, requester)
                                result += 1

                            Next
                            ' {0} is the number of handled steps, {1} the source name and {2} the
                            ' target name; four handled steps put 4 in {0}.
                            execMessage = String.Format(message, result, userFromName, userToName)
                            ' Absolute ten-minute expiry: an entry nobody polls within that time
                            ' disappears, and the timer then keeps finding nothing.
                            HttpRuntime.Cache.Insert("REASSIGN_" & execIdentifier, execMessage, Nothing, DateTime.Now.AddMinutes(10), System.Web.Caching.Cache.NoSlidingExpiration)


                        Catch ex As Exception
                            ' Any exception replaces the result with the "ERROR" marker; steps
                            ' updated before the exception are not reverted here.
                            HttpRuntime.Cache.Insert("REASSIGN_" & execIdentifier, "ERROR", Nothing, DateTime.Now.AddMinutes(10), System.Web.Caching.Cache.NoSlidingExpiration)
                        End Try

                    End Sub)

        ' Reuses the observer wait text and mirrors that panel's waiting layout.
        lblWaitReassignMessage.Text = MngGlossary.GetText("executingobsupd")
        phExecReassign.Visible = False
        phWaitReassign.Visible = True
        refreshAssignTimer.Enabled = True
        btnAssign.Enabled = False

    End Sub

    Private Sub refreshAssignTimer_Tick(sender As Object, e As EventArgs) Handles refreshAssignTimer.Tick
        If String.IsNullOrWhiteSpace(ReassignIdentifier) Then Exit Sub

        Dim execResultKey = "REASSIGN_" & ReassignIdentifier
        ' Until the task writes its entry the lookup returns Nothing and the tick simply waits.
        Dim execResult = HttpRuntime.Cache(execResultKey)
        If execResult Is Nothing Then Exit Sub

        ' The entry is removed before it is shown, so a result is reported only once.
        HttpRuntime.Cache.Remove(execResultKey)

        If CStr(execResult) = "ERROR" Then
            ShowReassignErrorMsg()
            Exit Sub

        Else
            ShowReassignCompletedMessage(CStr(execResult))
        End If
    End Sub

    ''' <summary>
    ''' Resets both user pickers and the process dropdown, restores the idle layout and clears the
    ''' identifier so polling stops.
    ''' </summary>
    Private Sub ShowReassignCompletedMessage(ByVal resultMessage As String)
        usrFrom.Initialize()
        usrTo.Initialize()
        ddlprocess.SelectedIndex = 0

        phExecReassign.Visible = True
        phWaitReassign.Visible = False
        refreshAssignTimer.Enabled = False
        btnAssign.Enabled = True
        ReassignIdentifier = String.Empty

        ' The message carries user names, so it is JavaScript-encoded before being placed inside
        ' the quoted alert.
        ScriptManager.RegisterStartupScript(pnlReassign, GetType(String), "OK", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(resultMessage)), True)
    End Sub
    Private Sub ShowReassignErrorMsg()
        phExecReassign.Visible = True
        phWaitReassign.Visible = False
        refreshAssignTimer.Enabled = False
        btnAssign.Enabled = True
        ReassignIdentifier = String.Empty
        ScriptManager.RegisterStartupScript(pnlReassign, GetType(String), "alerta", String.Format("alert('{0}');", MngGlossary.GetText("errobsattach")), True)
    End Sub
#End Region

#Region "Item Restart"
    ''' <summary>
    ''' Workflow item found by the last successful search; 0 means none, and btnRestart_Click
    ''' refuses to act on 0.
    ''' </summary>
    Private Property CurrentItemWorkflowId As Integer
        Get
            If ViewState("CurrentItemWorkflowId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("CurrentItemWorkflowId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("CurrentItemWorkflowId", value)
        End Set
    End Property
    ''' <summary>
    ''' Process instance of that item, set together with CurrentItemWorkflowId and reset to 0 by
    ''' DisableRestart.
    ''' </summary>
    Private Property CurrentItemProcessId As Integer
        Get
            If ViewState("CurrentItemProcessId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("CurrentItemProcessId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("CurrentItemProcessId", value)
        End Set
    End Property

    Private Sub PrepareRestart(processList As IEnumerable(Of Global.DrataVia.WFWorkflow.Objects.Processo))
        pnlRestart.Visible = True
        lblTitRestart.Text = MngGlossary.GetText("itemrestart")
        lblSelProcess.Text = MngGlossary.GetText("selprocess")
        lblfindItem.Text = MngGlossary.GetText("itemid")
        btnSearch.Text = MngGlossary.GetText("search")
        lblItemInfo.Text = MngGlossary.GetText("searchresult")
        lblSearchResult.Text = ""
        lblSelStep.Text = MngGlossary.GetText("selstep")
        btnRestart.Text = MngGlossary.GetText("rstitem")
        vlItemId.ErrorMessage = MngGlossary.GetText("errbadid")

        ' No "all processes" entry here: a restart needs one concrete process to look up the
        ' instance and its steps.
        ddlRstProcess.DataTextField = "Nome"
        ddlRstProcess.DataValueField = "Id"
        ddlRstProcess.DataSource = processList
        ddlRstProcess.DataBind()

        ' Restart stays disabled until a search succeeds.
        DisableRestart()

    End Sub

    '''<summary>
    ''' Procura infos do item, mas antes desabilita restart
    '''</summary>
    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' Each new search first drops the earlier selection, so a failed search leaves restart
        ' disabled.
        DisableRestart()
        Dim itemId As Integer = 0
        ' Empty or non-numeric text leaves itemId at 0, which the check below rejects with an
        ' alert.
        If Not String.IsNullOrWhiteSpace(txtItemId.Text) AndAlso IsNumeric(txtItemId.Text) Then
            itemId = CInt(txtItemId.Text)
        End If
        If itemId < 1 Then
            lblSearchResult.Text = String.Empty
            ScriptManager.RegisterStartupScript(pnlRestart, GetType(String), "alerta", String.Format("alert('{0}');", "Indicar o Id de um item."), True)
            Exit Sub
        End If

        Dim itmw As IWItemWorkflow = Services.ItemWorkflow.GetInfo(itemId, Nothing)
        If itmw Is Nothing OrElse itmw.Id = 0 Then
            lblSearchResult.Text = String.Format(MngGlossary.GetText("itemnfound"), txtItemId.Text)
            Exit Sub
        End If

        ' Takes the first instance of the item in the selected process; none found, or Id 0, means
        ' the item never ran there.
        Dim itp As IWItemProcesso = Services.ItemProcesso.List(itmw.Id, CInt(ddlRstProcess.SelectedValue)).FirstOrDefault
        If itp Is Nothing OrElse itp.Id = 0 Then
            lblSearchResult.Text = String.Format(MngGlossary.GetText("erritemproc"), itmw.Nome, ddlRstProcess.SelectedItem.Text)
            Exit Sub
        End If
        ' Only finished instances can be restarted; an active one just gets a message.
        If Not itp.Finalizado Then
            lblSearchResult.Text = String.Format(MngGlossary.GetText("erractiveitem"), itmw.Nome)
            Exit Sub
        End If
        lblSearchResult.Text = String.Format(MngGlossary.GetText("itemfinished"), itmw.Nome, ddlRstProcess.SelectedItem.Text, itp.DataFim.ToString)

        lblSelStep.Visible = True
        ddlSteps.Visible = True
        ddlSteps.DataTextField = "Nome"
        ddlSteps.DataValueField = "Id"
        ' Offers the steps of the selected process, with a "0" placeholder on top that
        ' btnRestart_Click rejects.
        ddlSteps.DataSource = Services.Processo.Configuration.Etapa.List(CInt(ddlRstProcess.SelectedValue))
        ddlSteps.DataBind()
        ddlSteps.Items.Insert(0, New ListItem(Glossary.GetText("msgselect", Nothing), "0"))

        ' Stored in ViewState so the restart click, a later postback, still knows which item was
        ' found.
        CurrentItemProcessId = itp.Id
        CurrentItemWorkflowId = itmw.Id

        btnRestart.Enabled = True
    End Sub

    Private Sub DisableRestart()
        btnRestart.Enabled = False
        lblSelStep.Visible = False
        ddlSteps.Visible = False
        CurrentItemProcessId = 0
        CurrentItemWorkflowId = 0
    End Sub

    Private Sub EnableRestart()
        btnRestart.Enabled = True
        lblSelStep.Visible = True
        ddlSteps.Visible = True
    End Sub

    Private Sub btnRestart_Click(sender As Object, e As EventArgs) Handles btnRestart.Click
        Dim resultado As String = Nothing

        ' Missing ids mean no successful search preceded the click.
        If CurrentItemWorkflowId = 0 OrElse CurrentItemProcessId = 0 Then
            resultado = MngGlossary.GetText("rstnoitem")
        ElseIf ddlSteps.SelectedValue = "0" Then
            ScriptManager.RegisterStartupScript(pnlRestart, GetType(String), "ITEMRESTART", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(MngGlossary.GetText("selstep"))), True)
            Exit Sub
        Else
            Try
                ' Reloads the instance and checks it is still finished, since it may have changed
                ' after the search.
                Dim itmp As IWItemProcesso = Services.ItemProcesso.GetInfo(CurrentItemProcessId)
                If Not itmp.Finalizado Then
                    resultado = String.Format(MngGlossary.GetText("rstactive"), itmp.Item.Nome)
                Else
                    Services.ItemProcesso.ReativaItemProcesso(CurrentItemProcessId)

                    ' Reloaded after reactivation so the move works on the instance's new state
                    ' rather than the stale copy.
                    itmp = Services.ItemProcesso.GetInfo(CurrentItemProcessId)
                    Try
                        Services.ItemProcesso.MoveItemParaEtapa(itmp, CInt(ddlSteps.SelectedValue), 0, UserInfoManager.CurrentUser.Id)
                        resultado = String.Format(MngGlossary.GetText("rstok"), itmp.Item.Nome)
                    Catch ex As Exception
                        ' A failed move reports the item and step; the reactivation done just
                        ' before is not undone here.
                        resultado = String.Format(MngGlossary.GetText("rststepf"), itmp.Item.Nome, ddlSteps.SelectedItem.Text)
                    End Try
                End If
            Catch ex As Exception
                resultado = MngGlossary.GetText("rsterr")
            End Try
        End If

        ' Every outcome except a missing step clears the search result, disables restart and
        ' alerts the encoded message.
        lblSearchResult.Text = String.Empty
        DisableRestart()
        ScriptManager.RegisterStartupScript(pnlRestart, GetType(String), "ITEMRESTART", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(resultado)), True)
    End Sub

#End Region

End Class
