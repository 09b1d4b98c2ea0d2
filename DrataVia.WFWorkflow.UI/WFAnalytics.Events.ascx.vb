' Drives the analytics page's interactive parts: binding repeater tiles, reacting to list-type,
' period and checkbox changes, keeping the breadcrumb and the filter dictionary, drawing SLA
' badges in grid rows, and running bulk delete, close and detach on the selected grid rows. Almost
' every handler first changes page state and then calls BindList(False, False) to rebuild the list
' from that state. The state includes CurrentItemType, CurrentBindDetails, ListFilters and the
' date pickers. Tile binding reads ListFilters through GetFilter to decide which tile is
' highlighted. Bulk actions go through ExecCommand, which checks each selected row, dispatches to
' the services or to FinalizaItem and DesvinculaItem, then clears the panel cache and rebinds.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Partial Public Class WFAnalytics
    Inherits ModuleFactory

#Region " Controls "
    ' Filtro de itens

#End Region


#Region "Properties"

    ' CurrentItemType and CurrentBindDetails are declared once, in WFAnalytics.Properties.aspx.vb.


#End Region

#Region " Binds "

    ''' <summary>
    ''' Seleciona uma tile
    ''' Marca quais estão selecionadas
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BindTiles(sender As Object, e As RepeaterItemEventArgs, linkFieldName As String, filterName As String, filtertitle As String)
        ' Only data rows are bound. Header, footer and separator rows have no ItemAgrupador behind
        ' them and are skipped.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim itemTile As Listagem.ItemAgrupador = e.Item.DataItem
            ' The link's CommandArgument carries the tile's Id, so the click handler can tell
            ' which group was chosen. CType is used here, so the link named by linkFieldName and
            ' lblItemCount must exist in every item template, or a NullReferenceException is
            ' raised.
            CType(e.Item.FindControl(linkFieldName), LinkButton).CommandArgument = itemTile.Id
            ' A Total of 12, for example, is shown as "[12]".
            CType(e.Item.FindControl("lblItemCount"), ITextControl).Text = String.Format("[{0}]", itemTile.Total)
            ' The watermark, name label and tile container are looked up with TryCast, so
            ' templates without them are simply not touched.
            Dim watermark As ITextControl = TryCast(e.Item.FindControl("lblWatermark"), ITextControl)
            If watermark IsNot Nothing Then
                watermark.Text = filtertitle
            End If
            Dim lblItemName As ITextControl = TryCast(e.Item.FindControl("lblitemname"), ITextControl)
            If lblItemName IsNot Nothing Then
                ' A blank or whitespace-only name is shown as "N/A" rather than left empty.
                If String.IsNullOrWhiteSpace(itemTile.Nome) Then
                    lblItemName.Text = "N/A"
                Else
                    lblItemName.Text = itemTile.Nome
                End If
            End If
            Dim tile As HtmlControls.HtmlGenericControl = TryCast(e.Item.FindControl("itemTile"), HtmlControls.HtmlGenericControl)
            If tile IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(itemTile.Color) Then
                    ' The tile gets its own background colour and a text colour from
                    ' GetContrastColor. A tile with no colour keeps whatever the stylesheet gives
                    ' it.
                    tile.Attributes.Add("style", $"background-color:{itemTile.Color};color:{GetContrastColor(itemTile.Color)};")
                End If

                ' The selected state comes from the ListFilters entry for filterName. With no
                ' entry, every tile is reset. When the stored value equals this tile's Id, the
                ' tile gets the "selected" class. Any other tile is reset.
                If GetFilter(filterName) Is Nothing Then
                    ResetTile(tile)
                ElseIf itemTile.Id = GetFilter(filterName) Then
                    Me.SelectTile(tile)
                Else
                    ResetTile(tile)
                End If


            End If
        End If
    End Sub

#End Region


#Region "Click events"

    ''' <summary>
    ''' Defines qual o tipo de lista
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub listType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Finally makes sure the list is rebound even if the sender cast fails. Any exception
        ' still propagates after BindList has run.
        Try
            ' The search box is cleared so that the new list type does not start out filtered by
            ' old search text.
            txtBusca.Text = String.Empty
            Dim lnk As LinkButton = sender
            ' IDs are compared in lower case, so "lnkProcess" matches "lnkprocess". An unmatched
            ' ID leaves the type and breadcrumb as they were, but the list is still rebound.
            Select Case lnk.ID.ToLower
                Case "lnkprocess"
                    Me.CurrentItemType = "PROCESSES"
                    ' The breadcrumb and drill-down details belong to the previous list type, so
                    ' both are cleared together with the type change.
                    ClearBreadcrumb()
                    Me.CurrentBindDetails = Nothing
                Case "lnkgroups"
                    Me.CurrentItemType = "GROUPS"
                    ClearBreadcrumb()
                    Me.CurrentBindDetails = Nothing
                Case "lnkusers"
                    Me.CurrentItemType = "USERS"
                    ClearBreadcrumb()
                    Me.CurrentBindDetails = Nothing
            End Select
        Finally
            BindList(False, False)
        End Try
    End Sub

    Public Sub chkitens_Changed(sender As Object, e As EventArgs)
        ' Each date-filter panel is shown only while its checkbox is ticked. The list is rebound
        ' after the visibility has been updated.
        pnlStarted.Visible = chkstarted.Checked
        pnlFinished.Visible = chkfinished.Checked

        BindList(False, False)
    End Sub

    Public Sub ddlPeriod_OnTextChanged(sender As Object, e As EventArgs)
        Dim selector As DropDownList = sender

        If selector IsNot Nothing Then
            ' One handler serves both period dropdowns. An ID containing "started" updates the
            ' started pickers and label; any other ID updates the finished ones.
            Dim isstarted As Boolean = selector.ID.ToLower.Contains("started")
            Dim selectedOption As String = selector.SelectedValue
            ' Visibility is refreshed before the switch so that moving to or away from the custom
            ' option shows or hides the pickers at once.
            ShowCustomDate()
            ' Both values start as Nothing. Any branch that does not assign them leaves the
            ' pickers below set to Nothing.
            Dim dateFrom, dateTo As Nullable(Of DateTime)
            Select Case selectedOption
                Case "thisweek"
                    ' DayOfWeek is 0 for Sunday, so weeks start on Sunday. On a Wednesday
                    ' (DayOfWeek 3), dateFrom is the previous Sunday at 00:00. dateTo is tomorrow
                    ' at midnight minus 1 ms, which is today at 23:59:59.999.
                    dateFrom = Date.Today.AddDays(-Date.Today.DayOfWeek)
                    dateTo = (Date.Today.AddDays(1)).AddMilliseconds(-1)
                Case "thismonth"
                    dateFrom = New Date(Date.Today.Year, Date.Today.Month, 1)
                    dateTo = (Date.Today.AddDays(1)).AddMilliseconds(-1)
                Case "thisyear"
                    dateFrom = New Date(Date.Today.Year, 1, 1)
                    dateTo = (Date.Today.AddDays(1)).AddMilliseconds(-1)
                Case "last7days"
                    ' dateFrom is midnight seven days back, so the range covers eight calendar
                    ' days including today. If today is the 15th, the range runs from the 8th to
                    ' the end of the 15th.
                    dateFrom = Date.Today.AddDays(-7)
                    dateTo = (Date.Today.AddDays(1)).AddMilliseconds(-1)
                Case "last30days"
                    dateFrom = Date.Today.AddDays(-30)
                    dateTo = (Date.Today.AddDays(1)).AddMilliseconds(-1)
                Case "lastmonth"
                    ' In March this gives February 1 at 00:00 through the last day of February at
                    ' 23:59:59.999. In January, AddMonths(-1) rolls back to December of the
                    ' previous year.
                    dateFrom = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1)
                    dateTo = New Date(Date.Today.Year, Date.Today.Month, 1).AddMilliseconds(-1)
                Case "lastweek"
                    ' The range runs from the Sunday before this week's Sunday through Saturday
                    ' 23:59:59.999, the last instant before this week began.
                    dateFrom = Date.Today.AddDays(-Date.Today.DayOfWeek).AddDays(-7)
                    dateTo = Date.Today.AddDays(-Date.Today.DayOfWeek).AddMilliseconds(-1)
                ' No dates are assigned here. Both values stay Nothing, the pickers' SelectedDate
                ' is set to Nothing below, and no interval label is written.
                Case "custom"
                    ShowCustomDate()
                ' Any unlisted value clears both interval labels, whichever dropdown changed.
                Case Else
                    dateFrom = Nothing
                    dateTo = Nothing
                    lblDtIntervalStarted.Text = String.Empty
                    lblDtIntervalFinished.Text = String.Empty
            End Select

            If isstarted Then
                datefromstarted.SelectedDate = dateFrom
                datetostarted.SelectedDate = dateTo

                ' The summary is written only when both ends exist. It shows dates only, through
                ' .Date, joined by the glossary word for "filterto".
                If dateFrom.HasValue AndAlso dateTo.HasValue Then
                    lblDtIntervalStarted.Text = String.Format("{0} {1} {2}", Library.DateTime.ToShortDate(dateFrom.Value.Date), MngGlossary.GetText("filterto"), Library.DateTime.ToShortDate(dateTo.Value.Date))
                End If
            Else
                datefromfinished.SelectedDate = dateFrom
                datetofinished.SelectedDate = dateTo

                If dateFrom.HasValue AndAlso dateTo.HasValue Then
                    lblDtIntervalFinished.Text = String.Format("{0} {1} {2}", Library.DateTime.ToShortDate(dateFrom.Value.Date), MngGlossary.GetText("filterto"), Library.DateTime.ToShortDate(dateTo.Value.Date))
                End If
            End If

            BindList(False, False)
        End If
    End Sub

    Private Sub ShowCustomDate()
        ' Index 8 in either dropdown is treated as the custom option, so this depends on the order
        ' of the dropdown items. The custom option shows the from/until pickers and hides the
        ' summary label; every other option does the reverse.
        Dim startedCustom As Boolean = ddlPeriodStarted.SelectedIndex = 8
        Dim finishedCustom As Boolean = ddlPeriodFinished.SelectedIndex = 8

        lblDtIntervalStarted.Visible = Not startedCustom
        lblDtIntervalFinished.Visible = Not finishedCustom

        lblFromStarted.Visible = startedCustom
        lblUntilStarted.Visible = startedCustom
        datefromstarted.Visible = startedCustom
        datetostarted.Visible = startedCustom

        lblFromFinished.Visible = finishedCustom
        lblUntilFinished.Visible = finishedCustom
        datefromfinished.Visible = finishedCustom
        datetofinished.Visible = finishedCustom
    End Sub

    Public Sub chkstarted_CheckedChanged(sender As Object, e As EventArgs) Handles chkstarted.CheckedChanged

    End Sub

    Public Sub chkfinished_CheckedChanged(sender As Object, e As EventArgs) Handles chkfinished.CheckedChanged

    End Sub

#End Region


#Region "Méotodos Auxiliares"

    ''' <summary>
    ''' Removes any dependencies from any previous selected items
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetDependentFilters()
        ' Clears the FIELD and MARKER listings through LimpaListagem.
        LimpaListagem("FIELD")
        LimpaListagem("MARKER")
    End Sub

    ''' <summary>
    ''' Returns the breadcrumb to its root: it hides the level 2 and level 3 links and spacers,
    ''' empties their texts and blanks both hidden level ids.
    ''' </summary>
    Private Sub ClearBreadcrumb()
        Me.lblLevel1.Text = String.Empty
        Me.lblLevel1Spacer.Visible = False
        Me.lnkLevel2.Visible = False
        Me.lnkLevel2.Text = String.Empty
        Me.lblLevel2Spacer.Visible = False
        Me.lnkLevel3.Visible = False
        Me.lnkLevel3.Text = String.Empty
        Me.hddLevel1Id.Value = String.Empty
        Me.hddLevel2Id.Value = String.Empty
    End Sub

    ''' <summary>
    ''' A Nothing argument leaves the breadcrumb as it is. Otherwise lnkLevel2 shows the glossary
    ''' text for Level1Name and posts Level2Name and Level1Id. lnkLevel3 shows Level2Name and stays
    ''' disabled unless Level3Name is present. In that case lnkLevel3 becomes clickable with
    ''' Level2Id, and lblLevel1 shows Level3Name.
    ''' </summary>
    Private Sub SetBreadcrumb(ByVal details As BindDetails)
        If details Is Nothing Then Exit Sub

        Me.lnkLevel2.Text = MngGlossary.GetText(details.Level1Name.ToLower)
        Me.lnkLevel2.Visible = True
        Me.lnkLevel2.CommandName = details.Level2Name
        Me.lnkLevel2.CommandArgument = details.Level1Id.ToString
        Me.hddLevel1Id.Value = details.Level1Id.ToString
        Me.lblLevel1Spacer.Visible = True

        Me.lnkLevel3.Text = details.Level2Name
        Me.lnkLevel3.Visible = True
        Me.lnkLevel3.Enabled = False
        If details.Level3Name IsNot Nothing Then
            Me.lblLevel2Spacer.Visible = True
            Me.lblLevel1.Text = details.Level3Name
            Me.lblLevel1.Visible = True
            Me.lnkLevel3.CommandName = details.Level3Name
            Me.lnkLevel3.CommandArgument = details.Level2Id.ToString
            Me.lnkLevel3.Enabled = True
            Me.hddLevel2Id.Value = details.Level2Id.ToString
        End If
    End Sub

    Private Function GetSLAColor(ByVal SLAId As Integer) As String
        ' An unknown SLA id falls back to the default SLA, so a colour is returned whenever a
        ' default is configured. GetSLAName below follows the same rule for the name.
        Dim infoSLA As Objects.EtapaSla = Services.Processo.Configuration.SLA.GetInfo(SLAId)
        If infoSLA Is Nothing Then
            infoSLA = Services.Processo.Configuration.SLA.GetDefault
        End If
        Return infoSLA.Cor
    End Function

    Private Function GetSLAName(ByVal SLAId As Integer) As String
        Dim infoSLA As Objects.EtapaSla = Services.Processo.Configuration.SLA.GetInfo(SLAId)
        If infoSLA Is Nothing Then
            infoSLA = Services.Processo.Configuration.SLA.GetDefault
        End If
        Return infoSLA.Nome
    End Function

    ''' <summary>
    ''' Picks the largest unit that applies. Days at 1 or more wins outright. Otherwise the time is
    ''' shown in hours, minutes or seconds when the total is strictly greater than 1, rounded by
    ''' CInt. For example, 90 minutes gives TotalHours 1.5, which becomes "2 horas". Exactly one
    ''' hour is not greater than 1, so it becomes "60 minutos". A negative span reads "SLA não
    ''' configurado", and anything from 0 to 1 second reads "sem tempo calculado".
    ''' </summary>
    Private Function GetTimeSpanText(ByVal time As TimeSpan, ByVal days As Integer, Optional lastLevel As Boolean = False, Optional islate As Boolean = False) As String
        Dim processed As Boolean = False
        Dim processedTime As String = String.Empty

        If days >= 1 Then
            processedTime = days.ToString + " dias"
            If lastLevel Then processed = True
        ElseIf time.TotalHours > 1 Then
            processedTime = CInt(time.TotalHours).ToString + " horas"
            If lastLevel Then processed = True
        ElseIf time.TotalMinutes > 1 Then
            processedTime = CInt(time.TotalMinutes).ToString + " minutos"
            If lastLevel Then processed = True
        ElseIf time.TotalSeconds > 1 Then
            processedTime = CInt(time.TotalSeconds).ToString + " segundos"
            If lastLevel Then processed = True
        ElseIf time.TotalSeconds < 0 Then
            processedTime = "SLA não configurado"
        Else
            processedTime = "sem tempo calculado"
        End If

        ' A suffix is added only when lastLevel is set and a unit was chosen. islate picks between
        ' "atrasado" and "para o atraso". The two fixed messages never get a suffix.
        If processed Then
            If islate Then
                Return processedTime + " atrasado"
            Else
                Return processedTime + " para o atraso"
            End If
        Else
            Return processedTime
        End If
    End Function

    ''' <summary>
    ''' True means the item is still running ("Em andamento"); False means it is finished.
    ''' </summary>
    Private Function GetStatusText(ByVal status As Boolean) As String
        If status Then
            Return "Em andamento"
        Else
            Return "Finalizado"
        End If
    End Function

    ' ListFilters is declared once, in WFAnalytics.Properties.aspx.vb.

    Private Sub SetFilter(name As String, value As String)
        ' The dictionary is created on first use. Passing Nothing for an existing key removes it.
        ' Passing Nothing for a new key stores Nothing, which GetFilter reports exactly like a
        ' missing key.
        If ListFilters Is Nothing Then ListFilters = New Dictionary(Of String, String)
        If ListFilters.ContainsKey(name) Then
            If value Is Nothing Then
                ListFilters.Remove(name)
            Else
                ListFilters(name) = value
            End If
        Else
            ListFilters.Add(name, value)
        End If
    End Sub

    Private Function GetFilter(name As String) As String
        ' Returns Nothing both when the dictionary has not been created yet and when the name is
        ' absent.
        If ListFilters Is Nothing OrElse Not ListFilters.ContainsKey(name) Then
            Return Nothing
        Else
            Return ListFilters(name)
        End If
    End Function

    Private Sub ResetTile(itemUL As HtmlControls.HtmlGenericControl)
        Dim currentClasses As String = itemUL.Attributes("class")
        If Not String.IsNullOrWhiteSpace(currentClasses) Then
            ' Replace removes the text "selected" wherever it occurs, and Trim drops the edge
            ' spaces left behind. For example, "tile selected" becomes "tile".
            currentClasses = currentClasses.Replace("selected", String.Empty).Trim
            itemUL.Attributes("class") = currentClasses
        End If
    End Sub

    Private Sub SelectTile(itemUL As HtmlControls.HtmlGenericControl)
        ' A missing class attribute is treated as empty. "tile" becomes "tile selected", and no
        ' class becomes just "selected".
        Dim currentClasses As String = If(itemUL.Attributes("class"), String.Empty)
        currentClasses = String.Format("{0} selected", currentClasses).Trim
        itemUL.Attributes("class") = currentClasses
    End Sub

#End Region


#Region "Visualisation and Actions buttons"

    ''' <summary>
    ''' For each SLA result, the badge panel "pnlBack-" plus the name is looked up; rows without
    ''' that panel are skipped. A colour without "#" is prefixed, so "FF0000" becomes "#FF0000". The
    ''' background is the same colour at 0.2 alpha, RGBA(255,0,0,.2), and the text is the full
    ''' colour. The panel's parent must be a GridTableCell or the cast throws.
    ''' </summary>
    Private Sub MakeSLAs(e As Telerik.Web.UI.GridItemEventArgs, slas As IEnumerable(Of Objects.Analytics.List.SLAResult), grid As RadGrid)
        For Each sla In slas
            Dim SLAPanel As Panel = CType(e.Item.FindControl("pnlBack-" + sla.Name), Panel)

            If SLAPanel IsNot Nothing Then
                If Not sla.Color.StartsWith("#") Then sla.Color = "#" + sla.Color
                Dim myColor As Drawing.Color = Drawing.ColorTranslator.FromHtml(sla.Color)

                SLAPanel.CssClass = "badge"

                SLAPanel.Attributes.Add("style", "background-color: " + RGBAConverter(myColor) + "; color: " + sla.Color + ";")

                Dim priorityLiteral As Literal = CType(SLAPanel.FindControl("lbl" + sla.Name), Literal)
                If priorityLiteral IsNot Nothing Then
                    ' CInt rounds the percentage, so 42.7 is shown as "43%".
                    priorityLiteral.Text = CInt(sla.Percentage).ToString + "%"
                End If

                CType(SLAPanel.Parent, GridTableCell).Attributes.Add("style", "position: relative;height: 50px;width: 150px")

                ' The second literal's name is the SLA name in upper case with spaces removed. "On
                ' Time" looks up "lblONTIME_Percentage", which receives the unrounded percentage.
                Dim nomePercentual As String = sla.Name.ToUpper.Replace(" ", "") + "_Percentage"
                Dim literalPercentual As Literal = CType(e.Item.FindControl("lbl" + nomePercentual), Literal)
                If literalPercentual IsNot Nothing Then
                    literalPercentual.Text = sla.Percentage
                End If


            End If
        Next
    End Sub

    Private Function RGBAConverter(c As Drawing.Color) As String
        ' Channels are written in decimal with a fixed alpha of .2, giving a light tint of the
        ' badge colour.
        Return "RGBA(" + c.R.ToString + "," + c.G.ToString + "," + c.B.ToString + ",.2)"
    End Function

    Private Sub btndelitems_Click(sender As Object, e As EventArgs) Handles btndelitems.Click
        ExecCommand("DELETE")
    End Sub

    Private Sub btnfinishitems_Click(sender As Object, e As EventArgs) Handles btnfinishitems.Click
        ExecCommand("CLOSE")
    End Sub

    Private Sub btndetach_Click(sender As Object, e As EventArgs) Handles btndetach.Click
        ExecCommand("DETACH")
    End Sub

    ''' <summary>
    ''' Works only on the rows selected in grdUserRequests. quantidade counts the selected rows and
    ''' qt counts the rows actually processed. Each row is committed as soon as it is handled, not
    ''' as a batch.
    ''' </summary>
    Private Sub ExecCommand(ByVal commandName As String)
        Try
            Dim qt As Integer = 0
            Dim quantidade As Integer = 0
            Dim grid As RadGrid = Nothing

            grid = grdUserRequests

            For Each i As GridItem In grid.SelectedItems
                quantidade += 1
                Dim hiddenitemid As HiddenField = i.FindControl("hiddenitemid")
                Dim hiddenetiid As HiddenField = i.FindControl("hiddenetiid")
                ' The hidden value carries a permission prefix that is stripped before
                ' decoding. "DEL_" allows delete, close and detach. "CLOSE_" allows close and
                ' detach only. The prefix comes back from the browser, so the item itself is
                ' checked too, as Requests_ItemDataBound decides when it writes DEL_: the current
                ' user owns it and it is not read-only.
                Dim itemWorkflowId As Integer = Library.Encryption.DecNumber(hiddenitemid.Value.Replace("DEL_", String.Empty).Replace("CLOSE_", String.Empty))
                Dim etapaItemId As Integer = Library.Encryption.DecNumber(hiddenetiid.Value.Replace("ETI_", String.Empty))
                Dim itemInfo As IWItemWorkflow = Services.ItemWorkflow.GetInfo(itemWorkflowId)
                ' Besides the prefix, the item must exist, be owned by the current user and not be
                ' read-only.
                Dim permitido As Boolean = itemInfo IsNot Nothing AndAlso itemInfo.UsuOwner = AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id AndAlso Not itemInfo.ReadOnly
                If commandName = "DELETE" Then
                    If hiddenitemid.Value.StartsWith("DEL_") AndAlso permitido Then
                        Services.ItemWorkflow.Delete(itemWorkflowId)
                        qt += 1
                    End If
                ElseIf commandName = "CLOSE" Then
                    If (hiddenitemid.Value.StartsWith("DEL_") OrElse hiddenitemid.Value.StartsWith("CLOSE_")) AndAlso permitido Then
                        FinalizaItem(itemWorkflowId)
                        qt += 1
                    End If
                ElseIf commandName = "DETACH" Then
                    If (hiddenitemid.Value.StartsWith("DEL_") OrElse hiddenitemid.Value.StartsWith("CLOSE_")) AndAlso permitido Then
                        DesvinculaItem(itemWorkflowId)
                        qt += 1
                    End If
                ElseIf commandName = "ATTACH" Then
                End If
            Next

            ' With nothing selected, the message is shown and the code still falls through to
            ' clear the cache and rebind. With rows selected but none allowed, for example 3
            ' selected and 0 processed, "noitemproc" is shown and the method returns without
            ' rebinding.
            If quantidade < 1 Then
                DisplayMessage(MngGlossary.GetText("noItemSelected"))
            Else
                If qt < 1 Then
                    DisplayMessage(MngGlossary.GetText("noitemproc"))
                    Exit Sub
                End If
            End If

            ' The cache is cleared before rebinding so that the list reflects the deleted, closed
            ' or detached items.
            Listagens.PainelControle.ClearCache()
            BindList(False, False)
        Catch ex As Exception
            Library.Trace.Write("ExecCommand", ex.ToString)
            DisplayMessage(MngGlossary.GetText("errcmdexec"))
            Listagens.PainelControle.ClearCache()
            BindList(False, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' For every process item of the workflow item, lists its step items and detaches each one
    ''' through Engine, passing the current user id from ValdaRex.Management.Settings.
    ''' </summary>
    Private Sub DesvinculaItem(itemWorkflowId As Integer)
        Dim itensProcesso As IEnumerable(Of IWItemProcesso) = Services.ItemProcesso.List(itemWorkflowId)

        If itensProcesso IsNot Nothing AndAlso itensProcesso.Any Then
            For Each itemProcess In itensProcesso
                Dim etapasItem As IEnumerable(Of EtapaItem) = Services.ItemProcesso.EtapaItem.List(itemProcess.Id, -1, False, 0, Nothing)

                For etapaIndex As Int32 = 0 To etapasItem.Count - 1
                    Engine.DesvinculaItem(etapasItem(etapaIndex).Id, ValdaRex.Management.Settings.CurrentUser.Id)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' For every process item, keeps the first step item, deletes all step items, marks the process
    ''' item finished and saves it, writes an "adminfinish" history entry, and then asks Engine to
    ''' finish the item with the Arquivar component.
    ''' </summary>
    Private Sub FinalizaItem(itemWorkflowId As Integer)
        ' Declared outside the loop and reset for each process item.
        Dim etapa As Objects.EtapaItem = Nothing

        Dim itensProcesso As IEnumerable(Of IWItemProcesso) = Services.ItemProcesso.List(itemWorkflowId)

        If itensProcesso IsNot Nothing AndAlso itensProcesso.Any Then
            For Each itemProcess In itensProcesso
                Library.Trace.Write("FinalizaItem", $"ItemProcesso {itemProcess.Id}")
                Dim etapasItem As IEnumerable(Of EtapaItem) = Services.ItemProcesso.EtapaItem.List(itemProcess.Id, -1, False, 0, Nothing)
                Dim oetapa As EtapaProcesso
                ' etapa is reset here so that a process item with no steps passes Nothing rather
                ' than the previous item's first step.
                etapa = Nothing

                For etapaIndex As Int32 = 0 To etapasItem.Count - 1

                    If etapaIndex = 0 Then
                        ' The first step is kept before the deletions so that its EtapaId can
                        ' still be used to look up the step configuration afterwards.
                        etapa = etapasItem(etapaIndex)
                    End If

                    Services.ItemProcesso.EtapaItem.Delete(etapasItem(etapaIndex).Id)
                Next

                itemProcess.Finalizado = True
                Services.ItemProcesso.Update(itemProcess)

                Services.ItemWorkflow.Historico.Create(Nothing,
                                              itemProcess,
                                              MngGlossary.GetText("adminfinish"),
                                              Objects.Constantes.HistoryLogLevel.Actions,
                                              Objects.Constantes.ComponenteProcesso.Nenhum,
                                              0,
                                              0,
                                              AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id)


                Dim oprocess As Objects.Processo = Services.Processo.GetInfo(itemProcess.ProcessoId)
                oetapa = Nothing
                ' With no step item, oetapa stays Nothing and the execution parameters carry
                ' Nothing for both the step and its configuration.
                If etapa IsNot Nothing Then oetapa = Services.Processo.Configuration.Etapa.GetInfo(etapa.EtapaId)
                Dim execParams As New Execucao.ExecParametros(New Execucao.ItemParametro(itemProcess, etapa, oprocess, oetapa),
                                                              Objects.Constantes.ComponenteProcesso.Arquivar, 0, False)
                Engine.FinalizaItem(execParams)
            Next
        End If
    End Sub

    Public Sub DisplayMessage(ByVal alertMessage As String)
        ' The message runs as a startup alert after the response. ScriptManager registers a given
        ' type and key pair once per request, so only the first "Error" alert of a request is
        ' shown.
        ScriptManager.RegisterStartupScript(pnlAreaTrabalho, pnlAreaTrabalho.GetType, "Error", $"alert('{alertMessage}');", True)
    End Sub

#End Region


#Region "Nested Types"

    ''' <summary>
    ''' holds user control state
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Partial Private Class AnalyticsState
        ''' <summary>
        ''' Holds the control's state as one object. Serializable lets the whole instance, including
        ''' the filter dictionary, be serialized along with the control's state.
        ''' </summary>
        Public Property BaseState As Object
        Public Property Inicializado As Boolean
        Public Property ItemConfig As Objects.Analytics.Configuracao
        Public Property CurrentItemType As String
        Public Property CurrentProcessId As Integer
        Public Property CurrentParentSelected As Integer
        Public Property SortField As String
        Public Property LastAction As String
        Public Property MostrarResumo As Boolean
        Public Property ListFilters As Dictionary(Of String, String)
    End Class

#End Region

End Class
