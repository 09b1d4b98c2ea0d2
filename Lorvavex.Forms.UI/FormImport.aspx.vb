' Imports a form definition from an uploaded .fex file into the area named by the encrypted AREAID
' request value, across several postbacks. The upload control stores the file and a client script
' posts back, after which FileUploaded saves it, asks Import.CheckImportConfigs what the file
' holds, and keeps the resulting ImportConfigs in ViewState. If the form already exists, the user
' chooses between overwriting it and making a new copy, and both paths go through LoadFormMapping.
' btnImport_Click then writes the title, alias and role choices back into that same ImportConfigs,
' runs Import.ImportConfiguration, and asks the parent window to open the editor.
Imports Telerik.Web.UI
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.ValueObjects
Imports Lorvavex.Forms.Engine.DEVOPS
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports System.IO
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.ValdaRex.Management
Imports System.Text
Imports System.Web.UI.WebControls
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary


Public Class FormImport
    Inherits System.Web.UI.Page

#Region "Properties"
    ''' <summary>
    ''' Decrypts AREAID and loads the area once, then caches it in ViewState so that later postbacks
    ''' reuse the same area without decoding the request again.
    ''' </summary>
    Private ReadOnly Property AreaInfo() As DrataVia.ValdaRex.ValueObjects.Area
        Get
            If (ViewState("AreaInfo") Is Nothing) Then
                Dim AreaId As Integer = DrataVia.Library.Encryption.DecNumber(Request("AREAID"))
                ViewState.Add("AreaInfo", DrataVia.ValdaRex.Management.Area.GetInfo(AreaId))
            End If

            Return ViewState("AreaInfo")
        End Get
    End Property


    ''' <summary>
    ''' Shared state between the upload, the overwrite choice and the import postbacks. It is
    ''' Nothing until a file has been uploaded and checked, so the events that read it assume an
    ''' earlier upload.
    ''' </summary>
    Private Property ImportConfigs() As ImportConfigs
        Get
            If (ViewState("ImportConfigs") Is Nothing) Then
                Return Nothing
            Else
                Return ViewState("ImportConfigs")
            End If
        End Get
        Set(ByVal value As ImportConfigs)
            ViewState.Add("ImportConfigs", value)
        End Set
    End Property

    ''' <summary>
    ''' Per-request cache only; unlike AreaInfo it is rebuilt on each postback that binds the
    ''' mapping repeater.
    ''' </summary>
    Private _RolesCollection As Dictionary(Of Integer, String) = Nothing
    Private ReadOnly Property RolesCollection As Dictionary(Of Integer, String)
        Get
            If (_RolesCollection Is Nothing) Then
                _RolesCollection = New Dictionary(Of Integer, String)

                Dim roles = RoleManagement.ListRoles(Nothing, Nothing, 0, 0, Nothing)
                ' Owner = -1 roles are taken whether enabled or not, while portal roles must be
                ' enabled. A duplicate role Id would make Dictionary.Add throw.
                Dim rolesOrdered = From r In roles Where r.Owner = -1 OrElse (r.Owner = AreaInfo.Portal.Id AndAlso r.Enabled) Select r Order By r.Name
                For Each r In rolesOrdered
                    _RolesCollection.Add(r.Id, r.Name)
                Next
            End If

            Return _RolesCollection
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' The access check runs on every request, before anything else. Labels and upload settings are
    ''' set only on the first load because the controls keep them in ViewState; the title and client
    ''' script are not kept, so they are set each time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/LorvavexForms/Formularios.aspx")
        If Not IsPostBack() Then
            TrataRegionalization()
            PrepareAsyncUpload()
        End If

        Page.Title = MngGlossary.GetText("T111")
        AddPageScripts()
    End Sub

    ''' <summary>
    ''' Mixes glossary texts with fixed Portuguese captions. The destination and area captions are
    ''' copied to the selection, update and mapping panels so each shows the same values.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblcarregue.Text = MngGlossary.GetText("fileload")
        btncancelimp.Value = Glossary.GetText("cancel", Nothing)
        btncancelimp.Attributes.Add("onclick", "CancelEdit();")
        lbldestino.Text = MngGlossary.GetText("T115")
        lbldestUpd.Text = lbldestino.Text
        lblDestMapping.Text = lbldestUpd.Text
        lblFormTitle.Text = MngGlossary.GetText("T116")
        lblFormAlias.Text = MngGlossary.GetText("T18")
        valAlias.ErrorMessage = MngGlossary.GetText("E28")
        lblmapeamento.Text = MngGlossary.GetText("T123")

        btnUpdateYes.Text = "Sim"
        btnUpdateNo.Text = "Não"

        foundForm.Text = "Formulário encontrado"
        foundAlias.Text = "Apelido"
        lblupdate.Text = "Deseja atualizar o formulário existente ?"
        lblImpFile.Text = "Arquivo importado"
        btnImport.Text = "Importar"


        lblarea.Text = String.Format("{0} > {1}", AreaInfo.Portal.Name, AreaInfo.Name)
        lblareaUpd.Text = lblarea.Text
        lblareaMapping.Text = lblareaUpd.Text
    End Sub

    Private Sub PrepareAsyncUpload()
        Me.asyncUpload.Localization.Cancel = MngGlossary.GetText("cancel")
        Me.asyncUpload.Localization.Remove = MngGlossary.GetText("B9")
        Me.asyncUpload.Localization.Select = MngGlossary.GetText("T78")
        ' Only .fex files are accepted by the upload control.
        Me.asyncUpload.AllowedFileExtensions = {"fex"}

        ' Get Area Folder (no other choice :( )
        Dim areaFolder As String = Import.GetTempPath(AreaInfo.Id)

        ' Temp folder is within Areas "TMP" folder.
        Dim TempFolder As String = System.IO.Path.Combine(areaFolder.Substring(0, areaFolder.LastIndexOf("\TMP\") + 5), "ASYNCUPL")
        ' The temp folder is the area path cut just after the last "\TMP\" (index + 5 keeps the
        ' trailing backslash) plus ASYNCUPL. For example, ...\TMP\x\ becomes ...\TMP\ASYNCUPL.
        DrataVia.Library.Folders.Create(TempFolder, Nothing)
        Me.asyncUpload.TemporaryFolder = TempFolder


        ' FileUploaded later reads TargetFolder back to build the save path.
        Me.asyncUpload.TargetFolder = areaFolder
        ' The size cap applies unless the setting is explicitly true; the default is false, which
        ' keeps the cap.
        If (DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.RemoveAttachmentSizeLimit", False) = False) Then
            Me.asyncUpload.MaxFileSize = Constantes.RadUploadFileMaxSize
        End If
    End Sub

    ''' <summary>
    ''' Removes "!" and then appends " !" so the message ends with exactly one. The fixed key
    ''' "Error" means only the first alert registered in a response is emitted.
    ''' </summary>
    Private Sub Erro(ByVal pstrMsg As String)
        pstrMsg = pstrMsg.Replace("!", "")
        Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" + System.Web.HttpUtility.JavaScriptStringEncode(pstrMsg) + " !');", True)
    End Sub

    ''' <summary>
    ''' The client function posts back as lnkUploaded, which gives the server a request on which to
    ''' process the finished upload.
    ''' </summary>
    Private Sub AddPageScripts()
        Dim PageScript As StringBuilder = New StringBuilder()
        PageScript.AppendLine("function FileUploadCompleted() {")
        PageScript.AppendLine(String.Format("  __doPostBack('{0}', '');", lnkUploaded.UniqueID))
        PageScript.AppendLine("}")
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "UPLOADCOMPLETE", PageScript.ToString, True)
    End Sub

#End Region

#Region "Events"
    Private Sub asyncUpload_FileUploaded(sender As Object, e As FileUploadedEventArgs) Handles asyncUpload.FileUploaded
        If (Not String.IsNullOrWhiteSpace(e.File.FileName)) Then

            Me.lblFileName.Text = e.File.FileName


            ' Save file on server (final disk location)
            Dim fileName As String = System.IO.Path.GetFileName(e.File.FileName)
            ' GetFileName drops any client path, and the full-path comparison rejects names that
            ' resolve outside the folder. A name of ".." resolves to the parent folder, so nothing
            ' is saved and the method stops.
            Dim targetFolder As String = System.IO.Path.GetFullPath(Me.asyncUpload.TargetFolder)
            Dim target As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(targetFolder, fileName))
            If (String.IsNullOrWhiteSpace(fileName) OrElse
                Not String.Equals(System.IO.Path.GetDirectoryName(target),
                                  targetFolder.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar),
                                  StringComparison.OrdinalIgnoreCase)) Then
                Return
            End If
            e.File.SaveAs(target)

            ' Reads the saved file and stores the result in ViewState for the following postbacks.
            ImportConfigs = Import.CheckImportConfigs(AreaInfo.Id, target)

            ' The selection panel is hidden before branching, so it stays hidden even when pending
            ' forms cause an error.
            pnlselecao.Visible = False

            ' When PendingForms is Nothing, ?. yields Nothing, which If treats as False. Otherwise
            ' the pending names are shown joined with ";".
            If (ImportConfigs.PendingForms?.Any) Then
                Erro(String.Format(MngGlossary.GetText("errpendingchild"), String.Join(";", ImportConfigs.PendingForms)))
                Return
            Else
                ' A non-zero ExistingId means the form is already present, so the overwrite
                ' question is shown instead of going straight to mapping.
                If (ImportConfigs.ExistingId <> 0) Then
                    ' Existing Form, confirm wheter overwite
                    btnUpdateYes.Visible = True
                    btnUpdateNo.Visible = True
                    pnlUpdate.Visible = True

                    Dim formFound As Formulario = FormManagement.GetInfo(ImportConfigs.ExistingId)
                    formName.Text = String.Format("[{0}] - {1}", formFound.Id, formFound.Titulo)
                    formAlias.Text = formFound.Apelido

                    ' The mapping panel shows these copies as read-only labels when the user
                    ' chooses to overwrite.
                    lblimpFormName.Text = formName.Text
                    lblimpFormAlias.Text = formAlias.Text
                Else
                    ' New Form, load mapping
                    LoadFormMapping(True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrite: the title and alias stay fixed to the existing form.
    ''' </summary>
    Private Sub btnUpdateYes_Click(sender As Object, e As EventArgs) Handles btnUpdateYes.Click
        LoadFormMapping(False)
    End Sub

    ''' <summary>
    ''' Declining an overwrite imports the file as a new copy with an editable title and alias.
    ''' </summary>
    Private Sub btnUpdateNo_Click(sender As Object, e As EventArgs) Handles btnUpdateNo.Click
        LoadFormMapping(True)
    End Sub

    ''' <summary>
    ''' newform switches between editable text boxes (with the required validator on) and fixed
    ''' labels, and sets IsFormCopy. The role mapping is bound only when the file carries roles.
    ''' </summary>
    Private Sub LoadFormMapping(ByVal newform As Boolean)
        btnUpdateYes.Visible = False
        btnUpdateNo.Visible = False
        pnlUpdate.Visible = False

        pnlMapping.Visible = True
        Me.txtImpFormName.Visible = newform
        reqFileName.Enabled = newform
        Me.txtImpFormAlias.Visible = newform
        Me.lblimpFormAlias.Visible = Not Me.txtImpFormAlias.Visible
        Me.lblimpFormName.Visible = Not Me.txtImpFormName.Visible

        Me.ImportConfigs.IsFormCopy = newform
        If (Me.txtImpFormName.Visible) Then Me.txtImpFormName.Text = ImportConfigs.FormTitle
        If (Me.txtImpFormAlias.Visible) Then Me.txtImpFormAlias.Text = ImportConfigs.FormAlias

        btnImport.Visible = True

        If (ImportConfigs.Roles?.Any) Then
            phMapping.Visible = True
            rptMapeamento.DataSource = ImportConfigs.Roles
            rptMapeamento.DataBind()
        Else
            phMapping.Visible = False
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Each imported role gets a dropdown of RolesCollection. A known role is preselected if it is
    ''' listed. If it is not listed, it is fetched and inserted first, so it becomes the default
    ''' choice. An unknown role gets an "add" entry with value 0 first, which btnImport_Click reads
    ''' as create new.
    ''' </summary>
    Private Sub rptMapeamento_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptMapeamento.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item) OrElse (e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim rolInfo As RoleMappingInfo = e.Item.DataItem

            DirectCast(e.Item.FindControl("lblRoleName"), Label).Text = rolInfo.RoleName
            DirectCast(e.Item.FindControl("hidRoleId"), HiddenField).Value = rolInfo.RoleId.ToString
            DirectCast(e.Item.FindControl("hidRoleGUID"), HiddenField).Value = rolInfo.RoleGUID

            Dim ddlRoles As DropDownList = e.Item.FindControl("ddlRoles")
            For Each r In RolesCollection
                ddlRoles.Items.Add(New ListItem(r.Value, r.Key.ToString))
            Next

            If (rolInfo.ExistingId <> 0) Then
                ' Existing Role
                If (ddlRoles.Items.FindByValue(rolInfo.ExistingId.ToString) IsNot Nothing) Then
                    ' Role present in the target area
                    ddlRoles.SelectedValue = rolInfo.ExistingId.ToString
                Else
                    ' Role not present in the target area (Such case cames only when mapping roles that own by the portal). New role must be created
                    Dim roleInfo As IRole = RoleManagement.GetRole(rolInfo.ExistingId)
                    ddlRoles.Items.Insert(0, New ListItem(roleInfo.Name, roleInfo.Id.ToString))
                End If
            Else
                ' New role
                ddlRoles.Items.Insert(0, New ListItem(MngGlossary.GetText("add"), "0"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new copy needs an unused alias; the check uses the alias typed in the box.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        If (Me.txtImpFormName.Visible) Then
            Me.ImportConfigs.FormTitle = Me.txtImpFormName.Text
            Me.ImportConfigs.FormAlias = Me.txtImpFormAlias.Text

            If (FormItems.ExisteApelido(ImportConfigs.FormAlias)) Then
                Erro(String.Format(MngGlossary.GetText("erraliasinuse"), txtImpFormAlias.Text))
                Return
            End If
        End If

        ' Visible reports False when a parent is hidden, so this is skipped whenever phMapping was
        ' turned off for a file without roles.
        If (rptMapeamento.Visible) Then
            ' Setup Role Mapping
            For Each item As RepeaterItem In rptMapeamento.Items
                Dim roleId As HiddenField = item.FindControl("hidRoleId")
                ' Matches the row to its ImportConfigs entry by the role Id held in the hidden
                ' field; First throws if no entry matches.
                Dim rolMapping As RoleMappingInfo = (From itm In ImportConfigs.Roles Where itm.RoleId = CInt(roleId.Value) Select itm).First

                Dim ddlRoles As DropDownList = item.FindControl("ddlRoles")
                ' The selected value string is converted to MappedId. A value of 0 comes only from
                ' the inserted "add" entry.
                rolMapping.MappedId = ddlRoles.SelectedValue
                If rolMapping.MappedId = 0 Then rolMapping.CreateNew = True
            Next
        End If

        Try
            ' Any exception is logged to monitoring and the user sees only a generic message.
            Dim result As ImportResult = Import.ImportConfiguration(ImportConfigs)

            ' Both branches pass the encrypted new form Id to the parent; the second argument is
            ' true only when the tabs setting is on.
            If (result.IsSuccessImport) Then
                If (DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Designers.UseTabs", False)) Then
                    ' Avoid a full blocked when loading other forms. Open only form (call will be asynchronous to avoid blocking ViewState postback of Import screen)
                    Page.ClientScript.RegisterStartupScript(GetType(String), "OPENEDITOR", String.Format("ParentOpenEditor('{0}', true);", DrataVia.Library.Encryption.EncNumber(result.FormId)), True)
                Else
                    ' Reload grid to display new imported form
                    Page.ClientScript.RegisterStartupScript(GetType(String), "OPENEDITOR", String.Format("ParentOpenEditor('{0}', false);", DrataVia.Library.Encryption.EncNumber(result.FormId)), True)
                End If
            Else
                ' An unsuccessful import shows the message returned by Import.
                Erro(result.Message)
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Forms Import", ex.ToString(), DrataVia.Monitoring.EventCodes.Envio_Formulario_Inativo, Nothing)
            Erro("Ocorreu um erro ao tentar importar o formulário!")
        End Try
    End Sub
End Class
