' Runs a step-by-step ASP.NET wizard that imports a workflow process package (.wex or .zip) into
' the area given by the AREAID request value. After upload, the import service prepares the file.
' The page then either lets the user pick an existing process with the same identifier to update,
' or goes straight to a confirmation of the service's action summary. Next comes a mapping step
' for users and roles, SLAs and entry points, and finally a call to ImportaProcesso whose messages
' are listed. State that must survive postbacks is kept in ViewState: file path, chosen process
' id, prepared and import parameters, the mapping flag and the area. Mapping choices are written
' back into PrepareParameters.RelatedItems through UpdateRelated before the import runs.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Web.Security
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.ServerControls
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Library
Imports Telerik.Web.UI
Imports DrataVia.Globalization
Imports System.Web.UI

''' <summary>
''' The panels pnlStart, pnlUpdate, pnlConfirm and pnlMapping are switched together in each step
''' method, so the markup shows one wizard step per response; pnlResult is shown only after the
''' import.
''' </summary>
Public Class ProcessoImport
    Inherits System.Web.UI.Page

#Region " Properties "

    ''' <summary>
    ''' Full physical path of the uploaded package inside the import temp folder. It is set in
    ''' btnUploadOk_Click and reused by LoadConfirmation and the final import on later postbacks.
    ''' </summary>
    Private Property FileName() As String
        Get
            Return CType(ViewState("FileName"), String)
        End Get
        Set(ByVal value As String)
            ViewState.Add("FileName", value)
        End Set
    End Property

    ''' <summary>
    ''' Id of the existing process being updated. It reads as 0 until the user picks one in the
    ''' update list, because CType(Nothing, Integer) yields 0. The result titles test ProcessId &gt;
    ''' 0 to choose between update and new-import wording.
    ''' </summary>
    Private Property ProcessId() As Integer
        Get
            Return CType(ViewState("ProcessId"), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState.Add("ProcessId", value)
        End Set
    End Property

    ''' <summary>
    ''' Set once LoadMapping has bound the mapping repeaters, so later calls do not bind them again.
    ''' </summary>
    Private Property IsMapped() As Boolean
        Get
            Return CType(ViewState("IsMapped"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("IsMapped", value)
        End Set
    End Property

    ''' <summary>
    ''' Result of PreparaImportacao for the uploaded file: identifier, name, roles, users and the
    ''' related items that need mapping. Because it is kept in ViewState, its type has to be
    ''' serializable.
    ''' </summary>
    Private Property PrepareParameters() As Execucao.Export.PrepareReturn
        Get
            Return CType(ViewState("PrepareParameters"), Execucao.Export.PrepareReturn)
        End Get
        Set(ByVal value As Execucao.Export.PrepareReturn)
            ViewState.Add("PrepareParameters", value)
        End Set
    End Property

    ''' <summary>
    ''' Parameters returned by CarregaParametros. They are filled with the file name, mapping and
    ''' process name just before ImportaProcesso is called.
    ''' </summary>
    Private Property ImportParams() As Execucao.Export.ImportParameters
        Get
            Return CType(ViewState("ImportParams"), Execucao.Export.ImportParameters)
        End Get
        Set(ByVal value As Execucao.Export.ImportParameters)
            ViewState.Add("ImportParams", value)
        End Set
    End Property

    ''' <summary>
    ''' Lazily loads the destination area from the encrypted AREAID request value and caches it in
    ''' ViewState. It returns Nothing when AREAID is blank and nothing was cached.
    ''' </summary>
    Private ReadOnly Property CurrentArea() As ValdaRex.ValueObjects.Area
        Get
            If ViewState("CurrentArea") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("AREAID")) Then
                    ' Recupera propriedades da Area
                    Dim AreaId = Library.Encryption.DecNumber(Request("AREAID"))
                    ViewState.Add("CurrentArea", ValdaRex.Management.Area.GetInfo(AreaId))
                End If
            End If
            Return CType(ViewState("CurrentArea"), ValdaRex.ValueObjects.Area)
        End Get
    End Property

#End Region

