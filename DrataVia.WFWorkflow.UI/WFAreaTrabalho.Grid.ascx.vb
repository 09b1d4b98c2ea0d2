' Builds each row of the work-area grid from an Integration.Listagem.Item: row click handlers,
' hidden ids, decision lists, attach and tag buttons, attachment, history and package links, SLA
' colour panels, child grouping icons and the priority editor. The result depends on
' CurrentItemType and on which grid columns are visible. The DeletableItemIds list in ViewState is
' filled while rows are bound and checked again in btndelete_Click, so a row can be deleted only
' if it was bound as the current user's own non-read-only item. Paging and sorting update the grid
' state and rebind with BindList(False). Export binds with BindList(True), hides the interactive
' columns and sends the grid to Excel, where ExportCellFormatting rewrites date-like cells.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.AccessManagement.AdvancedManagement.UserInfoManager
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Controls.WebPartUserCustomization
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.GlobalizationDef
Imports DrataVia.ValdaRex.ValueObjects.WebAttributes
Imports Integration = DrataVia.WFWorkflow.Objects

Partial Public Class WFAreaTrabalho
    Inherits ModuleFactory

    ''' <summary>
    ''' Runs once per bound grid item; header, footer and pager items are skipped, and every other
    ''' item type is treated as a data row whose DataItem is cast to Listagem.Item.
    ''' </summary>
    Private Sub grdListagem_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdListagem.ItemDataBound
        Dim item As Integration.Listagem.Item
        If Not e.Item.ItemType = GridItemType.Header And
            Not e.Item.ItemType = GridItemType.Footer And
            Not e.Item.ItemType = GridItemType.Pager Then
            item = CType(e.Item.DataItem, Integration.Listagem.Item)
            Dim LnkLoadStr As String = String.Empty
            Dim EditLinkStr As String = String.Empty
            Dim HistoryLinkStr As String = String.Empty
            Dim AttachmentLinkStr As String = String.Empty
            Dim ClickAvoidInputs As String = String.Empty
            ' Chooses the client call that opens the item: INBOX uses ProcessItem keyed by the
            ' encrypted EtapaItemId, while MYITEMS and OBSERVERS use LoadItem with the workflow
            ' id, process id and an encrypted list tag. Any other CurrentItemType leaves
            ' LnkLoadStr empty, so every link derived from it is empty as well.
            Select Case CurrentItemType
                Case "INBOX"
                    LnkLoadStr = String.Format("javascript:ProcessItem('{0}','{1}'%LOADITEM%);",
                                                            Encryption.EncNumber(CType(item.EtapaItemId, Integer)),
                                                            Encryption.EncNumber(LorvavexLoader.GetConfigId))
                Case "MYITEMS"
                    LnkLoadStr = String.Format("javascript:LoadItem('{0}','{1}','{2}','{3}'%LOADITEM%);",
                                               Encryption.EncNumber(item.ItemWorkflowId),
                                               Encryption.EncNumber(item.IdProcesso),
                                               Encryption.EncQueryStr("MYPROCESSES"),
                                               Encryption.EncNumber(LorvavexLoader.GetConfigId))
                Case "OBSERVERS"
                    LnkLoadStr = String.Format("javascript:LoadItem('{0}','{1}','{2}','{3}'%LOADITEM%);",
                                               Encryption.EncNumber(item.ItemWorkflowId),
                                               Encryption.EncNumber(item.IdProcesso),
                                               Encryption.EncQueryStr("OBSERVERS"),
                                               Encryption.EncNumber(LorvavexLoader.GetConfigId))
            End Select
            ' Example: "javascript:LoadItem('a','b','c','d'%LOADITEM%);" becomes "...'d');" for
            ' editing, "...'d', 'ATTACHMENTS');" for attachments and "...'d', 'HISTORY');" for
            ' history.
            EditLinkStr = LnkLoadStr.Replace("%LOADITEM%", String.Empty)
            AttachmentLinkStr = LnkLoadStr.Replace("%LOADITEM%", ", 'ATTACHMENTS'")
            HistoryLinkStr = LnkLoadStr.Replace("%LOADITEM%", ", 'HISTORY'")
            ' Removes the "javascript:" prefix and every ";" to get an arrow-function body, so
            ' "javascript:ProcessItem('x','y');" becomes "mobileClickAvoidInputs(event,
            ' ()=>ProcessItem('x','y'))".
            ClickAvoidInputs = String.Format("mobileClickAvoidInputs(event, ()=>{0})", EditLinkStr.Replace(";", String.Empty).Replace("javascript:", String.Empty))
            e.Item.Attributes.Add("onMouseEnter", "this.style.cursor='pointer';")
            ' A double-click opens the item directly, while a single click goes through
            ' mobileClickAvoidInputs with the same call.
            e.Item.Attributes.Add("onDblClick", EditLinkStr)
            e.Item.Attributes.Add("onClick", ClickAvoidInputs)
            Dim tempLink As HyperLink = e.Item.FindControl("itemLink")
            If Not tempLink Is Nothing Then
                tempLink.Text = item.NomeItem
                tempLink.NavigateUrl = EditLinkStr
            End If

            Dim tempHidden As HiddenField = e.Item.FindControl("hiddenitemid")
            ' The owner and not-read-only test decides deletability. Matching rows are recorded in
            ' DeletableItemIds and get a "DEL_" hidden value; all others are removed from the list
            ' and get "LST_". btndelete_Click relies on both the prefix and the list.
            If item.OwnerId = UserInfoManager.CurrentUser.Id And Not item.ReadOnly Then
                ' The list persists in ViewState across postbacks, so this check stops the same
                ' row from being added again each time it is rebound.
                If Not DeletableItemIds.Contains(item.ItemWorkflowId) Then
                    DeletableItemIds.Add(item.ItemWorkflowId)
                End If
                If Not tempHidden Is Nothing Then
                    tempHidden.Value = "DEL_" & Encryption.EncNumber(item.ItemWorkflowId)
                End If
            Else
                ' List.Remove does nothing when the id is absent. It also drops an id that was
                ' deletable in an earlier binding but no longer is.
                DeletableItemIds.Remove(item.ItemWorkflowId)
                If Not tempHidden Is Nothing Then
                    tempHidden.Value = "LST_" & Encryption.EncNumber(item.ItemWorkflowId)
                End If
                If Not grdListagem.Columns.FindByUniqueName("DECISOES").Visible Then
                    e.Item.Cells(2).Controls(0).Visible = False
                End If
            End If
            ' ddlPrioridade_Changed reads this hidden field to find which process item the row's
            ' priority dropdown belongs to.
            CType(e.Item.FindControl("hidItemProcessId"), HiddenField).Value = Encryption.EncNumber(item.ItemProcessoId)
            If grdListagem.Columns.FindByUniqueName("DECISOES").Visible Then
                Dim tempdrop As DropDownList = e.Item.FindControl("lstdecisoes")
                ' Gives each row's dropdown its own validation group built from the step item id,
                ' for example "IT:42".
                tempdrop.ValidationGroup = "IT:" & item.EtapaItemId
                ' Each decision key becomes the option value and the looked-up entry becomes its
                ' text. With no decisions, the dropdown is hidden below.
                For Each d As String In item.Decisoes.Keys
                    tempdrop.Items.Add(New ListItem(item.Decisoes(CType(d, Integer)),
                                                  d))
                Next
                tempdrop.CssClass = "decisoes-select"
                tempdrop.Width = System.Web.UI.WebControls.Unit.Percentage(100)
                If tempdrop.Items.Count = 0 Then
                    tempdrop.Visible = False
                End If
            End If
            If grdListagem.Columns.FindByUniqueName("USERATTACH").Visible Then
                Dim btnAttach As ImageButton = e.Item.FindControl("btnattach")
                ' Attachment state is decided by comparing the row's Responsavel text with the
                ' current user's full name. A match offers DETACH with the "on" icon; anything
                ' else offers ATTACH with the "off" icon.
                If item.Responsavel = UserInfoManager.CurrentUser.FullName Then
                    btnAttach.CommandName = "DETACH"
                    btnAttach.CommandArgument = item.EtapaItemId
                    btnAttach.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Process/Images/attach-on.png"
                    btnAttach.ToolTip = "Desvincular o item"
                Else
                    btnAttach.CommandName = "ATTACH"
                    btnAttach.CommandArgument = item.EtapaItemId
                    btnAttach.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Process/Images/attach-off.png"
                    btnAttach.ToolTip = "Vincular ao item"
                End If
            End If
            If grdListagem.Columns.FindByUniqueName("USERTAG").Visible Then
                Dim btnTag As ImageButton = e.Item.FindControl("btntag")
                ' A UserPriority above zero counts as tagged and offers REMOVETAG. Zero or a
                ' negative value offers ADDTAG.
                If item.UserPriority > 0 Then
                    btnTag.CommandName = "REMOVETAG"
                    btnTag.CommandArgument = item.EtapaItemId
                    btnTag.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Process/Images/tag-on.png"
                    btnTag.ToolTip = Services.MngGlossary.GetText("tagremimportant")
                Else
                    btnTag.CommandName = "ADDTAG"
                    btnTag.CommandArgument = item.EtapaItemId
                    btnTag.ImageUrl = ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFResources/Process/Images/tag-off.png"
                    btnTag.ToolTip = Services.MngGlossary.GetText("tagimportant")
                End If
            End If

            If grdListagem.Columns.FindByUniqueName("LINKANEXOS").Visible Then
                Dim btnAttachments As ImageButton = e.Item.FindControl("btnAttachments")
                If Not btnAttachments Is Nothing Then
                    ' The attachment button stays visible only when the workflow item has at least
                    ' one attachment. This makes two service calls for each bound row.
                    If Services.ItemWorkflow.Anexo.Count(Services.ItemWorkflow.GetInfo(item.ItemWorkflowId, Nothing)) > 0 Then
                        btnAttachments.Attributes.Add("onClick", AttachmentLinkStr)
                        btnAttachments.ToolTip = Services.MngGlossary.GetText("attachments")
                    Else
                        btnAttachments.Visible = False
                    End If
                End If
            End If

            If grdListagem.Columns.FindByUniqueName("LINKHISTORICO").Visible Then
                Dim btnHistory As ImageButton = e.Item.FindControl("btnHistory")
                If Not btnHistory Is Nothing Then
                    btnHistory.Attributes.Add("onClick", HistoryLinkStr)
                    btnHistory.ToolTip = Services.MngGlossary.GetText("history")
                End If
            End If

            If grdListagem.Columns.FindByUniqueName("LINKPACOTE").Visible Then
                Dim pckglink As HyperLink = e.Item.FindControl("lnkPackage")
                If Not pckglink Is Nothing Then
                    ' The package link is hidden by default and shown only for a finished item
                    ' whose package file exists at the mapped server path.
                    pckglink.Visible = False
                    If item.Finalizado Then
                        Dim processPackagePath As String = Services.ItemWorkflow.GetPackagePath(item.ItemWorkflowId, False)
                        If Files.FileExists(Server.MapPath(processPackagePath)) Then
                            ' The download link combines the package path, a fixed GUID, a source
                            ' context and the expiry date returned by the attachment service.
                            pckglink.NavigateUrl = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(
                                Services.ItemWorkflow.GetPackagePath(item.ItemWorkflowId, False),
                                New Guid("17876C8B-9924-4DC0-A6CE-AF28AB250CFE"),
                                New Providers.FileDownloadSourceContext With {
                                .ItemId = item.ItemWorkflowId,
                                .ContentId = If(Integer.TryParse(ID, Nothing), New Integer?(CInt(ID)), Nothing)
                            },
                                Services.ItemWorkflow.Anexo.GetDownloadExpireDate(),
                                "")
                            pckglink.Visible = True
                        End If
                    End If
                End If
            End If

            If grdListagem.Columns.FindByUniqueName("SLAETAPA").Visible Then
                Dim tempLiteral As Label = e.Item.FindControl("lblNomeSLAEtapa")
                If Not tempLiteral Is Nothing Then
                    tempLiteral.Text = GetSLAName(item.SLAEtapa)
                End If
                Dim tempPanel As Panel = e.Item.FindControl("pnlSLAEtapa")
                ' Every colour comes from GetSLAColor. For "#FF0000" the background and
                ' --sla-color are "#FF0000", --sla-bg is "RGBA(255,0,0,.2)" and the text colour
                ' comes from GetContrastColor. Each call repeats the SLA lookup.
                tempPanel.Attributes.Add("style", String.Format("width:100%;height:100%;text-align:center;color:{0};background-color:{1};--sla-color:{2};--sla-bg:{3};--sla-contrast-color:{4};", GetContrastColor(GetSLAColor(item.SLAEtapa)), GetSLAColor(item.SLAEtapa), GetSLAColor(item.SLAEtapa), RGBAConverter(Drawing.ColorTranslator.FromHtml(GetSLAColor(item.SLAEtapa))), GetContrastColor(GetSLAColor(item.SLAEtapa))))
                tempLiteral.ForeColor = Drawing.ColorTranslator.FromHtml(GetSLAColor(item.SLAEtapa))
                ' Fixes the cell height at 20 pixels. The cast requires the panel's direct parent
                ' to be a GridTableCell.
                CType(tempPanel.Parent, GridTableCell).Height = Web.UI.WebControls.Unit.Pixel(20)
            End If

            If grdListagem.Columns.FindByUniqueName("SLAPROCESSO").Visible Then
                Dim tempLiteral As Label = e.Item.FindControl("lblNomeSLAProc")
                If Not tempLiteral Is Nothing Then
                    tempLiteral.Text = GetSLAName(item.SLAProcesso)
                End If
                Dim tempPanel As Panel = e.Item.FindControl("pnlSLAProcesso")
                tempPanel.Attributes.Add("style", String.Format("width:100%;height:100%;text-align:center;color:{0};background-color:{1};--sla-color:{2};--sla-bg:{3};--sla-contrast-color:{4};", GetContrastColor(GetSLAColor(item.SLAProcesso)), GetSLAColor(item.SLAProcesso), GetSLAColor(item.SLAProcesso), RGBAConverter(Drawing.ColorTranslator.FromHtml(GetSLAColor(item.SLAProcesso))), GetContrastColor(GetSLAColor(item.SLAProcesso))))
                tempLiteral.ForeColor = Drawing.ColorTranslator.FromHtml(GetSLAColor(item.SLAProcesso))
                CType(tempPanel.Parent, GridTableCell).Height = Web.UI.WebControls.Unit.Pixel(20)
            End If

            ' When items are grouped by origin, the child button has three visible states, and the
            ' order of the tests matters. The selected parent (CurrentParentSelected = item id)
            ' gets the collapse icon with HIDECHILDREN, even if it is also in parentIds. Other
            ' parents get the expand icon with SHOWCHILDREN. Children of the selected parent get a
            ' disabled child icon. All other rows hide the button.
            If ItemConfig.AgruparOrigem Then
                Dim lnkchildren As ImageButton = e.Item.FindControl("btnchild")
                If CurrentParentSelected <> 0 AndAlso CurrentParentSelected = item.ItemWorkflowId Then
                    lnkchildren.Visible = True
                    lnkchildren.ImageUrl = "/WFResources/Process/Images/less.png"
                    lnkchildren.CommandName = "HIDECHILDREN"
                    lnkchildren.CommandArgument = item.ItemWorkflowId.ToString
                ElseIf parentIds IsNot Nothing AndAlso parentIds.Contains(item.ItemWorkflowId) Then
                    lnkchildren.Visible = True
                    lnkchildren.ImageUrl = "/WFResources/Process/Images/more.png"
                    lnkchildren.CommandName = "SHOWCHILDREN"
                    lnkchildren.CommandArgument = item.ItemWorkflowId.ToString
                ElseIf CurrentParentSelected <> 0 AndAlso item.ItemOrigem = CurrentParentSelected Then
                    lnkchildren.Visible = True
                    lnkchildren.ImageUrl = "/WFResources/Process/Images/child.png"
                    lnkchildren.Enabled = False
                Else
                    lnkchildren.Visible = False
                End If
            End If

            Dim Responsavel As Label = e.Item.FindControl("lblResponsavel")
            If Not Responsavel Is Nothing Then
                ' "N/A" marks an unassigned item. Its label shows the "notattached" text only when
                ' EtapaItemId is non-blank and its integer value is non-zero, because that value
                ' is converted to Boolean.
                If Not item.Responsavel = "N/A" Then
                    Responsavel.Text = item.Responsavel
                Else
                    Responsavel.Text = String.Empty
                    If Not String.IsNullOrWhiteSpace(item.EtapaItemId) AndAlso CInt(item.EtapaItemId) Then
                        Responsavel.Text = Services.MngGlossary.GetText("notattached")

                        If ItemConfig.PossiveisExecutores AndAlso
                           Not String.IsNullOrWhiteSpace(Responsavel.ClientID) Then
                            ' Records the label's client id with "ItemId|EtapaItemId", for example
                            ' "15|42", in _targets when possible executors are enabled.
                            _targets.Add(New KeyValuePair(Of String, String)(Responsavel.ClientID, String.Format("{0}|{1}", item.ItemId, item.EtapaItemId)))
                        End If
                    End If
                End If
            End If

            Dim prioridadeLabel As Label = e.Item.FindControl("lblPrioridade")
            Dim prioridadeList As DropDownList = e.Item.FindControl("ddlPrioridade")
            ' Priority can be edited only in INBOX with PermitirTrocaPrioridadeInbox, or in
            ' OBSERVERS with PermitirTrocaPrioridadeObs. PrioridadeInt must match a Valor in the
            ' bound list, because DropDownList throws ArgumentOutOfRangeException for an unknown
            ' SelectedValue.
            If (ItemConfig.PermitirTrocaPrioridadeInbox AndAlso CurrentItemType = "INBOX") OrElse
                (ItemConfig.PermitirTrocaPrioridadeObs AndAlso CurrentItemType = "OBSERVERS") Then
                prioridadeLabel.Visible = False
                prioridadeList.DataTextField = "Titulo"
                prioridadeList.DataValueField = "Valor"
                prioridadeList.DataSource = Services.Configuration.Prioridade.List
                prioridadeList.DataBind()
                prioridadeList.SelectedValue = item.PrioridadeInt.ToString
                prioridadeList.Visible = True
            Else
                prioridadeLabel.Text = item.Prioridade
                prioridadeLabel.Visible = True
                prioridadeList.Visible = False
            End If

            ' Runs after all built-in columns are filled, so column providers see the row in its
            ' final state.
            LoadItemColumnProviderContents(CurrentItemType, item, e)
        End If
    End Sub

    ''' <summary>
    ''' Finds the row through the dropdown's NamingContainer, decrypts the process id from
    ''' hidItemProcessId, loads the process item, sets its Prioridade from the selected value and
    ''' saves it. The grid is not rebound here.
    ''' </summary>
    Public Sub ddlPrioridade_Changed(sender As Object, e As EventArgs)
        Dim mylist As DropDownList = CType(sender, DropDownList)
        Dim itemprocess As Integration.Interfaces.IWItemProcesso =
            Services.ItemProcesso.GetInfo(Encryption.DecNumber(CType(CType(mylist.NamingContainer, GridDataItem).FindControl("hidItemProcessId"), HiddenField).Value))
        itemprocess.Prioridade = CInt(mylist.SelectedValue)
        Services.ItemProcesso.Update(itemprocess)
    End Sub

    ''' <summary>
    ''' Uses the default SLA whenever GetInfo returns Nothing, so unknown ids still get a colour.
    ''' </summary>
    Private Function GetSLAColor(ByVal SLAId As Integer) As String
        Dim sla As Integration.EtapaSla = Services.Processo.Configuration.SLA.GetInfo(SLAId)
        If sla Is Nothing Then
            sla = Services.Processo.Configuration.SLA.GetDefault
        End If
        Return sla.Cor
    End Function

    ''' <summary>
    ''' Creates the list lazily and stores it in ViewState on first access. Every later call returns
    ''' that same instance, so Add and Remove change the stored list directly, and the ids survive
    ''' postbacks.
    ''' </summary>
    Private ReadOnly Property DeletableItemIds As List(Of Integer)
        Get
            Dim ids As List(Of Integer) = TryCast(ViewState("DeletableItemIds"), List(Of Integer))
            If ids Is Nothing Then
                ids = New List(Of Integer)
                ViewState("DeletableItemIds") = ids
            End If
            Return ids
        End Get
    End Property

    ''' <summary>
    ''' Keeps the red, green and blue channels and fixes the alpha at .2, ignoring the input alpha.
    ''' Color(0,128,255) gives "RGBA(0,128,255,.2)".
    ''' </summary>
    Private Function RGBAConverter(c As Drawing.Color) As String
        Return "RGBA(" & c.R.ToString() & "," & c.G.ToString() & "," & c.B.ToString() & ",.2)"
    End Function

    ''' <summary>
    ''' Uses the same fallback to the default SLA as GetSLAColor.
    ''' </summary>
    Private Function GetSLAName(ByVal SLAId As Integer) As String
        Dim sla As Integration.EtapaSla = Services.Processo.Configuration.SLA.GetInfo(SLAId)
        If sla Is Nothing Then
            sla = Services.Processo.Configuration.SLA.GetDefault
        End If
        Return sla.Nome
    End Function

    ''' <summary>
    ''' Hides all action buttons first and then re-enables them from configuration. If anything
    ''' throws, the error is raised to Monitoring and the buttons already hidden stay hidden.
    ''' </summary>
    Private Sub AjustaBotoes()
        Try
            btndelete.Visible = False
            btnexecute.Visible = False
            btnexport.Visible = False
            btnexportHistory.Visible = False
            ' The customize link appears only when selection is allowed and at least one field is
            ' optional.
            lnkCustomizar.Visible = ItemConfig.PermitirSelecao _
                                    And ItemConfig.Campos.Where(Function(c As Integration.AreadeTrabalho.CampoListagem) c.Opcional) _
                                    .Select(Function(c As Integration.AreadeTrabalho.CampoListagem) c).Any
            ' Items holds the rows of the current page, so export, delete and batch execute appear
            ' only when this page has rows. Delete never appears for OBSERVERS, and batch execute
            ' appears only for INBOX.
            If grdListagem.Items.Count > 0 Then
                btnexport.Visible = ItemConfig.PermitirExportacao
                ' History export also needs the "Lorvavex.AllowHistoryDownload" setting, which is
                ' treated as False when it is missing.
                btnexportHistory.Visible = ItemConfig.PermitirExportacaoHistorico And Library.Settings.GetSetting(Of Boolean)("Lorvavex.AllowHistoryDownload", False)
                If ItemConfig.PermitirExclusao AndAlso CurrentItemType <> "OBSERVERS" Then btndelete.Visible = True
                If ItemConfig.HabilitarLote AndAlso CurrentItemType = "INBOX" Then btnexecute.Visible = True
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFAreaTrabalho.AjustaBotoes", ex.Message.ToString(), Monitoring.EventCodes.WFPage_AjustaBotoes, Nothing)
        End Try
    End Sub

    Private Sub grdListagem_PageIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridPageChangedEventArgs) Handles grdListagem.PageIndexChanged
        grdListagem.CurrentPageIndex = e.NewPageIndex
        BindList(False)
    End Sub

    ''' <summary>
    ''' Sorting returns to the first page. Ascending gives "Expr:ASC", and any other order,
    ''' including None, gives "Expr:DESC".
    ''' </summary>
    Private Sub grdListagem_SortCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridSortCommandEventArgs) Handles grdListagem.SortCommand
        grdListagem.CurrentPageIndex = 0
        If e.NewSortOrder = GridSortOrder.Ascending Then
            SortField = e.SortExpression & ":ASC"
        Else
            SortField = e.SortExpression & ":DESC"
        End If
        BindList(False)
    End Sub

    Private Sub grdListagem_ExcelExportCellFormatting(ByVal sender As Object, ByVal e As Telerik.Web.UI.ExportCellFormattingEventArgs) Handles grdListagem.ExportCellFormatting
        Dim dateTime As Date
        ' Any cell text that parses as a date in the current culture is rewritten, not only
        ' true date columns. Cells starting with "&nbsp" are skipped.
        If Not String.IsNullOrEmpty(e.Cell?.Text.Trim) AndAlso Not e.Cell.Text.StartsWith("&nbsp") AndAlso Date.TryParse(e.Cell.Text, dateTime) Then
            'MS Excel format
            e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
            'LibreOffice format
            e.Cell.Text = dateTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub

    Private Sub btnexport_Click(sender As Object, e As EventArgs) Handles btnexport.Click
        BindList(True)
        ' Hides the interactive columns so they do not appear in the exported sheet. Export runs
        ' only when the grid has rows.
        grdListagem.Columns.FindByUniqueName("MARKER").Visible = False
        grdListagem.Columns.FindByUniqueName("USERTAG").Visible = False
        grdListagem.Columns.FindByUniqueName("USERATTACH").Visible = False
        grdListagem.Columns.FindByUniqueName("LINKANEXOS").Visible = False
        grdListagem.Columns.FindByUniqueName("LINKHISTORICO").Visible = False
        grdListagem.Columns.FindByUniqueName("LINKPACOTE").Visible = False
        grdListagem.Columns.FindByUniqueName("DECISOES").Visible = False
        If grdListagem.Items.Count > 0 Then grdListagem.MasterTableView.ExportToExcel()
    End Sub

    ''' <summary>
    ''' Processes each selected row. A "DEL_" prefix is not enough on its own: the decrypted id must
    ''' also be in DeletableItemIds, which was filled during binding.
    ''' </summary>
    Private Sub btndelete_Click(sender As Object, e As EventArgs) Handles btndelete.Click
        Dim delcount As Integer = 0
        Dim canceldelIDS As String = ""
        For Each it As GridItem In grdListagem.SelectedItems
            Dim idstring As String = CType(it.FindControl("hiddenitemid"), HiddenField).Value
            If idstring.StartsWith("DEL_") AndAlso
                DeletableItemIds.Contains(CInt(Encryption.DecNumber(idstring.Replace("DEL_", "")))) Then
                Services.ItemWorkflow.Delete(Encryption.DecNumber(idstring.Replace("DEL_", "")))
                delcount += 1
            Else
                If canceldelIDS <> "" Then canceldelIDS = canceldelIDS & ", "
                ' Strips either prefix before decrypting, so the refused ids form a plain list
                ' such as "12, 15".
                canceldelIDS = canceldelIDS & Encryption.DecNumber(idstring.Replace("DEL_", "").Replace("LST_", ""))
            End If
        Next
        ' A comma means more than one id was refused, which selects the plural message "errdelpl".
        ' A single id uses "errdel".
        If canceldelIDS.IndexOf(",") <> -1 Then
            ScriptManager.RegisterStartupScript(pnlAreaTrabalho, pnlAreaTrabalho.GetType(), "ErrorMsg", "alert('" & String.Format(Services.MngGlossary.GetText("errdelpl"), canceldelIDS) & "')", True)
        ElseIf canceldelIDS <> "" Then
            ScriptManager.RegisterStartupScript(pnlAreaTrabalho, pnlAreaTrabalho.GetType(), "ErrorMsg", "alert('" & String.Format(Services.MngGlossary.GetText("errdel"), canceldelIDS) & "')", True)
        End If
        ' Refreshes the lists only when at least one item was deleted. The script key includes the
        ' control ID, so each instance registers its own refresh script.
        If delcount > 0 Then ScriptManager.RegisterStartupScript(pnlAreaTrabalho, GetType(String), String.Format("RefreshListDel{0}", ID), "RefreshLists();", True)
    End Sub
End Class
