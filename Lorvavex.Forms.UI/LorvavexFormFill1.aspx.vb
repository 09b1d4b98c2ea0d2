' Edits the form-fill settings of one workflow activity. The user picks a published form from the
' process's area, maps form fields to process context values, chooses how the form item is opened,
' sets attachment naming and access, picks sections to show or disable, and can add a message tab.
' On first load the page localizes its controls, fills the form list, then assigns the saved
' configuration through the CurrentConfig setter, which rebuilds the UI. The chosen form and the
' field mappings live in ViewState across postbacks, while activity, process, area and context
' data are loaded lazily once per request. OK validates, rebuilds a FormWorkflowConfig from the
' controls through the getter and saves it.
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Structs
Imports Telerik.Web.UI
Imports System.Linq
Imports DrataVia.WFWorkflow.Services
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Engine.Configuration
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports Lorvavex.Forms.Engine.Workflow.Configuration
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Objects
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Library
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Public Class LorvavexFormFill1
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Returns the same constant identifier string on every call, as the ComponentEditorFactory
    ''' base requires this override.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "08C0F195-D685-49D3-94BA-0FFAB06E2C1A"
        End Get
    End Property


#Region "Propriedades"
    Private _ActivityInfo As Atividade = Nothing
    ''' <summary>
    ''' Loaded on first use from the inherited ItemId and cached only for the current request;
    ''' CurrentProcess, AreaId and ContextValues all derive from it.
    ''' </summary>
    Private ReadOnly Property ActivityInfo As Atividade
        Get
            If _ActivityInfo Is Nothing Then
                _ActivityInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
            End If
            Return _ActivityInfo
        End Get
    End Property

    Private _CurrentProcess As DrataVia.WFWorkflow.Objects.Processo = Nothing
    Private ReadOnly Property CurrentProcess As DrataVia.WFWorkflow.Objects.Processo
        Get
            If _CurrentProcess Is Nothing Then
                _CurrentProcess = DrataVia.WFWorkflow.Services.Processo.GetInfo(ActivityInfo.ProcessoId)
            End If
            Return _CurrentProcess
        End Get
    End Property

    Private _AreaId As Integer = 0
    ''' <summary>
    ''' Zero is the "not loaded" marker, so an area id of 0 would be fetched again on each read.
    ''' </summary>
    Private ReadOnly Property AreaId As Integer
        Get
            If _AreaId = 0 Then
                _AreaId = CurrentProcess.AreaId
            End If
            Return _AreaId
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the chosen published form survives postbacks; the getter treats a
    ''' missing entry as Nothing, and ClearFields assigns Nothing to reset it.
    ''' </summary>
    Private Property CurrentForm As Lorvavex.Forms.Objects.PublishedForm
        Get
            If ViewState("CurentForm") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("CurentForm"), Lorvavex.Forms.Objects.PublishedForm)
            End If
        End Get
        Set(value As Lorvavex.Forms.Objects.PublishedForm)
            ViewState.Add("CurentForm", value)
        End Set
    End Property

    Private _FormFields As IEnumerable(Of ControlConfig) = Nothing
    ''' <summary>
    ''' Computed from CurrentForm on first access and cached for the rest of the request, so it
    ''' reflects whichever form was current at that first access.
    ''' </summary>
    Friend ReadOnly Property FormFields As IEnumerable(Of ControlConfig)
        Get
            If _FormFields Is Nothing Then
                _FormFields = ConfigurationManager.GetFieldsConfiguration(CurrentForm, True)
            End If
            Return _FormFields
        End Get
    End Property

    ''' <summary>
    ''' Maps a form field alias (the key) to the value chosen in ddlFillValue. It is stored in
    ''' ViewState, so a changed dictionary must be assigned back to persist it.
    ''' </summary>
    Private Property FormFill As Dictionary(Of String, String)
        Get
            If ViewState("FormFill") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("FormFill"), Dictionary(Of String, String))
            End If
        End Get
        Set(value As Dictionary(Of String, String))
            ViewState.Add("FormFill", value)
        End Set
    End Property

    Private _ContextValues As IEnumerable(Of ContextVariable)
    ''' <summary>
    ''' Context data of the current process, used by rptFields_ItemDataBound to turn a stored path
    ''' into a display name and icon.
    ''' </summary>
    Private ReadOnly Property ContextValues As IEnumerable(Of ContextVariable)
        Get
            If _ContextValues Is Nothing Then
                _ContextValues = DrataVia.WFWorkflow.Services.Tools.ListProcessContextData(CurrentProcess.Id)
            End If
            Return _ContextValues
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Runs only on the first request, in a fixed order: the ddlItemOpen items and the form list
    ''' must exist before LoadConfig's setter selects values in them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object,
                            ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadFormsList()
            LoadConfig()
        End If
    End Sub

    ''' <summary>
    ''' Sets localized texts and the default visibility. Panels that depend on a loaded form stay
    ''' hidden until LoadFields or the config setter shows them.
    ''' </summary>
    Private Sub TrataRegionalization()
        tsConfig.Tabs(0).Text = MngGlossary.GetText("configs")
        tsConfig.Tabs(1).Text = MngGlossary.GetText("frmcontrol")
        tsConfig.Tabs(2).Text = MngGlossary.GetText("frmmessage")

        lblFormSel.Text = MngGlossary.GetText("selectform")

        lblShowdivs.Text = MngGlossary.GetText("viewsections")
        lblDisableDivs.Text = MngGlossary.GetText("disabledsec")

        chkChangeAlias.Text = MngGlossary.GetText("changealias")
        lblAlias.Text = MngGlossary.GetText("attname")
        lblAccess.Text = MngGlossary.GetText("T126")

        lblItemOpen.Text = MngGlossary.GetText("itemsel")
        lnkNewForm.Text = MngGlossary.GetText("createform")

        ' Item values are the integer enum values, which CheckItemOpen, CurrentConfig and
        ' ValidateFields convert back.
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("wfattached"), CInt(FormWorkflowSelectionType.ItemCurrent)))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("createempty"), CInt(FormWorkflowSelectionType.NewEmpty)))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("atttoitem"), CInt(FormWorkflowSelectionType.ItemAttachment)))
        ddlItemOpen.Items.Add(New ListItem(MngGlossary.GetText("selitem"), CInt(FormWorkflowSelectionType.ItemDDS)))

        chkFillOnly.Text = MngGlossary.GetText("fillonly")

        chkAddMessage.Text = MngGlossary.GetText("addmsg")

        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        btnAdd.Text = MngGlossary.GetText("addfield")
        btnCancelEdit.Text = Glossary.GetText("cancel")

        chkStartWithForm.Text = MngGlossary.GetText("startwithform")
        chkFormTabFirst.Text = MngGlossary.GetText("formtabfirst")
        lblTabTextForm.Text = MngGlossary.GetText("formtabtext")
        lblTabTextMsg.Text = MngGlossary.GetText("messagetabtext")

        chkPartial.Text = MngGlossary.GetText("allowpsave")
        chkSavePDF.Text = MngGlossary.GetText("saveHTML")

        phSelDIVs.Visible = False
        pnlAttName.Visible = False
        pnlItemId.Visible = False
        tsConfig.Tabs(1).Enabled = False
        tsConfig.Tabs(2).Visible = False
        pnlPartial.Visible = False

        ' The update-parent option appears only for subprocess items, and the getter ignores its
        ' Checked state while it is hidden.
        If IsSubProcessItem Then
            chkUpdateParent.Text = MngGlossary.GetText("updateroot")
            chkUpdateParent.Visible = True
        Else
            chkUpdateParent.Visible = False
        End If

        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

        ' The new-form link carries the area id encrypted, pointing the editor at the same area as
        ' this form list.
        lnkNewForm.NavigateUrl = $"/WFAdmin/LorvavexForms/FormEdit.aspx?AREAID={Encryption.EncNumber(AreaId)}"
    End Sub

#Region "Preenchimento de dados"

#Region "Dados do Formulário e Anexo"
    ''' <summary>
    ''' Both value pickers are scoped to the current process id so they offer that process's values.
    ''' </summary>
    Private Sub LoadFormsList()
        EditorTools.UpdateFormsDropDownList(ddlForms, AreaId)
        ddlFillValue.ProcessId = CurrentProcess.Id
        ddlItemId.ProcessId = CurrentProcess.Id
    End Sub

    Private Sub chkChangeAlias_CheckedChanged(sender As Object, e As EventArgs) Handles chkChangeAlias.CheckedChanged
        CheckAttName()
    End Sub

    ''' <summary>
    ''' Shared by the checkbox handler and the config setter, so the alias panel matches the
    ''' checkbox in both paths.
    ''' </summary>
    Private Sub CheckAttName()
        pnlAttName.Visible = chkChangeAlias.Checked

    End Sub

    Private Sub ddlItemOpen_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlItemOpen.SelectedIndexChanged
        CheckItemOpen()
    End Sub

    ''' <summary>
    ''' Resets the panel first. Only ItemAttachment and ItemDDS need an extra item argument, each
    ''' with its own label; ItemCurrent and NewEmpty leave the panel hidden.
    ''' </summary>
    Private Sub CheckItemOpen()
        pnlItemId.Visible = False

        Select Case CType(ddlItemOpen.SelectedValue, FormWorkflowSelectionType)
            Case FormWorkflowSelectionType.ItemAttachment
                pnlItemId.Visible = True
                lblItemId.Text = MngGlossary.GetText("selwfidds")
            Case FormWorkflowSelectionType.ItemDDS
                pnlItemId.Visible = True
                lblItemId.Text = MngGlossary.GetText("selformidds")
        End Select

    End Sub

    Private Sub chkAddMessage_CheckedChanged(sender As Object, e As EventArgs) Handles chkAddMessage.CheckedChanged
        CheckMensagem()
    End Sub

    ''' <summary>
    ''' The message tab is visible only while the checkbox is set; the getter also requires
    ''' non-blank content before saving message settings.
    ''' </summary>
    Private Sub CheckMensagem()
        tsConfig.Tabs(2).Visible = chkAddMessage.Checked
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadFields()
    End Sub