#Region "Page"

    ''' <summary>
    ''' The first request shows the upload step and localizes the controls; postbacks go through
    ''' LoadNavigation. The title is set on every request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            pnlStart.Visible = True
            pnlConfirm.Visible = False
            pnlUpdate.Visible = False
            pnlMapping.Visible = False
            TrataRegionalization()
        Else
            ' On a postback made while the mapping panel is showing, this reloads ImportParams
            ' from the file before any click handler runs. It also switches the panels back to
            ' confirmation; btnOKImport_Click then sets the panels itself.
            LoadNavigation()
        End If
        Me.Title = Services.MngGlossary.GetText("wfimport")
    End Sub

    ''' <summary>
    ''' Fills every caption from the glossaries, restricts the uploader to package extensions,
    ''' points it at the temp folder and shows the destination as portal/area in lower case.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblupload.Text = Services.MngGlossary.GetText("uploadfile")

        lblname.Text = Glossary.GetText("name", Nothing)
        obrname.ErrorMessage = Glossary.GetText("required", Nothing)

        btnUploadOk.Text = Glossary.GetText("ok", Nothing)
        btnUploadcancel.Value = Glossary.GetText("cancel", Nothing)
        ' The cancel buttons take their caption through Value and run the CancelEdit client script
        ' when clicked.
        btnUploadcancel.Attributes.Add("onclick", "CancelEdit();")

        btnokUpdate.Text = Glossary.GetText("ok", Nothing)

        btnOKImport.Text = Glossary.GetText("ok", Nothing)
        btnCancelImport.Value = Glossary.GetText("cancel", Nothing)
        btnCancelImport.Attributes.Add("onclick", "CancelEdit();")

        btnClose.Value = Services.MngGlossary.GetText("close")
        btnClose.Attributes.Add("onclick", "CloseAndRebind();")

        btnConfirmOk.Text = Glossary.GetText("ok", Nothing)
        btnConfirmCancel.Value = Glossary.GetText("cancel", Nothing)
        btnConfirmCancel.Attributes.Add("onclick", "CancelEdit();")

        fuarquivo.Localization.Cancel = Glossary.GetText("cancel", Nothing)
        fuarquivo.Localization.Remove = Glossary.GetText("remove", Nothing)
        fuarquivo.Localization.Select = Glossary.GetText("msgselect", Nothing)

        ' Splitting "wex;zip;" on ';' yields three entries, "wex", "zip" and an empty string,
        ' because of the trailing separator.
        fuarquivo.AllowedFileExtensions = "wex;zip;".Split(";"c)
        fuarquivo.TargetFolder = GetFilePath()

        lblareadest.Text = String.Format("{0}: {1}/{2}", Services.MngGlossary.GetText("destarea"), CurrentArea.Portal.Name.ToLower(), CurrentArea.Name.ToLower())
    End Sub

    ''' <summary>
    ''' Builds the Workflow\ImportTemp\ folder under the physical path returned for portal -1 and
    ''' creates it if needed. It purges .txt files in that folder, never the uploaded .wex or .zip
    ''' packages, and returns the path with a trailing separator, ready for Path.Combine.
    ''' </summary>
    Private Function GetFilePath() As String
        Dim importTempFolder = Path.Combine(ValdaRex.Management.Portal.GetPhysicalPath(-1), "Workflow\ImportTemp\")
        Folders.Create(importTempFolder, Nothing)

        For Each f As FileInfo In New DirectoryInfo(importTempFolder).GetFiles("*.txt")
            ' TimeSpan.Days counts whole days, so a file created 23 hours ago gives 0 and is kept,
            ' while one created 25 hours ago gives 1 and is deleted.
            If (Now - f.CreationTime).Days > 0 Then
                f.Delete()
            End If
        Next

        Return importTempFolder
    End Function

    ''' <summary>
    ''' Only the first uploaded file is used. With no file, the same "errrelease" alert as for an
    ''' invalid release is shown, and the wizard stays on the upload step.
    ''' </summary>
    Private Sub btnUploadOk_Click(sender As Object, e As EventArgs) Handles btnUploadOk.Click
        If fuarquivo.UploadedFiles.Count = 0 Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", Services.MngGlossary.GetText("errrelease")), True)
        Else
            FileName = Path.Combine(GetFilePath(), fuarquivo.UploadedFiles(0).FileName)
            PrepareParameters = Services.Processo.Import.PreparaImportacao(FileName)
            ' Both invalid results stop the wizard with an alert; every other prepare result
            ' continues to PrepareImport.
            Select Case PrepareParameters.Result
                Case Execucao.Export.PrepareResult.InvalidImportFile
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", Services.MngGlossary.GetText("errimport")), True)
                Case Execucao.Export.PrepareResult.InvalidImportRelease
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}');", Services.MngGlossary.GetText("errrelease")), True)
                Case Else
                    PrepareImport()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The mapping panel's visibility is restored from ViewState before Load, so this check sees
    ''' the step that was showing when the postback was sent.
    ''' </summary>
    Private Sub LoadNavigation()
        If pnlMapping.Visible Then
            LoadConfirmation()
        End If
    End Sub

#End Region

#Region "Start"

    ''' <summary>
    ''' Looks for non-deleted processes in the current area whose Identifier equals the package
    ''' identifier, sorted by Nome. When any exist, the user chooses between them and a new process.
    ''' Otherwise the name is prefilled from the package and the wizard goes straight to
    ''' confirmation with ProcessId still 0.
    ''' </summary>
    Private Sub PrepareImport()
        Dim processList = From p As Objects.Processo In Services.Processo.List(CurrentArea.Id, False)
                          Where p.Identifier = PrepareParameters.Identifier AndAlso Not p.Deleted
                          Select p
                          Order By p.Nome

        Dim processos = processList.ToArray()
        If processos IsNot Nothing AndAlso processos.Count > 0 Then
            LoadUpdate(processos)
        Else
            txtName.Text = PrepareParameters.Name
            LoadConfirmation()
        End If
    End Sub

    ''' <summary>
    ''' Binds the candidate processes with Nome as text and Id as value. An "add new process" entry
    ''' with value "0" is placed at index 0, so index 0 always means a new import.
    ''' </summary>
    Private Sub LoadUpdate(ByVal processos As Objects.Processo())
        lblupdate.Text = Services.MngGlossary.GetText("selprocfromlist")
        lstProcesses.DataTextField = "Nome"
        lstProcesses.DataValueField = "Id"
        lstProcesses.DataSource = processos
        lstProcesses.DataBind()
        lstProcesses.Items.Insert(0, New ListItem(Services.MngGlossary.GetText("addnewprocess"), "0"))

        pnlStart.Visible = False
        pnlConfirm.Visible = False
        pnlUpdate.Visible = True
        pnlMapping.Visible = False
    End Sub

#End Region

#Region "Update"

    ''' <summary>
    ''' An index above 0 selects an existing process: its name is copied and locked, and its Id
    ''' becomes ProcessId. Index 0 or no selection (-1) leaves ProcessId unchanged and lets the user
    ''' edit the name for a new process.
    ''' </summary>
    Protected Sub btnokUpdate_Click(sender As Object, e As EventArgs) Handles btnokUpdate.Click
        If lstProcesses.SelectedIndex > 0 Then
            txtName.Text = lstProcesses.SelectedItem.Text
            ProcessId = CInt(lstProcesses.SelectedValue)
            txtName.Enabled = False
        Else
            txtName.Enabled = True
        End If
        LoadConfirmation()
    End Sub

