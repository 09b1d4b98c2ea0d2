' Builds an analytics list screen: InicializaFiltros sets up the search panels from the item
' configuration, and BindList reads the drill-down state, the sort state and the filter controls
' to pick one of six grids and fill it from ListAnalytics. Processes and groups drill from a top
' list to a second level and then to requests, while users go from the user list straight to their
' requests; the current position is held in CurrentBindDetails. A typed request number jumps
' straight to the requests grid. Before binding, PrepareSLAsColumns adds one template column per
' distinct SLA name in the results, and CheckItems shows the export button when rows came back.
Imports Telerik.Web.UI
Imports DrataVia.ServerControls
Imports DrataVia.BaseProviders
Imports DrataVia.WFWorkflow.Objects.Analytics
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services.Analytics
Imports DrataVia.WFWorkflow.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports DrataVia.Api
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.UI
Imports DrataVia.WFWorkflow.Domain

Partial Public Class WFAnalytics
    Inherits ModuleFactory

#Region "Variables"

#End Region

#Region "methods"

    ''' <summary>
    ''' Inicializa os filtros da tela de busca
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InicializaFiltros()
        ' Carrega o Tipo Lista caso exista um beanCriterio
        Try

            pnlBuscaSimples.Visible = ItemConfig.PermitirBuscaSimples
            pnlBuscaAvancada.Visible = ItemConfig.PermitirBuscaAvancada

            ' With both search modes disabled there is nothing more to set up, so the link, the
            ' toggle text and the CSS change below are skipped.
            If Not pnlBuscaSimples.Visible AndAlso Not pnlBuscaAvancada.Visible Then
                Return
            End If

            'permissoes de apresentacao
            lnkAvancada.Visible = ItemConfig.PermitirBuscaAvancada 'exibir link para busca avançada somente se o campo existir no administrativo e estiver marcado
            ' The toggle label joins icon markup with the glossary text for the "periodfilter"
            ' key.
            searchtoggle.Text = "<i data-feather='chevron-right'></i>" + Services.MngGlossary.GetText("periodfilter")

            'Mostrar filtros de busca avançada apenas se estiver configurado no administrativo
            If ItemConfig.PermitirBuscaAvancada AndAlso Not pnlBuscaSimples.Visible Then
                ' When the advanced search is the only one allowed, the "wabusca-avancada" class
                ' is removed from the advanced panel; with both modes on, the class stays.
                pnlBuscaAvancada.CssClass = pnlBuscaAvancada.CssClass.Replace("wabusca-avancada", String.Empty)
            End If

        Catch ex As Exception
            ' Errors are logged with only their message and not rethrown, so the page renders with
            ' whatever visibility was already set.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAnalytics.InicializaFiltros", ex.Message.ToString, Monitoring.EventCodes.BLLGeneralException)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Event handler entry point: calling BindList with no arguments discards the current sort and
    ''' keeps the typed name filter.
    ''' </summary>
    Public Sub CarregaLista(sender As Object, e As EventArgs)
        BindList()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch. keepSort preserves CurrentSortDetails, which is otherwise
    ''' cleared before querying. itemCommand blanks the typed name so a drill-down shows every item
    ''' of the new level, while a typed request number still applies.
    ''' </summary>
    Private Sub BindList(Optional keepSort As Boolean = False, Optional itemCommand As Boolean = False)

        Try
            ' Drill-down state is read once. Nothing means the top level of the current list type;
            ' otherwise its Level fields select the second level or the requests level.
            Dim bindDetails = Me.CurrentBindDetails

            If Not keepSort Then
                Me.CurrentSortDetails = Nothing
            End If

            ' listBound is set before any query runs, so it stays True even if the query below
            ' throws.
            listBound = True
            Dim parametros As ListParameters = GetFilterParams()

            ' All six grids are emptied and hidden first, and only the branch chosen below makes
            ' one visible again, so at most one grid shows after a bind.
            grdProcesses.DataSource = Nothing
            grdProcessSteps.DataSource = Nothing
            grdRoles.DataSource = Nothing
            grdRoleUsers.DataSource = Nothing
            grdUserRequests.DataSource = Nothing
            grdUsers.DataSource = Nothing

            grdProcesses.Visible = False
            grdProcessSteps.Visible = False
            grdRoles.Visible = False
            grdRoleUsers.Visible = False
            grdUserRequests.Visible = False
            grdUsers.Visible = False

            PreparaListagem()
            AjustaBotoes()
            ClearBreadcrumb()

            ' The SLA list type only reinitialises the listing types; no grid is bound for it
            ' here.
            If parametros.ListType = AnalyticsType.SLA Then
                InicializaTiposListagem()
            Else
                InicializaTiposListagem()

                'Verifica o filtro de aberto
                Dim includeActive As Boolean = Me.chkstarted.Checked
                'Verifica o filtro de encerrado
                Dim includeClosed As Boolean = Me.chkfinished.Checked

                ' Monta o filtro
                Dim execDateStart As DateTime? = New DateTime?
                ' Each "to" date is pushed to the last millisecond of the chosen day: a day picked
                ' as midnight becomes 23:59:59.999 of that same day, so items on the end day are
                ' included. A date stays Nothing when its checkbox is off or no day is picked.
                Dim execDateEnd As DateTime? = New DateTime?
                Dim closeDateStart As DateTime? = New DateTime?
                Dim closeDateEnd As DateTime? = New DateTime?

                'Obtem o valor do filtro iniciando
                If Me.chkstarted.Checked Then
                    'Obtem o valor do filtro iniciando De
                    If Me.datefromstarted.SelectedDate.HasValue Then execDateStart = Me.datefromstarted.SelectedDate.Value

                    'Obtem o valor do filtro iniciando Ate
                    If Me.datetostarted.SelectedDate.HasValue Then execDateEnd = Me.datetostarted.SelectedDate.Value.AddDays(1).AddMilliseconds(-1)
                End If

                'Obtem o valor do filtro encerrado
                If Me.chkfinished.Checked Then
                    'Obtem o valor do filtro encerrado De
                    If Me.datefromfinished.SelectedDate.HasValue Then closeDateStart = Me.datefromfinished.SelectedDate.Value

                    'Obtem o valor do filtro encerrado Ate
                    If Me.datetofinished.SelectedDate.HasValue Then closeDateEnd = Me.datetofinished.SelectedDate.Value.AddDays(1).AddMilliseconds(-1)
                End If

                Dim textoCriterio As String = Nothing
                ' Zero means no request number. Any positive value sends every list type straight
                ' to its requests grid through FindItems.
                Dim idCriterio As Integer = 0
                ' Numeric text is a request number and any other text is a name. Typing "0" or a
                ' negative number leaves both criteria empty, so the level is listed unfiltered.
                ' Numeric text with decimals or too large for an Integer is searched as a name.
                If txtBusca.Text IsNot Nothing AndAlso Not IsNumeric(txtBusca.Text) Then
                    textoCriterio = txtBusca.Text
                ElseIf txtBusca.Text IsNot Nothing AndAlso IsNumeric(txtBusca.Text) Then
                    ' Parsing as Double first lets the fraction and range checks run before CInt,
                    ' which would otherwise round a value like 12.5 or overflow on a very large
                    ' one. For example, "42" becomes idCriterio 42.
                    Dim valorBusca As Double = CDbl(txtBusca.Text)
                    If valorBusca <> Math.Truncate(valorBusca) OrElse valorBusca > Integer.MaxValue Then
                        textoCriterio = txtBusca.Text
                    ElseIf valorBusca > 0 Then
                        idCriterio = CInt(valorBusca)
                    End If
                End If
                If itemCommand Then
                    ' On an item command only the name filter is blanked; idCriterio keeps any
                    ' typed request number.
                    textoCriterio = String.Empty
                End If

                ' Each list type checks its branches in the same order: the top list when there is
                ' no drill-down and no number, then the second level, then requests. If
                ' bindDetails is set but none of its Level conditions match, no branch runs and
                ' every grid stays hidden.
                Select Case CurrentItemType()
                    Case "PROCESSES"
                        Dim selectedProcess As IEnumerable(Of List.ProcessItem)
                        If bindDetails Is Nothing AndAlso idCriterio = 0 Then
                            ' Every query starts ascending with no sort property. PrepareSort may
                            ' replace both from CurrentSortDetails before the values are passed to
                            ' ListAnalytics one by one.
                            Dim parms As New ProcessesParams() With {.Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                     .OrderbyAscending = True}
                            PrepareSort(parms)
                            selectedProcess = ListAnalytics.ListProcesses(parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.CurrentUserId)
                            ' SLA columns are built from the rows just fetched and before
                            ' DataBind, so the grid's columns match this result set.
                            PrepareSLAsColumns(selectedProcess, grdProcesses)

                            ' Only the processes grid ties its active and closed count columns to
                            ' the two status checkboxes.
                            grdProcesses.MasterTableView.Columns.FindByUniqueName("ACTIVEITEMSCOUNT").Visible = includeActive
                            grdProcesses.MasterTableView.Columns.FindByUniqueName("CLOSEDITEMSCOUNT").Visible = includeClosed
                            grdProcesses.DataBind()
                            grdProcesses.Visible = True
                            CheckItems(selectedProcess)

                        ElseIf idCriterio = 0 AndAlso bindDetails.Level2Name IsNot Nothing AndAlso bindDetails.Level3Name Is Nothing Then
                            ' etapas de um processo
                            Dim parms As New StepsParams() With {.ProcessId = bindDetails.Level1Id, .Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                 .OrderbyAscending = True}
                            PrepareSort(parms)
                            ' Second level: the steps of the process whose id is held in Level1Id.
                            Dim passosProcesso = ListAnalytics.ListSteps(parms.ProcessId, parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.CurrentUserId)
                            PrepareSLAsColumns(passosProcesso, grdProcessSteps)
                            grdProcessSteps.DataBind()
                            grdProcessSteps.Visible = True
                            SetBreadcrumb(bindDetails)
                            CheckItems(passosProcesso)

                        ElseIf idCriterio > 0 OrElse bindDetails.Level3Name IsNot Nothing Then
                            Dim requests As IEnumerable(Of List.ReqDetailItem) = Nothing
                            ' solicitacoes de uma etapa de processo
                            If idCriterio > 0 Then
                                ' A request number bypasses the drill-down, and neither the date
                                ' filters nor the status checkboxes are passed to FindItems.
                                requests = FindItems(idCriterio)
                            Else
                                Dim parms As New RequestsByStepParams() With {.StepId = bindDetails.Level2Id, .Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                   .OrderbyAscending = True}
                                PrepareSort(parms)
                                ' StepId comes from Level2Id, the step chosen at the second level.
                                ' MaximumRows and StartRowIndex are passed exactly as the
                                ' parameter object holds them.
                                requests = ListAnalytics.ListRequestsbyStep(parms.StepId, parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.MaximumRows, parms.StartRowIndex, parms.CurrentUserId)
                            End If

                            ' Request rows go through DoLastLevelSLASort rather than
                            ' PrepareSLAsColumns before binding.
                            DoLastLevelSLASort(requests, grdUserRequests)

                            grdUserRequests.DataBind()
                            grdUserRequests.Visible = True
                            SetBreadcrumb(bindDetails)
                            CheckItems(requests)
                        End If

                    Case "GROUPS"
                        Dim selectedProcess As IEnumerable(Of List.RoleItem)
                        If bindDetails Is Nothing AndAlso idCriterio = 0 Then
                            Dim parms As New RolesParams() With {.Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                     .OrderbyAscending = True}
                            PrepareSort(parms)
                            selectedProcess = ListAnalytics.ListRoles(parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.CurrentUserId)
                            PrepareSLAsColumns(selectedProcess, grdRoles)

                            grdRoles.DataBind()
                            grdRoles.Visible = True
                            CheckItems(selectedProcess)

                        ElseIf idCriterio = 0 AndAlso bindDetails.Level2Name IsNot Nothing AndAlso bindDetails.Level3Name Is Nothing Then
                            ' papeis de um grupo
                            Dim parms As New RoleUsersParams() With {.RoleId = bindDetails.Level1Id, .Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                 .OrderbyAscending = True}
                            PrepareSort(parms)
                            ' Second level of groups: the users of the role whose id is held in
                            ' Level1Id.
                            Dim processoRoleUsers = ListAnalytics.ListRoleUsers(parms.RoleId, parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.CurrentUserId)
                            PrepareSLAsColumns(processoRoleUsers, grdRoleUsers)
                            grdRoleUsers.DataBind()
                            grdRoleUsers.Visible = True
                            SetBreadcrumb(bindDetails)
                            CheckItems(processoRoleUsers)

                        ElseIf idCriterio > 0 OrElse bindDetails.Level3Name IsNot Nothing Then
                            Dim requests As IEnumerable(Of List.ReqDetailItem) = Nothing
                            ' solicitacoes de um usuario de um papel
                            If idCriterio > 0 Then
                                requests = FindItems(idCriterio)
                            Else
                                ' Role and user come from the two drill-down levels: Level1Id is
                                ' the role and Level2Id is the user.
                                Dim parms As New RequestsByUsersParams() With {.RoleId = bindDetails.Level1Id, .UserId = bindDetails.Level2Id, .Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                   .OrderbyAscending = True}
                                PrepareSort(parms)
                                requests = ListAnalytics.ListRequestsbyRoleUsers(parms.RoleId, parms.UserId, parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.MaximumRows, parms.StartRowIndex, parms.CurrentUserId)
                            End If

                            DoLastLevelSLASort(requests, grdUserRequests)

                            grdUserRequests.DataBind()
                            grdUserRequests.Visible = True
                            SetBreadcrumb(bindDetails)
                            CheckItems(requests)
                        End If

                    Case "USERS"
                        ' Users have only two levels, the user list and then that user's requests.
                        ' A Level3Name without a request number matches no branch here.
                        If bindDetails Is Nothing AndAlso idCriterio = 0 Then
                            Dim parms As New UsersParams() With {.Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                 .OrderbyAscending = True}
                            PrepareSort(parms)
                            Dim selectedProcess = ListAnalytics.ListUsers(parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.CurrentUserId)
                            PrepareSLAsColumns(selectedProcess, grdUsers)
                            grdUsers.DataBind()
                            grdUsers.Visible = True
                            CheckItems(selectedProcess)

                        ElseIf idCriterio > 0 OrElse (bindDetails.Level2Name IsNot Nothing AndAlso bindDetails.Level3Name Is Nothing) Then
                            ' solicitacoes de um usuario
                            Dim requests As IEnumerable(Of List.ReqDetailItem) = Nothing
                            If idCriterio > 0 Then
                                requests = FindItems(idCriterio)
                            Else
                                ' Here Level1Id is the user chosen from the top list, unlike the
                                ' groups branch, where it holds the role.
                                Dim parms As New RequestsByUsersParams() With {.UserId = bindDetails.Level1Id, .Name = textoCriterio, .IncludeActive = includeActive, .IncludeClosed = includeClosed, .ExecDateStart = execDateStart, .ExecdateEnd = execDateEnd, .CloseDateStart = closeDateStart, .CloseDateEnd = closeDateEnd,
                                                                   .OrderbyAscending = True}
                                PrepareSort(parms)
                                requests = ListAnalytics.ListRequestsbyUser(parms.UserId, parms.Name, parms.ExecDateStart, parms.ExecdateEnd, parms.CloseDateStart, parms.CloseDateEnd, parms.IncludeActive, parms.IncludeClosed, parms.OrderbyPropertyName, parms.OrderbyAscending, parms.MaximumRows, parms.StartRowIndex, parms.CurrentUserId)
                            End If

                            DoLastLevelSLASort(requests, grdUserRequests)

                            grdUserRequests.DataBind()
                            grdUserRequests.Visible = True
                            SetBreadcrumb(bindDetails)
                            CheckItems(requests)
                        End If

                End Select
            End If


        Catch ex As Exception
            ' Any failure while building filters or querying is logged and not rethrown; the grids
            ' hidden above stay hidden.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAnalytics.BindList", ex.Message.ToString, Monitoring.EventCodes.BLLGeneralException)
        End Try

    End Sub



    ''' <summary>
    ''' Only ever shows the export button. A Nothing or empty list leaves its visibility unchanged,
    ''' and it is never hidden here.
    ''' </summary>
    Private Sub CheckItems(ByRef list As IEnumerable(Of Object))
        If list IsNot Nothing AndAlso list.Any() Then
            btnexport.Visible = True
        End If
    End Sub

    Private Sub PrepareSort(ByRef p As ProcessesParams)
        ' Only a non-SLA sort changes the query order. Direction must also convert to True,
        ' meaning a non-zero enum value; otherwise the ascending default is kept.
        If CurrentSortDetails IsNot Nothing AndAlso Not CurrentSortDetails.SLASort AndAlso CurrentSortDetails.Direction Then
            p.OrderbyPropertyName = CurrentSortDetails.SortExpression
            ' OrderbyAscending is recomputed from Direction, so a descending sort sets it False.
            p.OrderbyAscending = CurrentSortDetails.Direction = SortDetails.SortDirection.Ascending

        End If
    End Sub

    ''' <summary>
    ''' Collects the distinct SLA names across all rows, keeps the first SLAResult seen for each
    ''' name, and adds one column per name in name order. Items are read late-bound through
    ''' SLAValues. Rows with no SLAValues and SLAs with no name are skipped. Example: rows with SLAs
    ''' {Resp, Close} and {Close} give the columns Close and then Resp.
    ''' </summary>
    Private Sub PrepareSLAsColumns(inicialList As IEnumerable(Of Object), ByRef grid As RadGrid)
        If inicialList IsNot Nothing AndAlso inicialList.Any() Then
            Dim SLAs = New List(Of List.SLAResult)
            For Each itm In inicialList
                If itm.SLAValues IsNot Nothing Then
                    For Each sla In itm.SLAValues
                        Dim asla As List.SLAResult = sla
                        ' This Name check guarantees that MakeSLAsColumns never receives a Nothing
                        ' name.
                        If asla IsNot Nothing AndAlso asla.Name IsNot Nothing AndAlso Not SLAs.Where(Function(x) x.Name = asla.Name).Any() Then
                            SLAs.Add(asla)
                        End If
                    Next
                End If
            Next
            SLAs = SLAs.OrderBy(Function(x) x.Name).ToList() 'order by SLA Name

            MakeSLAsColumns(SLAs, grid)

            ' DoSLASort runs only when the list has rows, and only after the columns exist.
            DoSLASort(inicialList, grid)
        End If

    End Sub

    'Create SLA Columns
    Private Sub MakeSLAsColumns(SLAs As IEnumerable(Of List.SLAResult), ByRef grid As RadGrid)

        ' Each column's key is the SLA name in upper case with spaces removed: "First Response"
        ' gives the UniqueName FIRSTRESPONSE and the SortExpression sevira_FIRSTRESPONSE. Names
        ' that differ only by case or spaces share a key, so the later one replaces the earlier.
        If SLAs IsNot Nothing Then
            For Each sla In SLAs
                Dim aName = sla.Name.ToUpper().Replace(" ", "")
                ' The header appends an HTML character reference and carries the glossary tooltip
                ' for "slaprocessinfo". Each cell is rendered by an SlaTemplate for this SLA name.
                Dim newCol As New Telerik.Web.UI.GridTemplateColumn With {
            .HeaderText = sla.Name & " &#9432", .ItemTemplate = New SlaTemplate(sla.Name), .UniqueName = aName, .SortExpression = "sevira_" + aName,
            .HeaderTooltip = Services.MngGlossary.GetText("slaprocessinfo")
        }
                newCol.HeaderStyle.CssClass = "sla"

                'apply the column definitions to the grid
                Try
                    ' A column with the same key, from an earlier bind of this grid, is removed
                    ' before the new one is added, so repeated binds do not stack duplicate SLA
                    ' columns.
                    Dim existingColumn As GridColumn = grid.MasterTableView.Columns.FindByUniqueName(aName)
                    If existingColumn Is Nothing Then
                        grid.MasterTableView.Columns.Add(newCol)
                    Else
                        grid.MasterTableView.Columns.Remove(existingColumn)
                        grid.MasterTableView.Columns.Add(newCol)
                    End If
                Catch ex As Exception
                    ' If the lookup or the removal throws, the column is still added, without the
                    ' duplicate check.
                    grid.MasterTableView.Columns.Add(newCol)
                End Try

            Next
        End If
    End Sub

End Class
