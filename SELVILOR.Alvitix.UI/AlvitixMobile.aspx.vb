' Serves an admin page that lists the forms of a portal area in a grid and lets the user add,
' edit, import, export and delete them. Access needs a licensed feature and admin rights on this
' page's admin item. The first request localizes captions and registers client scripts. Those
' scripts post back through the PostBackHidden field, and Page_Load reads its prefix to delete,
' export or rebind. LoadComplete binds the grid for the current area, or picks the first readable
' area of the current portal. The itemBound flag keeps a request from binding the grid twice.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Management.Settings
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.UI
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Engine
Imports DrataVia.Library
Imports MngGlossary = SELVILOR.Alvitix.Management.MngGlossary

Partial Public Class AlvitixMobile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by BindList so that Pages_LoadComplete skips a second bind when an earlier step of the
    ''' same request already filled the grid.
    ''' </summary>
    Private itemBound As Boolean = False

    ''' <summary>
    ''' Checks run in order: license, then admin access, then the postback command. An unlicensed
    ''' request raises a critical event and is redirected before anything else runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Para utilizar Alvitix deve ter a licença 
        If Not SELVILOR.License.Manager.IsFeatureLicensed("3E74D746-C5AA-4D97-B7F3-CECD67340A39") Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "WFWorkflow Runtime", "License not found for Alvitix Mobile Design", EventCodes.AlvitixMobileDesigner_NotLicensed)
            Response.Redirect(AppSettings.Paths.Root & "AccessDenied.htm")
            Exit Sub
        End If
        'Check Permission On a Admin Item 
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Alvitix/AlvitixMobile.aspx")
        ' Captions and client scripts are set only on the first request and are not rebuilt on
        ' postbacks.
        If Not IsPostBack Then
            LoadGlobalization()
            InitScripts()
        End If
        ' The hidden field holds a command prefix followed by an encrypted form id. A value
        ' starting with DEL has DELETE removed and the rest decrypted. EXPORT is handled the same
        ' way, and any other non-blank value only rebinds the grid.
        If PostBackHidden.Value.StartsWith("DEL") Then
            DeleteItem(Encryption.DecNumber(PostBackHidden.Value.Replace("DELETE", "")))
        ElseIf PostBackHidden.Value.StartsWith("EXPORT") Then
            ExportItem(Encryption.DecNumber(PostBackHidden.Value.Replace("EXPORT", "")))
        Else
            If PostBackHidden.Value.Trim() <> "" Then
                'Load Grid
                BindList()
            End If
        End If
        Page.Title = MngGlossary.GetText("forms")
        ' Pressing Enter in the form triggers the search button instead of the first button on the
        ' page.
        Form.DefaultButton = Me.btnbuscar.UniqueID
    End Sub

    ''' <summary>
    ''' Each glossary text passed through String.Format with an empty argument has its {0}
    ''' placeholder blanked. This gives generic captions such as "add" with no object name.
    ''' </summary>
    Private Sub LoadGlobalization()
        'Botões da Grid
        lnkadd.Text = String.Format(Glossary.GetText("add"), "")
        lnkpreview.Text = String.Format(Glossary.GetText("edit"), "")
        lnkdownload.Text = MngGlossary.GetText("export")
        lnkupload.Text = String.Format(MngGlossary.GetText("import"), "")
        lnkdelete.Text = String.Format(Glossary.GetText("delete"), "")
        lnkrefresh.Text = Glossary.GetText("refresh")

        'Grid
        btnbuscar.Text = String.Format(Glossary.GetText("search"), "").Trim()
        grdFormulario.PagerStyle.PagerTextFormat = MngGlossary.GetText("pagertext")
        grdFormulario.SortingSettings.SortToolTip = MngGlossary.GetText("clicksort")
        grdFormulario.MasterTableView.NoMasterRecordsText = String.Format(Glossary.GetText("errnotfoundm"), MngGlossary.GetText("form").ToLower())
        ' Grid columns are found by their unique names. The PUBLISHED column holds only a status
        ' image, so its header is left blank.
        grdFormulario.Columns.FindByUniqueNameSafe("PUBLISHED").HeaderText = String.Empty
        grdFormulario.Columns.FindByUniqueNameSafe("ID").HeaderText = Glossary.GetText("id")
        grdFormulario.Columns.FindByUniqueNameSafe("NAME").HeaderText = MngGlossary.GetText("title")
        grdFormulario.Columns.FindByUniqueNameSafe("TABLENAME").HeaderText = MngGlossary.GetText("tablename")
        grdFormulario.Columns.FindByUniqueNameSafe("PUBLISHDATE").HeaderText = MngGlossary.GetText("publishdate")
        grdFormulario.Columns.FindByUniqueNameSafe("PUBLISHER").HeaderText = MngGlossary.GetText("publisher")

        'Globalização
        lblarea.Text = Glossary.GetText("area")
    End Sub

    ''' <summary>
    ''' Points each toolbar link at a client function and registers one script block holding those
    ''' functions. The functions read MySelectedItem, which the grid rows set when clicked.
    ''' </summary>
    Private Sub InitScripts()

        lnkdelete.NavigateUrl = "javascript:CheckDelete();"
        lnkadd.NavigateUrl = "javascript:ShowNewForm();"
        lnkpreview.NavigateUrl = "javascript:OpenFormEditor();"
        lnkrefresh.NavigateUrl = String.Format("javascript:postBackHiddenField('{0}');", PostBackHidden.ClientID)
        lnkupload.NavigateUrl = "javascript:ShowImportForm();"
        lnkdownload.NavigateUrl = String.Format("javascript:checkDownload();")
        Dim Script As New StringBuilder
        Script.AppendFormat("var pbHiddenId = '{0}';", PostBackHidden.ClientID)
        Script.AppendLine()
        ' Editor windows default to 800x600 and are resized to the screen's available size less 20
        ' by 80 pixels when the screen object exists.
        Script.AppendLine("var ww = 800; var wh=600; if(screen){ww = screen.availWidth-20; wh=screen.availHeight-80;}")
        'Show New Form
        Script.AppendFormat("function ShowNewForm() {{var hiddenField = $get('{0}');", SelectedAreaId.ClientID)
        Script.AppendLine("var pd = window.open(""AlvitixMobileEdit.aspx?AREAID="" + hiddenField.value, 'ninkidesigner','resizable=1,directories=0,toolbar=0,scrollbars=1,status=0,menubar=0,location=0,top=0,left=0,width=' + ww + ',height=' + wh); pd.focus();}")
        'ShowImport Form
        Script.AppendFormat("function ShowImportForm() {{var hiddenField = $get('{0}');", SelectedAreaId.ClientID)
        Script.AppendLine("window.radopen(""AlvitixMobileImport.aspx?AREAID=""+hiddenField.value, ""ImportDialog"");}")
        'EditForm
        Script.AppendFormat("function OpenFormEditor(){{var hiddenField = $get('{0}');", SelectedAreaId.ClientID)
        Script.Append("if (MySelectedItem!=0){window.open(""AlvitixMobileEdit.aspx?AREAID="" + hiddenField.value + ""&FormId="" + MySelectedItem, 'ninkidesigner','resizable=1,directories=0,toolbar=0,scrollbars=1,status=0,menubar=0,location=0,top=0,left=0,width=' + ww + ',height=' + wh);}")
        ' When no row is selected, the editor, delete and download actions each show the localized
        ' "selectitem" alert.
        Script.AppendFormat("else{{alert('{0}');", MngGlossary.GetText("selectitem"))
        Script.AppendLine("}}")
        'Delete
        Script.AppendFormat("function CheckDelete(){{if (MySelectedItem!=0){{if (confirm('{0}')){{postBackDelete(pbHiddenId)}};}}", String.Format(Glossary.GetText("msgsurem"), MngGlossary.GetText("form").ToLower))
        Script.AppendFormat("else{{alert('{0}');", MngGlossary.GetText("selectitem"))
        Script.AppendLine("}}")
        'RefreshGrid
        Script.AppendLine("function refreshGrid(){{postBackHiddenField(pbHiddenId);}}")
        'Download
        Script.Append("function checkDownload(){if (MySelectedItem!=0){postBackExport(pbHiddenId)}")
        Script.AppendFormat("else{{alert('{0}');", MngGlossary.GetText("selectitem"))
        Script.AppendLine("}}")
        ' Opens the export package in a tiny window so the browser starts the download. ExportItem
        ' calls it after a postback.
        Script.AppendLine("function openDownloadForm(DownloadURL) {")
        Script.AppendLine("    window.open(DownloadURL, 'WFDownload', 'location = 0, status = 0, scrollbars = 0, width = 10, height = 10');")
        Script.AppendLine("}")
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "PageScripts", Script.ToString, True)
    End Sub

    Private Sub DeleteItem(ByVal ItemId As Integer)
        ' For an Integer, comparing with Nothing is comparing with 0, so an id that decrypts to 0
        ' does nothing.
        If ItemId <> Nothing Then
            Try
                SELVILOR.Alvitix.Management.Form.Delete(ItemId)
                ' When the deleted row was the only one on a later page, the grid steps back one
                ' page. For example, page index 2 with one row becomes 1, so the rebind does not
                ' land on an empty page.
                If (grdFormulario.Items.Count = 1 And grdFormulario.CurrentPageIndex > 0) Then
                    grdFormulario.CurrentPageIndex -= 1
                End If
                BindList()
                ' Clearing the command keeps the next postback from deleting again. On failure the
                ' command is not cleared and only an alert is shown.
                PostBackHidden.Value = String.Empty
            Catch ex As Exception
                ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "ErrorMsg", "alert('" & Glossary.GetText("errdelete") & "')", True)
            End Try
        End If
    End Sub

    Private Sub grdFormulario_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles grdFormulario.ItemDataBound
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem And e.Item.DataItem IsNot Nothing Then
            ' Each row stores its encrypted id in MySelectedItem on click, which the toolbar
            ' scripts then use. Publisher, double-click behaviour and status icons are set only
            ' when the matching template controls exist.
            Dim processoInfo As SELVILOR.Alvitix.Objects.Form = CType(e.Item.DataItem, SELVILOR.Alvitix.Objects.Form)
            'Add Js Events
            e.Item.Attributes.Add("onclick", "javascript:MySelectedItem = '" & Encryption.EncNumber(processoInfo.Id) & "';")
            'Publisher
            Dim LabelPublisher As Label = CType(e.Item.FindControl("lbluser"), Label)
            If LabelPublisher IsNot Nothing Then

                'Publisher
                Dim userinfo As IUserInfo = UserInfoManager.GetUser(processoInfo.PublisherId)
                ' A missing publisher, or one with an empty name, shows as N/A.
                If userinfo IsNot Nothing AndAlso userinfo.FullName <> "" Then
                    LabelPublisher.Text = userinfo.FullName
                Else
                    LabelPublisher.Text = "N/A"
                End If
                'Double Click
                Dim editorinfo As IUserInfo = UserInfoManager.GetUser(processoInfo.EditorId)
                ' Double-click opens the editor unless another named user holds the form in edit
                ' mode. In that case it alerts with the form title and that editor's name, encoded
                ' as a JavaScript string.
                If CheckUserEdit(processoInfo, editorinfo) Then
                    e.Item.Attributes.Add("onDblClick", "return OpenFormEditor();")
                Else
                    ' CheckUserEdit returns False only when editorinfo is not Nothing, so FullName
                    ' can be read here.
                    Dim NotAllowedScript As String = String.Format(MngGlossary.GetText("userediting"), processoInfo.Title, editorinfo.FullName)
                    e.Item.Attributes.Add("onDblClick", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(NotAllowedScript)))
                End If
            End If
            'Publicacao
            Dim ImgPublicado As System.Web.UI.WebControls.Image = CType(e.Item.FindControl("imgPublished"), Image)
            If ImgPublicado IsNot Nothing Then
                ' A form with any publish date counts as published. With no date it gets the
                ' unpublished icon and tooltip.
                If processoInfo.PublishDate.HasValue = True Then
                    ImgPublicado.ImageUrl = String.Format("{0}WFResources/Process/images/published.png", AppSettings.Paths.Root)
                    ImgPublicado.ToolTip = MngGlossary.GetText("published")
                Else
                    ImgPublicado.ImageUrl = String.Format("{0}WFResources/Process/images/npublished.png", AppSettings.Paths.Root)
                    ImgPublicado.ToolTip = MngGlossary.GetText("npublished")
                End If
            End If
            'Editor
            ImgPublicado = CType(e.Item.FindControl("imgEdicao"), Image)
            If ImgPublicado IsNot Nothing Then
                ' The edit-mode icon shows only while the form is being edited, whoever the editor
                ' is.
                ImgPublicado.Visible = processoInfo.IsEditing
                ImgPublicado.ToolTip = MngGlossary.GetText("editmode")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Retorna True or False para indicar se o utilizador pode editar o diagrama
    ''' </summary>
    Private Function CheckUserEdit(processoInfo As SELVILOR.Alvitix.Objects.Form, userInfo As IUserInfo) As Boolean
        ' Returns False only when all four hold: the form is in edit mode, its editor is not the
        ' current user, that editor was found, and the editor has a non-blank name. An editor who
        ' cannot be found, or who has no name, therefore does not block editing.
        If processoInfo.IsEditing AndAlso processoInfo.EditorId <> UserInfoManager.CurrentUser.Id AndAlso userInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(userInfo.FullName) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs after all load handlers, so the portal picker already holds the area and portal chosen
    ''' for this request.
    ''' </summary>
    Private Sub Pages_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        ' CurrentArea is used as a Boolean here, so any nonzero area id counts as selected.
        If portalpicker.CurrentArea Then
            If Not itemBound Then
                SelectedAreaId.Value = Encryption.EncNumber(portalpicker.CurrentArea)
                'Load Grid
                BindList()
            End If
        Else
            ' With a portal but no area, the loop takes the first area, in list order, whose
            ' Readers roles include the user. It moves the picker to that area and binds it. If no
            ' area qualifies, the grid is left unbound.
            If portalpicker.CurrentPortal Then
                'Load First Area
                Dim Areas As ArrayList = DrataVia.ValdaRex.Management.Area.List(Nothing, Nothing, portalpicker.CurrentPortal)
                For i As Integer = 0 To Areas.Count - 1
                    If DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(CType(Areas(i), DrataVia.ValdaRex.ValueObjects.Area).Readers) Then
                        SelectedAreaId.Value = Encryption.EncNumber(CType(Areas(i), DrataVia.ValdaRex.ValueObjects.Area).Id)
                        portalpicker.InitializeValues(portalpicker.CurrentPortal, CType(Areas(i), DrataVia.ValdaRex.ValueObjects.Area).Id, Nothing)
                        BindList()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the forms of the picker's current area sorted by title. It also refreshes
    ''' SelectedAreaId so the new, edit and import scripts use the area that was bound.
    ''' </summary>
    Private Sub BindList()
        itemBound = True
        Dim AreaId As Integer = portalpicker.CurrentArea
        ' The area id goes to the client encrypted and is read by the scripts that build the
        ' AlvitixMobileEdit and AlvitixMobileImport URLs.
        SelectedAreaId.Value = Encryption.EncNumber(AreaId)
        Dim lstFormInfo As IEnumerable(Of SELVILOR.Alvitix.Objects.Form) = SELVILOR.Alvitix.Management.Form.List(AreaId)
        ' A Nothing result is replaced by an empty list, so the grid shows its localized "not
        ' found" text instead of failing.
        If lstFormInfo Is Nothing Then lstFormInfo = New List(Of SELVILOR.Alvitix.Objects.Form)
        grdFormulario.DataSource = (From f As SELVILOR.Alvitix.Objects.Form In lstFormInfo Order By f.Title Select f).ToList()
        grdFormulario.DataBind()
    End Sub

    Private Sub ExportItem(ByVal itemId As Integer)
        'Generate Package
        Dim PackagePath As String = SELVILOR.Alvitix.Services.Management.FormInfo.GetFormsExportPackage(itemId)
        ' The download script is registered on the update panel, so it runs after a partial
        ' postback. It opens the package path returned for the form.
        ScriptManager.RegisterStartupScript(updateform, updateform.GetType(), "OPENDOWNLOAD", String.Format("openDownloadForm('{0}');", PackagePath), True)
        ' Clearing the command stops a later postback from building the export package again.
        PostBackHidden.Value = String.Empty
    End Sub
End Class