#End Region

#Region "Confirm"

    ''' <summary>
    ''' Asks the import service what the import would do for this file, area and ProcessId (0 for a
    ''' new process). It shows the action summary and disables OK when the service reports an
    ''' execution error. The summary rows are rendered by BindMessages, so they must be
    ''' ImportResult.ImportMessage items.
    ''' </summary>
    Private Sub LoadConfirmation()
        ImportParams = Services.Processo.Import.CarregaParametros(FileName, CurrentArea.Id, ProcessId)

        pnlStart.Visible = False
        pnlConfirm.Visible = True
        pnlUpdate.Visible = False
        pnlMapping.Visible = False

        btnConfirmOk.Enabled = Not ImportParams.HasExecutionError
        rptActions.DataSource = ImportParams.ActionSummary
        rptActions.DataBind()
    End Sub

    ''' <summary>
    ''' Confirmation leads to the mapping step; the import itself runs only from btnOKImport_Click.
    ''' </summary>
    Private Sub btnConfirmOk_Click(sender As Object, e As EventArgs) Handles btnConfirmOk.Click
        LoadMapping()
    End Sub

    Private Sub rptActions_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptActions.ItemDataBound
        BindMessages(sender, e)
    End Sub

#End Region

#Region "Mapping"

    ''' <summary>
    ''' Shows the mapping step and binds its repeaters once per wizard run, as guarded by IsMapped.
    ''' Binding again would recreate the repeater rows and discard the selections made in them.
    ''' </summary>
    Private Sub LoadMapping()
        pnlStart.Visible = False
        pnlConfirm.Visible = False
        pnlUpdate.Visible = False
        pnlMapping.Visible = True

        ' The role repeater is bound when the package carries roles or any related item of type
        ' Papel. SLA and entry-point repeaters are bound whenever related items exist.
        If Not IsMapped Then
            If PrepareParameters.Roles IsNot Nothing AndAlso PrepareParameters.Roles.Any() Then
                LoadRoleMapping()
            ElseIf PrepareParameters.RelatedItems?.Any() AndAlso PrepareParameters.RelatedItems.Where(Function(r) r.ItemType = TipoMapeamento.Papel).Select(Function(r) r).Any() Then
                LoadRoleMapping()
            End If

            ' When RelatedItems is Nothing the null-conditional yields Nothing, which If treats as
            ' False, so no SLA or entry-point mapping is loaded.
            If PrepareParameters.RelatedItems?.Any() Then
                LoadSLAMapping()
                LoadEntryPointMapping()
            End If
            IsMapped = True
        End If
    End Sub

    ''' <summary>
    ''' Tries to map each SLA from the package automatically to a local SLA with the same Id and
    ''' Nome. Matches are written through UpdateRelated. At the first SLA without a match the loop
    ''' stops and every SLA item is shown for manual mapping, including those already matched. If
    ''' all match, or there are none, the repeater is hidden.
    ''' </summary>
    Private Sub LoadSLAMapping()
        Dim sLAList = Services.Processo.Configuration.SLA.List()

        ' ToArray takes a snapshot, so the remove and re-add done by UpdateRelated on RelatedItems
        ' does not disturb the loop below.
        Dim itens = (From i In PrepareParameters.RelatedItems
                      Where i.ItemType = TipoMapeamento.SLA
                      Select i).ToArray()

        Dim SLAMappingDone = False
        For Each rel In itens
            Dim relinfo = rel
            Dim defSla = (From s In sLAList
                           Where s.Id = CInt(relinfo.ItemValue) And s.Nome = relinfo.ItemName
                           Select s).FirstOrDefault

            ' Example: package SLAs (3, "Gold") and (7, "Silver") with local SLAs (3, "Gold") and
            ' (7, "Bronze"). The first maps to "3" automatically; the second fails on the name, so
            ' SLAMappingDone becomes True and both rows are listed.
            If (defSla Is Nothing) Then
                SLAMappingDone = True
                Exit For
            Else
                UpdateRelated(rel.ItemType, rel.ItemValue, CStr(defSla.Id))
            End If
        Next

        repSLAs.Visible = True
        If SLAMappingDone Then
            repSLAs.DataSource = itens
            repSLAs.DataBind()
            If repSLAs.Items.Count = 0 Then
                repSLAs.Visible = False
            End If
        Else
            repSLAs.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Sets NewValue on the first related item of the given type whose original ItemValue equals
    ''' itemValue. A matching item must exist. The item is removed and appended again, so it moves
    ''' to the end of the list. Matching uses ItemValue, not NewValue, so the same item can be
    ''' remapped on a later call. Assigning the property stores the list back into ViewState.
    ''' </summary>
    Private Sub UpdateRelated(ByVal itemType As TipoMapeamento, ByVal itemValue As String, ByVal newValue As String)
        Dim PrepareCopy = PrepareParameters
        Dim relItem = (From r In PrepareCopy.RelatedItems
                    Where r.ItemType = itemType And r.ItemValue = itemValue
                    Select r).FirstOrDefault()
        PrepareCopy.RelatedItems.Remove(relItem)
        relItem.NewValue = newValue
        PrepareCopy.RelatedItems.Add(relItem)
        PrepareParameters = PrepareCopy
    End Sub

    ''' <summary>
    ''' Every Papel related item gets a row. The repeater is hidden when there are none.
    ''' </summary>
    Private Sub LoadRoleMapping()
        Dim itens = (From i In PrepareParameters.RelatedItems
                        Where i.ItemType = TipoMapeamento.Papel
                        Select i).ToArray()

        repRoles.DataSource = itens
        repRoles.DataBind()

        If repRoles.Items.Count = 0 Then
            repRoles.Visible = False
        Else
            repRoles.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Each entry-point ItemValue has the form "entryGuid;processId". For example "abc;12" gives
    ''' entryGuid "abc" and procId "12". An item is mapped automatically only when exactly one local
    ''' entry matches. At the first item with zero or several matches the loop stops, and all
    ''' entry-point items are shown for manual choice; otherwise the repeater is hidden.
    ''' </summary>
    Private Sub LoadEntryPointMapping()
        Dim itens = (From i In PrepareParameters.RelatedItems
                    Where i.ItemType = TipoMapeamento.PontoEntrada
                    Select i).ToArray()

        Dim entriesMappingDone = False
        For Each item In itens
            Dim entriesList As String = item.ItemValue
            Dim procId As String = entriesList.Split(";"c)(1)
            Dim entryGuid As String = entriesList.Split(";"c)(0)
            If Services.Processo.Configuration.PontoEntrada.GetAllGuidEntries(procId, entryGuid).Count() <> 1 Then
                entriesMappingDone = True
                Exit For
            Else
                Dim entry = Services.Processo.Configuration.PontoEntrada.GetAllGuidEntries(procId, entryGuid).FirstOrDefault
                UpdateRelated(item.ItemType, item.ItemValue, CStr(entry.Id))
            End If

        Next

        repEntryPoints.Visible = True
        If entriesMappingDone Then
            repEntryPoints.DataSource = itens
            repEntryPoints.DataBind()
            If repEntryPoints.Items.Count = 0 Then
                repEntryPoints.Visible = False
            End If
        Else
            repEntryPoints.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The header row only gets its caption. Each data row shows the SLA name, or "SLA [value]"
    ''' when the name is blank. It keeps the package's original ItemValue in a hidden field for
    ''' btnOKImport_Click and lists the local SLAs, preselecting the one whose Id equals that
    ''' original value when it exists.
    ''' </summary>
    Private Sub repSLAs_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repSLAs.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            DirectCast(e.Item.FindControl("lblname"), Label).Text = Services.MngGlossary.GetText("slamapping")
            Return
        End If

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim rel As RelatedItemsInfo = CType(e.Item.DataItem, RelatedItemsInfo)
            Dim lbl As Label = DirectCast(e.Item.FindControl("lblname"), Label)
            If Not String.IsNullOrWhiteSpace(rel.ItemName) Then
                lbl.Text = Server.HtmlEncode(rel.ItemName)
            Else
                lbl.Text = String.Format("SLA [{0}]", Server.HtmlEncode(rel.ItemValue))
            End If

            Dim hidden As HiddenField = DirectCast(e.Item.FindControl("itemValue"), HiddenField)
            hidden.Value = rel.ItemValue

            Dim ddlSLAs As DropDownList = DirectCast(e.Item.FindControl("lstSLAs"), DropDownList)

            ddlSLAs.DataTextField = "Nome"
            ddlSLAs.DataValueField = "Id"
            ' The SLA list is fetched again for every row.
            ddlSLAs.DataSource = Services.Processo.Configuration.SLA.List()
            ddlSLAs.DataBind()

            If ddlSLAs.Items.FindByValue(hidden.Value) IsNot Nothing Then
                ddlSLAs.Items.FindByValue(hidden.Value).Selected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The prefix of ItemValue decides which picker a role row shows: "u" for a user, "p" for a
    ''' role group, a plain number for a role. Any other value leaves all three pickers hidden.
    ''' </summary>
    Private Sub repRoles_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repRoles.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            DirectCast(e.Item.FindControl("lblname"), Label).Text = Services.MngGlossary.GetText("rolemapping")
            Return
        End If

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim rel As RelatedItemsInfo = DirectCast(e.Item.DataItem, RelatedItemsInfo)

            ' Only the part before the first ';' is kept. It is what the hidden field carries back
            ' on postback and what the prefix tests see.
            If rel.ItemValue.Contains(";") Then
                rel.ItemValue = rel.ItemValue.Split(";"c)(0)
            End If

            Dim lbl As Label = DirectCast(e.Item.FindControl("lblname"), Label)

            Dim hidden As HiddenField = DirectCast(e.Item.FindControl("itemValue"), HiddenField)
            hidden.Value = rel.ItemValue

            Dim userPicker As UserPicker = DirectCast(e.Item.FindControl("impUserPicker"), UserPicker)
            Dim rolePicker As RolePicker = DirectCast(e.Item.FindControl("impRolePicker"), RolePicker)
            Dim roleGroupPicker As RoleGroupPicker = DirectCast(e.Item.FindControl("impRoleGroupPicker"), RoleGroupPicker)
            Dim rolesicon As HtmlGenericControl = DirectCast(e.Item.FindControl("rolesicon"), HtmlGenericControl)
            userPicker.Visible = False
            rolePicker.Visible = False
            roleGroupPicker.Visible = False

            If rel.ItemValue.StartsWith("u") Then
                rolesicon.Attributes.Add("class", "usericon")
                userPicker.Visible = True
                userPicker.Initialize()

                ' For "u15" the package user with Id 15 is looked up.
                Dim userinsert = (From u As IUserInfo In PrepareParameters.Users Where u.Id = CInt(rel.ItemValue.Substring(1)) Select u).FirstOrDefault
                If userinsert IsNot Nothing Then
                    ' A local user is matched by Guid first, then by Login, then by Email; blank
                    ' login or email values are skipped.
                    Dim user = AccessManagement.UserManager.FindUser("Guid", userinsert.Guid)
                    If user Is Nothing Then
                        If Not String.IsNullOrWhiteSpace(userinsert.Login) Then
                            user = AccessManagement.UserManager.FindUser("Login", userinsert.Login)
                        End If
                    End If
                    If user Is Nothing Then
                        If Not String.IsNullOrWhiteSpace(userinsert.Email) Then
                            user = AccessManagement.UserManager.FindUser("Email", userinsert.Email)
                        End If
                    End If
                    If user IsNot Nothing Then
                        userPicker.SelectedValue = CStr(CType(user, DrataVia.Objects.BaseUser).Id)
                    Else
                        ' With no local match, an item valued "ADD:<package user id>" is offered.
                        ' btnOKImport_Click turns that value into a newly created user.
                        userPicker.Items.Add(New RadComboBoxItem(String.Format(Services.MngGlossary.GetText("addnew"), userinsert.FullName), String.Format("ADD:{0}", userinsert.Id)))
                        userPicker.SelectedIndex = 0
                    End If
                Else
                    ' When the id is not among the package users, the row falls back to a local
                    ' user whose FullName equals the item's name.
                    Dim userinsert2 = GetUserByName(rel.ItemName)
                    If userinsert2 IsNot Nothing Then
                        userPicker.SelectedValue = CStr(userinsert2.Id)
                    End If
                End If

            ElseIf rel.ItemValue.StartsWith("p") Then
                ' Role groups only get an initialized picker; nothing is preselected, so the user
                ' must choose one before importing.
                rolesicon.Attributes.Add("class", "rolegroupicon")
                roleGroupPicker.Visible = True
                roleGroupPicker.Initialize()

            ElseIf IsNumeric(rel.ItemValue) Then
                rolesicon.Attributes.Add("class", "roleicon")
                rolePicker.Visible = True
                rolePicker.Initialize()

                ' Roles are matched by Guid, then by name. Unmatched roles get an "ADD:<package
                ' role id>" item, and ids missing from the package fall back to GetRoleByName.
                Dim roleinsert = (From r In PrepareParameters.Roles Where r.Id = CInt(rel.ItemValue) Select r).FirstOrDefault
                If roleinsert IsNot Nothing Then
                    Dim role = AccessManagement.RoleManager.RoleManagement.GetRolebyGuid(roleinsert.Guid)
                    If role Is Nothing Then
                        role = AccessManagement.RoleManager.RoleManagement.GetRolebyName(roleinsert.Name)
                    End If
                    If role IsNot Nothing Then
                        rolePicker.SelectedValue = CStr(role.Id)
                    Else
                        rolePicker.Items.Add(New RadComboBoxItem(String.Format(Services.MngGlossary.GetText("addnew"), roleinsert.Name), String.Format("ADD:{0}", roleinsert.Id)))
                        rolePicker.SelectedIndex = 0
                    End If
                Else
                    Dim roleinsert2 = GetRoleByName(rel.ItemName)
                    If roleinsert2 IsNot Nothing Then
                        rolePicker.SelectedValue = CStr(roleinsert2.Id)
                    End If
                End If
            End If

            ' With a blank ItemName the label keeps its markup text.
            If Not String.IsNullOrWhiteSpace(rel.ItemName) Then
                lbl.Text = Server.HtmlEncode(rel.ItemName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Role list cached in a field, so it is loaded at most once per page instance, on first use by
    ''' GetRoleByName.
    ''' </summary>
    Private _allroles As IEnumerable(Of IRole) = Nothing
    Private ReadOnly Property AllRoles() As IEnumerable(Of IRole)
        Get
            If (_allroles Is Nothing) Then
                _allroles = DrataVia.AccessManagement.RoleManager.RoleManagement.ListRoles(Nothing, Nothing, 0, 0, Nothing)
            End If
            Return _allroles
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive name match that prefers a role with Owner -1 and then one owned by the
    ''' current area's portal. It returns Nothing when neither exists.
    ''' </summary>
    Private Function GetRoleByName(ByVal rolename As String) As IRole
        Dim roleinsert = (From r In AllRoles Where r.Name.Equals(rolename, StringComparison.InvariantCultureIgnoreCase) And r.Owner = -1 Select r).FirstOrDefault
        If roleinsert IsNot Nothing Then
            Return roleinsert
        Else
            roleinsert = (From r In AllRoles Where r.Name.Equals(rolename, StringComparison.InvariantCultureIgnoreCase) And r.Owner = CurrentArea.Portal.Id Select r).FirstOrDefault
        End If

        Return roleinsert
    End Function

    ''' <summary>
    ''' Finds a local user whose FullName equals the given name.
    ''' </summary>
    Private Function GetUserByName(ByVal userName As String) As IUserInfo
        Return UserManager.FindUser("FullName", userName)
    End Function

    ''' <summary>
    ''' Each row keeps "entryGuid;processId" in its hidden field and lists every local entry that
    ''' GetAllGuidEntries returns for it, as "Process::Entry" with the entry Id as value. An
    ''' inactive process gets a trailing "!", for example "Sales::Start!". Nothing is preselected,
    ''' so the first entry is submitted unless the user changes it.
    ''' </summary>
    Private Sub repEntryPoints_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repEntryPoints.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            DirectCast(e.Item.FindControl("lblname"), Label).Text = Services.MngGlossary.GetText("entrymapping")
            Return
        End If

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim rel As RelatedItemsInfo = DirectCast(e.Item.DataItem, RelatedItemsInfo)

            Dim lbl As Label = DirectCast(e.Item.FindControl("lblname"), Label)
            If Not String.IsNullOrWhiteSpace(rel.ItemName) Then
                lbl.Text = Server.HtmlEncode(rel.ItemName)
            Else
                lbl.Text = String.Format(Services.MngGlossary.GetText("genentry"), Server.HtmlEncode(rel.ItemValue))
            End If

            Dim hidden As HiddenField = DirectCast(e.Item.FindControl("itemValue"), HiddenField)
            hidden.Value = rel.ItemValue

            Dim ddlEntries As DropDownList = DirectCast(e.Item.FindControl("lstEntradas"), DropDownList)
            Dim entries = Services.Processo.Configuration.PontoEntrada.GetAllGuidEntries(hidden.Value.Split(CChar(";"))(1), hidden.Value.Split(CChar(";"))(0))
            If entries IsNot Nothing Then
                For Each entry In entries
                    Dim proc As Objects.Processo = Services.Processo.GetInfo(entry.ProcessoId)
                    If proc.Ativo Then
                        ddlEntries.Items.Add(New ListItem(String.Format("{0}::{1}", proc.Nome, entry.Nome), CStr(entry.Id)))
                    Else
                        ddlEntries.Items.Add(New ListItem(String.Format("{0}::{1}!", proc.Nome, entry.Nome), CStr(entry.Id)))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts each mapping row into a new value, writes it through UpdateRelated, then runs the
    ''' import and shows its outcome. A row failing validation shows an alert and leaves without
    ''' importing. Rows processed before it keep their updates, and any users or roles created for
    ''' them remain.
    ''' </summary>
    Private Sub btnOKImport_Click(sender As Object, e As EventArgs) Handles btnOKImport.Click
        pnlMapping.Visible = True

        Dim itemval As String
        Dim itemnewval As String
        Dim itemnewvalRoleName As String
        Dim itemnewid As Integer
        Dim newrole As IRole

        For Each rep As RepeaterItem In repRoles.Items
            itemval = (DirectCast(rep.FindControl("itemValue"), HiddenField)).Value
            ' A role value that is neither "u", "p" nor numeric is mapped to itself.
            itemnewval = itemval
            If itemval.StartsWith("u") Then
                Dim userp = DirectCast(rep.FindControl("impUserPicker"), UserPicker)
                If String.IsNullOrWhiteSpace(userp.SelectedValue) OrElse userp.SelectedValue.Equals("0") Then
                    Dim namelbl = DirectCast(rep.FindControl("lblname"), Label)
                    ScriptManager.RegisterStartupScript(updImportPanel, GetType(String), "Error", String.Format("alert('{0}');", String.Format(Services.MngGlossary.GetText("errusrmap"), namelbl.Text)), True)
                    Exit Sub
                End If

                Dim newvalue = String.Empty
                ' "ADD:15" creates a local copy of package user 15. If AddUser returns 42 the new
                ' value becomes "u42"; a return of 0 means creation failed.
                If userp.SelectedValue.StartsWith("ADD:") Then
                    newvalue = AddUser(CInt(userp.SelectedValue.Split(":"c)(1))).ToString()
                    If newvalue = "0" Then
                        Dim namelbl = DirectCast(rep.FindControl("lblname"), Label)
                        ScriptManager.RegisterStartupScript(updImportPanel, GetType(String), "Error", String.Format("alert('{0}');", String.Format(Services.MngGlossary.GetText("errusrmap"), namelbl.Text)), True)
                        Exit Sub
                    End If
                Else
                    newvalue = userp.SelectedValue
                End If
                itemnewval = String.Format("u{0}", newvalue)
            ElseIf itemval.StartsWith("p") Then
                Dim roleng = DirectCast(rep.FindControl("impRoleGroupPicker"), RoleGroupPicker)
                If String.IsNullOrWhiteSpace(roleng.SelectedValue) OrElse roleng.SelectedValue.Equals("0") Then
                    Dim namelbl = DirectCast(rep.FindControl("lblname"), Label)
                    ScriptManager.RegisterStartupScript(updImportPanel, GetType(String), "Error", String.Format("alert('{0}');", String.Format(Services.MngGlossary.GetText("errrolemap"), namelbl.Text)), True)
                    Exit Sub
                End If
                itemnewval = String.Format("p{0}", roleng.SelectedValue)
            ElseIf IsNumeric(itemval) Then
                Dim rolep = DirectCast(rep.FindControl("impRolePicker"), RolePicker)
                If String.IsNullOrWhiteSpace(rolep.SelectedValue) OrElse rolep.SelectedValue.Equals("0") Then
                    Dim namelbl = DirectCast(rep.FindControl("lblname"), Label)
                    ScriptManager.RegisterStartupScript(updImportPanel, GetType(String), "Error", String.Format("alert('{0}');", String.Format(Services.MngGlossary.GetText("errrgmap"), namelbl.Text)), True)
                    Exit Sub
                End If
                itemnewvalRoleName = String.Empty
                ' An "ADD:" role is created from the package role's Guid and Name. An Owner of -1
                ' is kept, any other owner becomes the current portal. The new value is the
                ' created role's id, with no prefix.
                If rolep.SelectedValue.StartsWith("ADD:") Then
                    Dim roleinsert = (From r In PrepareParameters.Roles Where r.Id = CInt(rolep.SelectedValue.Split(":"c)(1)) Select r).First
                    newrole = AccessManagement.RoleManager.RoleManagement.GetObject()
                    newrole.Enabled = True
                    newrole.Guid = roleinsert.Guid
                    newrole.Name = roleinsert.Name
                    If roleinsert.Owner = -1 Then
                        newrole.Owner = roleinsert.Owner
                    Else
                        newrole.Owner = CurrentArea.Portal.Id
                    End If
                    itemnewid = AccessManagement.RoleManager.RoleManagement.AddRole(newrole)
                    itemnewvalRoleName = itemnewid.ToString()
                Else
                    itemnewvalRoleName = rolep.SelectedValue
                End If
                itemnewval = itemnewvalRoleName
            End If

            UpdateRelated(TipoMapeamento.Papel, itemval, itemnewval)
        Next

        ' Only rows shown in the repeaters are read here. Items matched automatically got their
        ' NewValue while the mapping step was loading.
        For Each rep As RepeaterItem In repSLAs.Items
            itemval = (DirectCast(rep.FindControl("itemValue"), HiddenField)).Value
            itemnewval = (DirectCast(rep.FindControl("lstSLAs"), DropDownList)).SelectedValue
            UpdateRelated(TipoMapeamento.SLA, itemval, itemnewval)
        Next

        For Each rep As RepeaterItem In repEntryPoints.Items
            itemval = (DirectCast(rep.FindControl("itemValue"), HiddenField)).Value
            itemnewval = (DirectCast(rep.FindControl("lstEntradas"), DropDownList)).SelectedValue
            UpdateRelated(TipoMapeamento.PontoEntrada, itemval, itemnewval)
        Next

        pnlMapping.Visible = False
        pnlResult.Visible = True

        ' RelatedMapping hands the updated related items, with their NewValue entries, to the
        ' import service.
        ImportParams.FileName = FileName
        ImportParams.RelatedMapping = PrepareParameters.RelatedItems
        ImportParams.ProcessName = txtName.Text
        Dim result = Services.Processo.Import.ImportaProcesso(ImportParams)

        ' The title depends on both the outcome and ProcessId. Success titles also receive the
        ' resulting process id as the second format argument, and the process name is HTML-encoded
        ' in every case.
        If result.Result = Objects.ImportResult.ResultType.Errors Then
            If ProcessId > 0 Then
                lblresultTitle.Text = String.Format(Services.MngGlossary.GetText("imperrupdate"), Server.HtmlEncode(txtName.Text))
            Else
                lblresultTitle.Text = String.Format(Services.MngGlossary.GetText("imperrimport"), Server.HtmlEncode(txtName.Text))
            End If
        Else
            If ProcessId > 0 Then
                lblresultTitle.Text = String.Format(Services.MngGlossary.GetText("impokupdate"), Server.HtmlEncode(txtName.Text), result.ProcessId)
            Else
                lblresultTitle.Text = String.Format(Services.MngGlossary.GetText("impokimport"), Server.HtmlEncode(txtName.Text), result.ProcessId)
            End If
        End If

        rptMessages.DataSource = result.Messages
        rptMessages.DataBind()
    End Sub

    ''' <summary>
    ''' Creates a local user from package user userId by copying email, login, full name and Guid,
    ''' with Owner -1 and Location 1. It then creates a matching membership account and returns the
    ''' new local id. It returns 0 on any failure: an exception, including a missing package user,
    ''' is logged as a server error.
    ''' </summary>
    Private Function AddUser(ByVal userId As Integer) As Integer
        Try
            Dim originuser = (From u In PrepareParameters.Users Where u.Id = userId Select u).First
            Dim newuser = AdvancedManagement.UserInfoManager.GetUserObject()
            newuser.Email = originuser.Email
            newuser.Login = originuser.Login
            newuser.FullName = originuser.FullName
            newuser.Guid = originuser.Guid
            newuser.Owner = -1
            newuser.Location = 1

            Dim intNewuserId = AdvancedManagement.UserInfoManager.AddUser(newuser)
            If intNewuserId = 0 Then
                Throw New Exception
            End If

            ' Cria o usuário no membership
            Dim status As MembershipCreateStatus
            ' The membership account gets random generated values for both the password and the
            ' answer, is created not approved (isApproved False) and uses the new local id as
            ' provider key.
            Membership.CreateUser(newuser.Login, Membership.GeneratePassword(Membership.MinRequiredPasswordLength, Membership.MinRequiredNonAlphanumericCharacters), newuser.Email, "NOQUESTIONSET", Membership.GeneratePassword(Membership.MinRequiredPasswordLength, Membership.MinRequiredNonAlphanumericCharacters), False, intNewuserId, status)
            If status <> MembershipCreateStatus.Success Then
                ' When the membership account cannot be created, the local user just added is
                ' deleted, so no half-created user is left.
                AdvancedManagement.UserInfoManager.DeleteUser(intNewuserId)
                Return 0
            End If

            Return intNewuserId
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.ServerError, "Process Import AddUser", ex.ToString(), EventCodes.ValdaRexError, Nothing)
        End Try
        Return 0
    End Function

    Private Sub rptMessages_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptMessages.ItemDataBound
        BindMessages(sender, e)
    End Sub

    ''' <summary>
    ''' Shared by the action summary and the result repeaters. Warning rows and Error rows get their
    ''' own CSS class and caption, and any other type is shown as OK. Header rows and rows without a
    ''' data item are skipped, and the message text is HTML-encoded.
    ''' </summary>
    Private Sub BindMessages(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            If e.Item.DataItem Is Nothing Then Exit Sub

            Dim imp = CType(e.Item.DataItem, ImportResult.ImportMessage)
            Dim lbltype As Label = DirectCast(e.Item.FindControl("lbltype"), Label)
            Dim cssClass As String = String.Empty
            Dim typename As String = String.Empty
            Select Case imp.Type
                Case ImportResult.MessageType.Warning
                    cssClass = "messageWarning"
                    typename = Services.MngGlossary.GetText("impwarning")
                Case ImportResult.MessageType.Error
                    cssClass = "messageError"
                    typename = Services.MngGlossary.GetText("imperror")
                Case Else
                    cssClass = "messageOK"
                    typename = Services.MngGlossary.GetText("impok")
            End Select

            lbltype.Text = typename
            lbltype.CssClass = cssClass

            Dim lblmsg As Label = DirectCast(e.Item.FindControl("lblMessage"), Label)
            lblmsg.Text = Server.HtmlEncode(imp.Message)
            lblmsg.CssClass = cssClass
        End If
    End Sub

#End Region

End Class