#End Region

#Region "Dados do Preenchimento"
    ''' <summary>
    ''' Clears only when the form actually changes. Example: with form "A" loaded, choosing "B"
    ''' wipes the mappings and loads the last published "B"; choosing "A" again keeps the mappings
    ''' and only refreshes the tab state. A blank selection, or a form with no published
    ''' configuration, leaves everything cleared with the fields tab disabled.
    ''' </summary>
    Private Sub LoadFields()
        Dim clear = CurrentForm Is Nothing OrElse CurrentForm.Apelido <> ddlForms.SelectedValue

        If clear Then
            ClearFields()
        End If

        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim pubForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(ddlForms.SelectedValue)
            If pubForm IsNot Nothing AndAlso _
                Not String.IsNullOrWhiteSpace(pubForm.Configuration) Then
                If clear Then
                    CurrentForm = pubForm
                    Dim formExeConfig As FormExecConfig = ConfigurationManager.GetExecConfiguration(pubForm)

                    If formExeConfig IsNot Nothing Then
                        ' The partial-save option is offered only when the form's execution
                        ' settings allow partial saving, and is hidden when those settings cannot
                        ' be read.
                        pnlPartial.Visible = formExeConfig.AllowPartialSave
                    Else
                        pnlPartial.Visible = False
                    End If

                    BindDIVs()

                    LoadFormFields()
                End If

                tsConfig.Tabs(1).Enabled = Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Binds the same selectable sections to both checklists, using Apelido as text and value,
    ''' which is what GetShowDIVS and the setter match on. With no selectable sections the
    ''' placeholder stays hidden.
    ''' </summary>
    Private Sub BindDIVs()
        Dim selectables = ConfigurationManager.GetSelectableDIVS(CurrentForm)

        If selectables IsNot Nothing AndAlso _
            selectables.Any Then
            chkShowDIVs.DataTextField = "Apelido"
            chkShowDIVs.DataValueField = "Apelido"
            chkShowDIVs.DataSource = selectables
            chkShowDIVs.DataBind()

            chkDisableDivs.DataTextField = "Apelido"
            chkDisableDivs.DataValueField = "Apelido"
            chkDisableDivs.DataSource = selectables
            chkDisableDivs.DataBind()

            phSelDIVs.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Resets the form, disables the fields tab and drops all mappings; binding the repeater to
    ''' Nothing empties it.
    ''' </summary>
    Private Sub ClearFields()
        CurrentForm = Nothing
        phSelDIVs.Visible = False
        tsConfig.Tabs(1).Enabled = False
        ddlFormFields.Items.Clear()
        FormFill = Nothing
        BindFormFill()
    End Sub

    ''' <summary>
    ''' Rebuilds the field list sorted by title, with an empty-valued prompt first. Fields already
    ''' in FormFill are left out, so each field can be mapped only once.
    ''' </summary>
    Private Sub LoadFormFields()
        ddlFormFields.Items.Clear()

        ddlFormFields.Items.Add(New ListItem(MngGlossary.GetText("selfield"), String.Empty))

        Dim filledFields As New List(Of String)
        If FormFill IsNot Nothing Then
            filledFields = FormFill.Keys.ToList
        End If

        For Each field In (From f In FormFields Select f Order By f.TituloOuApelido)
            If Not filledFields.Contains(field.Apelido) Then
                ddlFormFields.Items.Add(New ListItem(field.TituloOuApelido, field.Apelido))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Works in two modes. When adding, the field list is visible and a field must be chosen. When
    ''' editing, rptFields_ItemCommand has hidden the list and put the key in hidEditAlias, so the
    ''' field check is skipped. A fill value is required in both modes.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        If Not ddlFormFields.Visible OrElse _
            Not String.IsNullOrWhiteSpace(ddlFormFields.SelectedValue) Then
            If Not String.IsNullOrWhiteSpace(ddlFillValue.GetSelectedValue) Then
                Dim fill = FormFill
                If fill Is Nothing Then
                    fill = New Dictionary(Of String, String)
                End If

                If String.IsNullOrWhiteSpace(hidEditAlias.Value) Then
                    ' Dictionary.Add throws on a duplicate key. Removing the field from the list
                    ' right after means it cannot be offered again.
                    fill.Add(ddlFormFields.SelectedValue, ddlFillValue.GetSelectedValue)
                    ddlFormFields.Items.Remove(ddlFormFields.SelectedValue)
                Else
                    ' Overwrites the existing mapping, then returns the controls to add mode.
                    fill(hidEditAlias.Value) = ddlFillValue.GetSelectedValue
                    hidEditAlias.Value = String.Empty
                    lblEditTitle.Text = String.Empty
                    lblEditTitle.Visible = False
                    ddlFormFields.Visible = True
                    btnAdd.Text = MngGlossary.GetText("addfield")
                End If
                ' Assigned back so a newly created dictionary, or the changed one, is stored in
                ' ViewState.
                FormFill = fill

                ddlFillValue.ClearSelection()
                ddlFillValue.SetSelectedValue(String.Empty)

                BindFormFill()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt does not shift items not yet visited. The config setter calls it
    ''' to drop already-mapped fields from a list built before the mappings were restored.
    ''' </summary>
    Private Sub UpdateFormFields()
        If FormFill IsNot Nothing AndAlso
            FormFill.Keys.Count > 0 Then
            For index As Integer = ddlFormFields.Items.Count - 1 To 0 Step -1
                If FormFill.Keys.Contains(ddlFormFields.Items.Item(index).Value) Then
                    ddlFormFields.Items.RemoveAt(index)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A Dictionary source gives one KeyValuePair per repeater item, which ItemDataBound casts
    ''' back.
    ''' </summary>
    Private Sub BindFormFill()
        rptFields.DataSource = FormFill
        rptFields.DataBind()
    End Sub

    Private Sub rptFields_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        ' The header row gets localized column titles; only data rows carry mappings.
        If e.Item.ItemType = ListItemType.Header Then
            DirectCast(e.Item.FindControl("litField"), Literal).Text = MngGlossary.GetText("T77")
            DirectCast(e.Item.FindControl("litValue"), Literal).Text = MngGlossary.GetText("msgvalue")

        End If
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim keyValue As KeyValuePair(Of String, String) = e.Item.DataItem

            ' Shows the stored key, which is the field alias, not the field title.
            DirectCast(e.Item.FindControl("lblFieldName"), Label).Text = keyValue.Key


            Dim imgIcon As Image = DirectCast(e.Item.FindControl("imgIcon"), Image)
            Dim lblFieldValue As Label = DirectCast(e.Item.FindControl("lblFieldValue"), Label)
            ' Looks the stored value up as a context path, ignoring case. On a match the row shows
            ' the context item's icon and name; otherwise it shows the raw stored value with no
            ' icon.
            Dim value = (From v In ContextValues
                         Where v.Path.Equals(keyValue.Value, StringComparison.InvariantCultureIgnoreCase) _
                       Select v).FirstOrDefault
            If value IsNot Nothing Then
                imgIcon.Visible = True
                imgIcon.ImageUrl = value.Icon
                lblFieldValue.Text = value.Name
            Else
                imgIcon.Visible = False
                lblFieldValue.Text = keyValue.Value
            End If

            ' Both buttons carry the field alias so ItemCommand can find the mapping.
            Dim imgEditField As ImageButton = DirectCast(e.Item.FindControl("editField"), ImageButton)
            imgEditField.CommandName = "EDITFIELD"
            imgEditField.CommandArgument = keyValue.Key

            Dim imgRemoveField As ImageButton = DirectCast(e.Item.FindControl("removeField"), ImageButton)
            imgRemoveField.CommandName = "REMOVEFIELD"
            imgRemoveField.CommandArgument = keyValue.Key
        End If
    End Sub

    ''' <summary>
    ''' EDITFIELD switches btnAdd into update mode by hiding the field list and filling
    ''' hidEditAlias. REMOVEFIELD deletes the mapping and rebuilds the list so the field can be
    ''' chosen again.
    ''' </summary>
    Private Sub rptFields_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptFields.ItemCommand
        If e.CommandName = "EDITFIELD" Then
            ddlFormFields.Visible = False

            ' First throws if the alias is not among the current form's fields.
            Dim field As ControlConfig = (From f In FormFields
                                          Where f.Apelido = CStr(e.CommandArgument)
                                          Select f).First

            lblEditTitle.Text = field.TituloOuApelido
            hidEditAlias.Value = CStr(e.CommandArgument)
            lblEditTitle.Visible = True
            btnAdd.Text = MngGlossary.GetText("updfield")

            ' Preloads the picker with the current value so the user edits rather than retypes it.
            ddlFillValue.SetSelectedValue(FormFill.Item(CStr(e.CommandArgument)))
        ElseIf e.CommandName = "REMOVEFIELD" Then
            Dim _fill = FormFill
            _fill.Remove(CStr(e.CommandArgument))
            FormFill = _fill
            LoadFormFields()
            BindFormFill()
        End If
    End Sub

