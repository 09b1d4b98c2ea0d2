' Lists the workflow processes of the selected portal area in a Telerik grid and lets
' administrators add, edit, import, export, restore, document and delete them. Page_Load checks
' the license and admin access. Client script wires the toolbar links to dialogs and to postbacks
' that carry a command in PostBackHidden. Each row click stores the row's encrypted id in the
' client variable MySelectedItem, which the toolbar functions read. Pages_LoadComplete settles the
' area from portalpicker and binds the grid unless BindList already ran in this request.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.UI
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ResourceAccess
Imports DrataVia
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.AccessManagement
Imports Newtonsoft.Json

Public Class Processos
  Inherits System.Web.UI.Page

  ''' <summary>
  ''' Set by BindList so Pages_LoadComplete does not bind a second time. The page object is rebuilt
  ''' on every request, so this starts False each time.
  ''' </summary>
  Private itemBound As Boolean = False

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Without the feature license, a security event is raised and the user is sent to
    ' AccessDenied.htm under the application root. Exit Sub stops the rest of the load.
    If Not SELVILOR.License.Manager.IsFeatureLicensed("1812EFD9-98E8-4059-AFBD-47F3752C25C7") Then
      Monitoring.Events.Raise(Monitoring.EventTypes.Security, "WFWorkflow Runtime", "License not found for WFWorkflow Design", Monitoring.EventCodes.Security.SecureResourceAccessDenied)
      Response.Redirect(String.Format("{0}AccessDenied.htm", AppSettings.Paths.Root))
      Exit Sub
    End If

    ' First load: access check, labels, client script, then the first bind. A delete postback
    ' repeats the access check before acting. Any other non-blank hidden value, such as one set by
    ' the refresh link, only rebinds.
    If Not IsPostBack Then
      ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Processos.aspx")
      TrataRegionalization()
      InicializaScripts()
      BindList()
    ElseIf PostBackHidden.Value.StartsWith("DEL") Then
      ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Processos.aspx")
      ' The hidden value holds a command prefix followed by the encrypted row id. The decrypted
      ' number goes to DeleteItem, which ignores 0.
      DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", String.Empty)))
    ElseIf PostBackHidden.Value.Trim() <> String.Empty Then
      BindList()
    End If
    ' Runs on every request, so the title and Enter-to-search apply after postbacks too.
    Page.Title = Services.MngGlossary.GetText("procs")
    Form.DefaultButton = btnbuscar.UniqueID
  End Sub

  Private Sub TrataRegionalization()

    ' Formatting with String.Empty fills the glossary text's placeholder with nothing.
    lnkadd.Text = String.Format(Glossary.GetText("add"), String.Empty)
    lnkpreview.Text = String.Format(Glossary.GetText("edit"), String.Empty)
    lnkdownload.Text = Services.MngGlossary.GetText("export")
    lnkupload.Text = String.Format(Services.MngGlossary.GetText("import"), String.Empty)
    lnkRestore.Text = String.Format(Services.MngGlossary.GetText("restore"), String.Empty)
    lnkdelete.Text = String.Format(Glossary.GetText("delete"), String.Empty)
    lnkrefresh.Text = Glossary.GetText("refresh")
    lnkExport.Text = Glossary.GetText("export")
    btnbuscar.Text = String.Format(Glossary.GetText("search"), String.Empty)
    
    grdProcesso.PagerStyle.PagerTextFormat = Services.MngGlossary.GetText("pagertext")
    grdProcesso.SortingSettings.SortToolTip = Services.MngGlossary.GetText("clicksort")
    grdProcesso.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), Services.MngGlossary.GetText("process").ToLower)

    ' The indexes must follow the column order in the grid markup. Column 0 holds the status icons
    ' and gets no header.
    grdProcesso.Columns(0).HeaderText = String.Empty
    grdProcesso.Columns(1).HeaderText = Glossary.GetText("id")
    grdProcesso.Columns(2).HeaderText = Glossary.GetText("name")
    grdProcesso.Columns(3).HeaderText = Services.MngGlossary.GetText("active")
    grdProcesso.Columns(4).HeaderText = Services.MngGlossary.GetText("lastpublish")
    grdProcesso.Columns(5).HeaderText = Services.MngGlossary.GetText("dtalter")
    grdProcesso.Columns(6).HeaderText = Services.MngGlossary.GetText("usualter")
    grdProcesso.Columns(7).HeaderText = Services.MngGlossary.GetText("managers")

    lblName.Text = Glossary.GetText("name")
    lnkdocument.Text = Services.MngGlossary.GetText("docum")
    lnkdocument.ToolTip = Services.MngGlossary.GetText("prdocum")

  End Sub

  Private Sub InicializaScripts()
    lnkdelete.NavigateUrl = "javascript:CheckDelete();"
    lnkadd.NavigateUrl = "javascript:ShowNewForm();"
    lnkpreview.NavigateUrl = "javascript:OpenDrawing();"
    lnkrefresh.NavigateUrl = "javascript:postBackHiddenField('" + PostBackHidden.ClientID + "');"
    lnkupload.NavigateUrl = "javascript:ShowImportForm();"
    lnkdownload.NavigateUrl = "javascript:ShowExportForm();"
    lnkdocument.NavigateUrl = "javascript:ShowDocumentForm();"
    lnkRestore.NavigateUrl = "javascript:ShowRestoreForm();"

    ' The designer window fills the available screen less a margin, and falls back to 800x600. For
    ' example, an available 1920x1040 gives 1900x960.
    Dim javascript As String = "var ww = 800; var wh=600; if(screen){ww = screen.availWidth-20; wh=screen.availHeight-80;}"
    ' Every dialog function reads the encrypted area id from the SelectedAreaId hidden field. The
    ' functions that need a row check that MySelectedItem is not 0 and show the 'selectitem'
    ' message otherwise.
    javascript += "function ShowNewForm() {var hiddenField = $get('" + SelectedAreaId.ClientID + "'); var pd = window.open(""ProcessoDesign.aspx?AREAID="" + hiddenField.value, 'zuridesigner','resizable=1,directories=0,toolbar=0,scrollbars=0,status=0,menubar=0,location=0,top=0,left=0,width=' + ww + ',height=' + wh); pd.focus();}" + vbCrLf
    javascript += "function ShowImportForm() {var hiddenField = $get('" + SelectedAreaId.ClientID + "');window.radopen(""ProcessoImport.aspx?AREAID=""+hiddenField.value, ""ImportDialog"",800,600);}" + vbCrLf
    javascript += "function ShowRestoreForm() {var hiddenField = $get('" + SelectedAreaId.ClientID + "');if (MySelectedItem!=0){window.radopen(""ProcessoRestore.aspx?AREAID=""+hiddenField.value+""&ID=""+MySelectedItem, ""ImportDialog"",800,600);}else{alert('" + Services.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
    javascript += "function ShowExportForm(){var hiddenField = $get('" + SelectedAreaId.ClientID + "');if (MySelectedItem!=0){var oWnd =window.radopen(""ProcessoExport.aspx?AREAID="" + hiddenField.value + ""&Id="" + MySelectedItem, ""ExportDialog"",800,600);oWnd.Maximize();}else{alert('" + Services.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
    javascript += "function ShowDocumentForm(){var hiddenField = $get('" + SelectedAreaId.ClientID + "');if (MySelectedItem!=0){window.open('ProcessDocument.aspx?ID=' + MySelectedItem, 'ProcessDocumentation').focus();}else{alert('" + Services.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
    javascript += "function OpenDrawing(){var hiddenField = $get('" + SelectedAreaId.ClientID + "');if (MySelectedItem!=0){window.open(""ProcessoDesign.aspx?AREAID="" + hiddenField.value + ""&Id="" + MySelectedItem, 'zuridesigner','resizable=1,directories=0,toolbar=0,scrollbars=0,status=0,menubar=0,location=0,top=0,left=0,width=' + ww + ',height=' + wh);}else{alert('" + Services.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
    ' After confirmation, the delete postback is sent through the PostBackHidden client ID, which
    ' Page_Load then reads.
    javascript += "function CheckDelete(){if (MySelectedItem!=0){if (confirm('" + String.Format(Glossary.GetText("msgsurem"), Services.MngGlossary.GetText("process").ToLower) + "')){postBackDelete('" + PostBackHidden.ClientID + "')}" & ";}else{alert('" + Services.MngGlossary.GetText("selectitem") + "');}}" + vbCrLf
    javascript += "function refreshGrid(){postBackHiddenField('" + PostBackHidden.ClientID + "');}"
    Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "PageScripts", javascript, True)

  End Sub

  Protected Sub imgExport_Click(sender As Object, e As EventArgs) Handles lnkExport.Click
    ' Column 4 (last publish) is made visible before the export so that it appears in the
    ' spreadsheet. No export runs when the grid has no rows.
    grdProcesso.Columns(4).Visible = True
    If grdProcesso.Items.Count > 0 Then grdProcesso.MasterTableView.ExportToExcel()
  End Sub

  Private Sub grdProcesso_ExcelExportCellFormatting(ByVal sender As Object, ByVal e As ExportCellFormattingEventArgs) Handles grdProcesso.ExportCellFormatting

    Dim dateEval As System.DateTime
    ' A null cell gives Nothing, which counts as empty. Empty grid cells render as &nbsp and are
    ' skipped.
    If Not String.IsNullOrEmpty(e.Cell?.Text.Trim()) AndAlso Not e.Cell.Text.StartsWith("&nbsp") Then

      ' Cell text that parses as a date under the current culture is rewritten in year-month-day
      ' order. An mso-number-format style is added so that Excel reads the cell as a date.
      If System.DateTime.TryParse(e.Cell.Text, dateEval) Then
        e.Cell.Style("mso-number-format") = "yyyy-MM-dd hh:mm:ss"
        e.Cell.Text = dateEval.ToString("yyyy-MM-dd HH:mm:ss")
      End If
    End If
  End Sub

  Private Sub DeleteItem(ItemId As Integer)
    If ItemId <> 0 Then
      Try
        Services.Processo.Delete(ItemId)
        ' When the deleted row was the only one on a later page, the grid moves back one page. For
        ' example, page index 2 with one row becomes 1, so the rebind does not show an empty page.
        If grdProcesso.Items.Count = 1 And grdProcesso.CurrentPageIndex > 0 Then grdProcesso.CurrentPageIndex -= 1
        BindList()
        ' Clearing the command stops a later postback from repeating the delete.
        PostBackHidden.Value = String.Empty
      Catch ex As Exception
        ' A failure is reported with a client alert registered on the updateform panel, and the
        ' grid stays as it was.
        ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" + Globalization.Glossary.GetText("errdelete") + "')", True)
      End Try
    End If
  End Sub

  Private Sub grdProcesso_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdProcesso.ItemDataBound
    If TypeOf e.Item Is GridDataItem And e.Item.DataItem IsNot Nothing Then

      ' The rows are ListObject instances, which inherit Processo, so this cast works.
      Dim processoItem As Objects.Processo = CType(e.Item.DataItem, Objects.Processo)
      ' The onclick stores the encrypted id that the toolbar functions pass on to the dialogs. A
      ' double-click opens the designer for that row.
      e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" + Encryption.EncNumber(processoItem.Id) + "';")
      e.Item.Attributes.Add("onDblClick", "return OpenDrawing();")

      Dim imgPublished As Image = DirectCast(e.Item.FindControl("imgPublished"), Image)
      If imgPublished IsNot Nothing Then
        If processoItem.Ativo Then
          imgPublished.ImageUrl = String.Format("{0}WFResources/process/images/published.png", AppSettings.Paths.Root)
          imgPublished.ToolTip = Services.MngGlossary.GetText("published")
        Else
          imgPublished.ImageUrl = String.Format("{0}WFResources/process/images/npublished.png", AppSettings.Paths.Root)
          imgPublished.ToolTip = "* " & Services.MngGlossary.GetText("npublished")
        End If
      End If

      Dim imgManagersNotConfigred As Image = DirectCast(e.Item.FindControl("imgManagersNotConfigured"), Image)
      ' A process counts as having managers when Gestores resolves to at least one user id.
      Dim hasManagersChain As Boolean = AccessManagement.Security.GetUserIds(processoItem.Gestores).Count > 0
      If imgManagersNotConfigred IsNot Nothing Then
        ' An active process without managers shows the warning icon. An inactive one without
        ' managers hides that icon and adds the note to the publish tooltip. When managers exist,
        ' the icon keeps its markup state.
        If processoItem.Ativo AndAlso Not hasManagersChain Then
          imgManagersNotConfigred.Visible = True
          imgManagersNotConfigred.ImageUrl = String.Format("{0}WFResources/process/images/npublished.png", AppSettings.Paths.Root)
          imgManagersNotConfigred.ToolTip = "* " & Services.MngGlossary.GetText("managersnotconfigured")
        ElseIf Not hasManagersChain Then
          imgManagersNotConfigred.Visible = False
          imgManagersNotConfigred.ToolTip = String.Empty
          imgPublished.ToolTip &= $"{vbCrLf}* {Services.MngGlossary.GetText("managersnotconfigured")}"
        End If
      End If

      ' The variable is reused for the edit-mode icon, which is visible only while the process is
      ' in edit mode.
      imgPublished = DirectCast(e.Item.FindControl("imgEdicao"), Image)
      If imgPublished IsNot Nothing Then
        imgPublished.Visible = processoItem.Edicao
        imgPublished.ToolTip = Services.MngGlossary.GetText("editmode")
      End If

    End If
  End Sub

  Private Function CheckUserEdit(processoInfo As Objects.Processo, userInfo As Global.DrataVia.Objects.Interfaces.IUserInfo) As Boolean
    ' True when the process is not in edit mode, was last changed by the current user, or its
    ' editor's info is missing or has a blank name.
    Return Not processoInfo.Edicao OrElse
           processoInfo.UsuAlterador = CurrentUser.Id OrElse
           userInfo Is Nothing OrElse
           String.IsNullOrWhiteSpace(userInfo.FullName)
  End Function

  Private Sub Pages_LoadComplete(sender As Object, e As System.EventArgs) Handles Me.LoadComplete

    ' With no area chosen but a portal set, the portal's areas are sorted by name and the first
    ' one the user can read becomes the area. BindList then binds only if the picker reports an
    ' area.
    If portalpicker.CurrentArea = 0 Then
      If portalpicker.CurrentPortal <> 0 Then
        Dim arrArea As ValdaRex.ValueObjects.Area() = (From areaItem As ValdaRex.ValueObjects.Area In ValdaRex.Management.Area.List(Nothing, Nothing, portalpicker.CurrentPortal) Select areaItem).ToArray
        For Each ar As ValdaRex.ValueObjects.Area In (From areaItem As ValdaRex.ValueObjects.Area In arrArea Select areaItem Order By areaItem.Name)
          If ValdaRex.PortalCore.Security.User.IsInRoles(ar.Readers, True) Then
            SelectedAreaId.Value = Encryption.EncNumber(ar.Id)
            portalpicker.InitializeValues(portalpicker.CurrentPortal, ar.Id)
            Exit For
          End If
        Next

        BindList()
      End If
    ElseIf (Not itemBound) Then
      SelectedAreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)
      BindList()
    Else
      SelectedAreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)

    End If
  End Sub

  Private Sub BindList()
    If portalpicker.CurrentArea <> 0 Then
      itemBound = True
      ' The list is filtered by the current area and the name typed in txtName.
      Dim processoList = Services.Processo.List(portalpicker.CurrentArea, txtName.Text)
      Dim processosArray As ListObject() = Nothing
      ' A null or empty result leaves the data source as Nothing, so the grid shows its no-records
      ' text.
      If processoList?.Any() Then
        processosArray = (From p As Objects.Processo In processoList
                          Let pdata = (ToListObject(p))
                          Select pdata).ToArray()
      End If

      grdProcesso.DataSource = processosArray
      grdProcesso.DataBind()
    End If
  End Sub

  Private Sub btnbuscar_Click(sender As Object, e As EventArgs) Handles btnbuscar.Click
    BindList()
  End Sub

  Private Function ToListObject(basevalue As Objects.Processo) As ListObject
    ' A JSON round trip copies the serializable properties of the Processo into a new ListObject,
    ' which adds the display-only properties.
    Dim serialized As String = JsonConvert.SerializeObject(basevalue)
    Dim deserialized As ListObject = JsonConvert.DeserializeObject(Of ListObject)(serialized)
    Return deserialized
  End Function

  Public Class ListObject
    Inherits Objects.Processo

    ''' <summary>
    ''' Looks up the last editor each time the getter is read. It returns "N/A" when the user is not
    ''' found or has an empty full name.
    ''' </summary>
    Public ReadOnly Property LastEditor As String
      Get
        Dim userObj As Global.DrataVia.Objects.Interfaces.IUserInfo = AdvancedManagement.UserInfoManager.GetUser(UsuAlterador)

        If userObj IsNot Nothing AndAlso userObj.FullName <> String.Empty Then
          Return userObj.FullName
        Else
          Return "N/A"
        End If
      End Get
    End Property

    Public ReadOnly Property Managers As String
      Get
        ' The manager names are joined with HTML line breaks so that each name shows on its own
        ' line in the grid cell.
        Return String.Join("<br />", AccessManagement.Security.GetListNames(Gestores))
      End Get
    End Property

  End Class


End Class