#End Region

#End Region

#Region "Configuração"
    ''' <summary>
    ''' Reads the saved configuration and assigns it through the CurrentConfig setter, which fills
    ''' all controls.
    ''' </summary>
    Private Sub LoadConfig()
        CurrentConfig = Engine.Workflow.Configuration.LorvavexFormFill.GetFormFillConfig(ActivityInfo)
    End Sub

    ''' <summary>
    ''' Returns the selected section names joined with ";", for example "Header;Notes", or an empty
    ''' string when the section placeholder is hidden or nothing is selected. The setter splits on
    ''' the same separator.
    ''' </summary>
    Private Function GetShowDIVS() As String
        If phSelDIVs.Visible AndAlso _
            chkShowDIVs.Items.Cast(Of Object).Where(Function(d) DirectCast(d, ListItem).Selected).Select(Function(d) d).Any Then
            Return String.Join(";", chkShowDIVs.Items.Cast(Of Object).Where(Function(d) DirectCast(d, ListItem).Selected).Select(Function(d) DirectCast(d, ListItem).Value))
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same rule as GetShowDIVS, applied to the disabled-sections list.
    ''' </summary>
    Private Function GetDisabledDIVS() As String
        If phSelDIVs.Visible AndAlso _
            chkDisableDivs.Items.Cast(Of Object).Where(Function(d) DirectCast(d, ListItem).Selected).Select(Function(d) d).Any Then
            Return String.Join(";", chkDisableDivs.Items.Cast(Of Object).Where(Function(d) DirectCast(d, ListItem).Selected).Select(Function(d) DirectCast(d, ListItem).Value))
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' The getter builds a new config from the current control state on each read; nothing is
    ''' cached. The setter pushes a saved config into the controls.
    ''' </summary>
    Private Property CurrentConfig As FormWorkflowConfig
        Get
            Dim config As New FormWorkflowConfig With {.ActivityId = ItemId,
                    .AllowPartialSave = If(pnlPartial.Visible, chkPartial.Checked, False),
                    .AttachmentAccess = listaacesso.SelectedValues,
                    .AttachmentAlias = If(chkChangeAlias.Checked, txtAlias.Text, String.Empty),
                    .FillFields = FormFill,
                    .FormAlias = ddlForms.SelectedValue,
                    .FormFillOnly = chkFillOnly.Checked,
                    .SelectionType = CInt(ddlItemOpen.SelectedValue),
                    .SavePDFFile = chkSavePDF.Checked,
                    .UpdateRoot = (chkUpdateParent.Visible AndAlso chkUpdateParent.Checked),
                    .ShowDivs = GetShowDIVS,
                    .DisabledDivs = GetDisabledDIVS}
            ' Only these two selection types store an item argument; other types leave
            ' SelectionArgument unset.
            If config.SelectionType = FormWorkflowSelectionType.ItemAttachment OrElse
                    config.SelectionType = FormWorkflowSelectionType.ItemDDS Then
                config.SelectionArgument = ddlItemId.GetSelectedValue
            End If

            ' Fill-only mode always turns partial saving off, whatever the checkbox says.
            If config.FormFillOnly Then
                config.AllowPartialSave = False
            End If

            ' Message settings are written only when the tab is enabled and has non-blank content;
            ' otherwise they keep their defaults.
            If chkAddMessage.Checked AndAlso
                Not String.IsNullOrWhiteSpace(htmlMessage.Content) Then
                config.FormTabFirst = chkFormTabFirst.Checked
                config.StartWithFormTab = chkStartWithForm.Checked
                config.MessageTabTitle = txtMessageTabTitle.Text
                config.FormTabTitle = txtFormTabTitle.Text
                config.MessageTabContent = htmlMessage.Content
            End If

            Return config
        End Get
        Set(value As FormWorkflowConfig)
            ' Applies the config only if its form still appears in the list; otherwise the
            ' controls keep their defaults.
            If ddlForms.Items.FindByValue(value.FormAlias) IsNot Nothing Then
                ' Clearing first makes CurrentForm Nothing, so LoadFields always takes its
                ' clearing path and reloads sections and fields for this form.
                ClearFields()
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(value.FormAlias).Selected = True
                LoadFields()


                If Not String.IsNullOrWhiteSpace(value.ShowDivs) Then
                    chkShowDIVs.ClearSelection()
                    ' Empty pieces and names no longer in the list are ignored.
                    For Each ShowDIVs In value.ShowDivs.Split(";")
                        If Not String.IsNullOrWhiteSpace(ShowDIVs) AndAlso _
                            chkShowDIVs.Items.FindByValue(ShowDIVs) IsNot Nothing Then
                            chkShowDIVs.Items.FindByValue(ShowDIVs).Selected = True
                        End If
                    Next
                End If

                If Not String.IsNullOrWhiteSpace(value.DisabledDivs) Then
                    chkDisableDivs.ClearSelection()
                    For Each DisabledDivs In value.DisabledDivs.Split(";")
                        If Not String.IsNullOrWhiteSpace(DisabledDivs) AndAlso _
                            chkDisableDivs.Items.FindByValue(DisabledDivs) IsNot Nothing Then
                            chkDisableDivs.Items.FindByValue(DisabledDivs).Selected = True
                        End If
                    Next
                End If

                If Not String.IsNullOrWhiteSpace(value.AttachmentAlias) Then
                    chkChangeAlias.Checked = True
                    txtAlias.Text = value.AttachmentAlias
                End If

                CheckAttName()

                ' The value must match one of the integer item values added in
                ' TrataRegionalization.
                ddlItemOpen.SelectedValue = CStr(value.SelectionType)
                CheckItemOpen()

                If Not String.IsNullOrWhiteSpace(value.SelectionArgument) Then
                    ddlItemId.SetSelectedValue(value.SelectionArgument)
                End If

                listaacesso.SelectedValues = value.AttachmentAccess

                chkPartial.Checked = value.AllowPartialSave
                chkSavePDF.Checked = value.SavePDFFile
                ' The message tab counts as enabled exactly when saved content is non-blank, the
                ' same rule the getter uses.
                chkAddMessage.Checked = Not String.IsNullOrWhiteSpace(value.MessageTabContent)
                CheckMensagem()
                chkFillOnly.Checked = value.FormFillOnly
                ' Mappings are restored after LoadFields cleared them; UpdateFormFields then
                ' removes the mapped fields from the list LoadFormFields built without them.
                FormFill = value.FillFields
                BindFormFill()
                UpdateFormFields()

                chkUpdateParent.Checked = value.UpdateRoot

                If chkAddMessage.Checked Then
                    chkFormTabFirst.Checked = value.FormTabFirst
                    chkStartWithForm.Checked = value.StartWithFormTab
                    txtMessageTabTitle.Text = value.MessageTabTitle
                    txtFormTabTitle.Text = value.FormTabTitle
                    htmlMessage.Content = value.MessageTabContent
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Validates, saves through the activity configuration and closes. Any exception is logged with
    ''' its details and the user sees the localized E4 message.
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            If Not ValidateFields Then
                Exit Sub
            End If

            Engine.Workflow.Configuration.LorvavexFormFill.SaveActivityConfig(ActivityInfo, CurrentConfig)
            CloseAndRefresh()
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Erro, "WorkflowFormFill", ex.ToString, DrataVia.Monitoring.EventCodes.WorkflowData)
            Erro("E4")
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first failure with one alert: a form must be chosen, ItemDDS and ItemAttachment
    ''' need an item argument, and fill-only mode needs at least one mapping.
    ''' </summary>
    Private Function ValidateFields() As Boolean
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Erro("errselform")
            Return False
        End If

        If CInt(ddlItemOpen.SelectedValue) = FormWorkflowSelectionType.ItemDDS OrElse
            CInt(ddlItemOpen.SelectedValue) = FormWorkflowSelectionType.ItemAttachment Then
            If String.IsNullOrWhiteSpace(ddlItemId.GetSelectedValue) Then
                Erro("errwfidmissing")
                Return False
            End If
        End If

        If chkFillOnly.Checked Then
            If FormFill Is Nothing OrElse
                FormFill.Keys.Count = 0 Then
                Erro("errffieldsmissing")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Shows the localized text as a startup alert; a fixed type and key means only one such script
    ''' is registered per response.
    ''' </summary>
    Private Sub Erro(message As String)
        Page.ClientScript.RegisterStartupScript(Page.GetType,
                                                "Error",
                                                $"alert('{MngGlossary.GetText(message)}');",
                                                True)
    End Sub
#End Region

End Class
