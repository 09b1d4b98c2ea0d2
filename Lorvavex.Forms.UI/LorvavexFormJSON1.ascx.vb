' Editor control that configures a workflow activity to export a published form as an attachment,
' with a name, options and optional field filters. On first load it fills the form list for the
' process's area, then restores any saved setup through the CurrentConfig setter. Picking a form
' loads its fields for the filter list. Filters are added and removed in a ViewState-backed list,
' so they survive postbacks until OK validates the inputs and saves the config rebuilt from the
' controls. Activity, process and area are each fetched lazily once per request from ItemId.
Imports System.Web.UI.WebControls
Imports Lorvavex.Forms.Enumerations
Imports Lorvavex.Forms.Structs
Imports Telerik.Web.UI

Partial Public Class LorvavexFormJSON1
    Inherits Global.DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "7F8C6299-322C-45DF-ACA2-6A7DFDCB1117"
        End Get
    End Property


    ''' <summary>
    ''' Kept in a plain field, not ViewState, so it is fetched again on every request, and at most
    ''' once within one.
    ''' </summary>
    Private _ActivityInfo As DrataVia.WFWorkflow.Objects.Atividade = Nothing
    Private ReadOnly Property ActivityInfo As Global.DrataVia.WFWorkflow.Objects.Atividade
        Get
            If _ActivityInfo Is Nothing Then
                _ActivityInfo = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            End If
            Return _ActivityInfo
        End Get
    End Property

    Private _CurrentProcess As Global.DrataVia.WFWorkflow.Objects.Processo = Nothing
    Private ReadOnly Property CurrentProcess As Global.DrataVia.WFWorkflow.Objects.Processo
        Get
            If _CurrentProcess Is Nothing Then
                ' Depends on ActivityInfo, so the activity lookup runs first if it has not
                ' already.
                _CurrentProcess = Global.DrataVia.WFWorkflow.Services.Processo.GetInfo(ActivityInfo.ProcessoId)
            End If
            Return _CurrentProcess
        End Get
    End Property

    Private _AreaId As Integer = Nothing
    Private ReadOnly Property AreaId As Integer
        Get
            ' An Integer compared with Nothing is compared with 0, so an area id of 0 is treated
            ' as not loaded and fetched again on each access.
            If _AreaId = Nothing Then
                _AreaId = CurrentProcess.AreaId
            End If
            Return _AreaId
        End Get
    End Property

    Private _FormFields As IEnumerable(Of ControlConfig) = Nothing
    Friend ReadOnly Property FormFields As IEnumerable(Of ControlConfig)
        Get
            If _FormFields Is Nothing Then
                ' Built from CurrentForm on first access and cached for the rest of the request.
                _FormFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(CurrentForm, True)
            End If
            Return _FormFields
        End Get
    End Property

    Private Property CurrentForm As Objects.PublishedForm
        Get
            ' The form lives in ViewState under this exact key, so it survives postbacks; the
            ' getter and setter must use the same key.
            If Me.ViewState("CurentForm") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.ViewState("CurentForm"), Objects.PublishedForm)
            End If
        End Get
        Set(value As Objects.PublishedForm)
            Me.ViewState.Add("CurentForm", value)
        End Set
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only on the first request; on postbacks, state comes from ViewState and the
        ' posted control values. LoadFormsList must run before LoadConfig, because the
        ' CurrentConfig setter looks up the saved form alias among the dropdown items.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadFormsList()
            LoadConfig()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblFormSel.Text = Lorvavex.Forms.Management.MngGlossary.GetText("selectform")
        lblAlias.Text = Lorvavex.Forms.Management.MngGlossary.GetText("attname")
        btnok.Text = Global.DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Global.DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        lblAddFilter.Text = Lorvavex.Forms.Management.MngGlossary.GetText("prefilters")
        btnAddFilter.Text = Lorvavex.Forms.Management.MngGlossary.GetText("addfilter")
        grdFilter.MasterTableView.NoMasterRecordsText = Lorvavex.Forms.Management.MngGlossary.GetText("nofilters")

        chkCurrentItem.Text = Lorvavex.Forms.Management.MngGlossary.GetText("usecurrent")
        ' This default is later overwritten by LoadConfig when a saved config names a form that is
        ' in the list.
        chkCurrentItem.Checked = True
        chkIncludeChildren.Text = Lorvavex.Forms.Management.MngGlossary.GetText("addchild")
        chkAddFiles.Text = Lorvavex.Forms.Management.MngGlossary.GetText("addfilectt")


        vlAlias.ErrorMessage = Lorvavex.Forms.Management.MngGlossary.GetText("aliasfmt")
    End Sub


#Region "Dropdown"
    Private Sub LoadFormsList()
        EditorTools.UpdateFormsDropDownList(ddlForms, AreaId)
        ' Gives the value picker the current process id before any filter value is chosen.
        ctxOpValue.ProcessId = CurrentProcess.Id
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadFields()
    End Sub

    Private Sub LoadFields()
        ' True when no form is held yet, or when the held form's alias differs from the dropdown
        ' value.
        Dim SelectedFormChanged = ((CurrentForm Is Nothing) OrElse (CurrentForm.Apelido <> ddlForms.SelectedValue))

        ' Switching forms drops the filters built for the old form and hides the filter panel.
        If SelectedFormChanged Then ClearFields()

        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim SelectedForm = Management.PublishedForm.GetLastPublished(ddlForms.SelectedValue)
            If SelectedForm IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(SelectedForm.Configuration) Then
                    ' Fields are reloaded only for a newly chosen form, so picking the same form
                    ' again keeps the existing filters.
                    If SelectedFormChanged Then
                        CurrentForm = SelectedForm
                        LoadFormFields()
                        pnlFilters.Visible = True
                    End If

                End If
            End If

        End If
    End Sub

    Private Sub ClearFields()
        CurrentForm = Nothing
        ReportFilters = New List(Of ReportFilter)
        BindFilters()
        pnlFilters.Visible = False
    End Sub

    Private Sub LoadFormFields()
        ddlFilterFields.Items.Clear()
        ' The placeholder has an empty value, so btnAddFilter_Click rejects it as "no field
        ' chosen".
        ddlFilterFields.Items.Add(New ListItem(Lorvavex.Forms.Management.MngGlossary.GetText("selfield"), String.Empty))
        If FormFields?.Any() Then
            ddlFilterFields.Items.AddRange(FormFields.Select(Function(f) ToListItem(f)).Select(Function(r) r).OrderBy(Function(r) r.Text).ToArray)
        End If

    End Sub

    Private Function ToListItem(cfg As ControlConfig) As ListItem
        Return New ListItem(cfg.TituloOuApelido, cfg.Apelido)
    End Function

#End Region

#Region "Filtros"
    Private Property ReportFilters As List(Of ReportFilter)
        Get
            If Me.ViewState("ReportFilters") Is Nothing Then
                ' With nothing stored, each read returns a new, unstored list, so callers must
                ' assign the changed list back for it to persist.
                Return New List(Of ReportFilter)
            Else
                Return CType(Me.ViewState("ReportFilters"), List(Of ReportFilter))
            End If
        End Get
        Set(value As List(Of ReportFilter))
            Me.ViewState.Add("ReportFilters", value)
        End Set
    End Property

    Private Sub btnAddFilter_Click(sender As Object, e As EventArgs) Handles btnAddFilter.Click
        Dim FilterValue = ctxOpValue.GetSelectedValue

        ' Both a filter value and a real field must be given; otherwise the click does nothing and
        ' shows no message.
        If Not String.IsNullOrWhiteSpace(FilterValue) AndAlso Not String.IsNullOrWhiteSpace(ddlFilterFields.SelectedValue) Then
            Dim Filters = ReportFilters
            ' A fresh GUID tags each filter so the grid's delete command can find it later.
            Filters.Add(New ReportFilter With {.Identifier = Guid.NewGuid.ToString, .Alias = ddlFilterFields.SelectedValue, .Operation = ddlOperation.SelectedValue, .Value = FilterValue})
            ' Writing back is needed because the getter may have returned a list that is not
            ' stored in ViewState.
            ReportFilters = Filters
            BindFilters()
            ctxOpValue.ClearSelection()
            ' Clearing the selection alone does not clear the typed text, so the text is also
            ' blanked through the RadComboBox cast.
            CType(ctxOpValue, RadComboBox).Text = String.Empty
        End If

    End Sub

    Private Sub BindFilters()
        grdFilter.DataSource = Me.ReportFilters
        grdFilter.DataBind()
    End Sub

    Private Sub grdFilter_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFilter.ItemDataBound
        ' Only data rows are filled in; header, footer and other grid items are skipped.
        If e.Item.ItemType = GridItemType.AlternatingItem OrElse e.Item.ItemType = GridItemType.Item Then
            Dim dfilter = CType(e.Item.DataItem, ReportFilter)
            CType(e.Item.FindControl("hidIdentifier"), HiddenField).Value = dfilter.Identifier
            ' Each part is HTML-encoded, so only the bold tag around the operation renders as
            ' markup; for example, alias A, operation =, value x<y shows A, then a bold =, then
            ' x<y as literal text.
            CType(e.Item.FindControl("lblExpression"), Label).Text = $"{System.Web.HttpUtility.HtmlEncode(dfilter.Alias)} <b>{System.Web.HttpUtility.HtmlEncode(dfilter.Operation)}</b> {System.Web.HttpUtility.HtmlEncode(dfilter.Value)}"
            Dim btnDel = CType(e.Item.FindControl("btnDel"), ImageButton)
            btnDel.CommandName = "DELITEM"
            btnDel.CommandArgument = dfilter.Identifier
        End If
    End Sub
    Private Sub grdFilter_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdFilter.ItemCommand
        If e.CommandName = "DELITEM" Then
            ' The command argument is the identifier set on the delete button in
            ' grdFilter_ItemDataBound.
            Dim ToDelete = ReportFilters.Where(Function(f) f.Identifier.Equals(e.CommandArgument)).FirstOrDefault
            If ToDelete IsNot Nothing Then
                With ReportFilters
                    .Remove(ToDelete)
                    ' The list is saved back after the removal, which persists it even when
                    ' ViewState held no list before.
                    ReportFilters = .ToList
                End With
                BindFilters()
            End If
        End If
    End Sub


#End Region


#Region "Save"

    Private Sub LoadConfig()
        CurrentConfig = Engine.Workflow.Configuration.LorvavexFormExport.GetFormExportConfig(ActivityInfo)

    End Sub

    Private Property CurrentConfig As Lorvavex.Forms.Structs.FormWorkflowExportConfig
        Get
            ' The getter builds a fresh config from the current control values on every read, so
            ' it reflects whatever the user has changed.
            Return New Lorvavex.Forms.Structs.FormWorkflowExportConfig With
            {
                .ActivityId = Me.ItemId,
                .Name = txtAlias.Text,
                .AttachmentAlias = DrataVia.Library.Text.ClearString(txtAlias.Text).ToUpperInvariant,
                .FormAlias = ddlForms.SelectedValue,
                .AddFileContent = chkAddFiles.Checked,
                .Filters = ReportFilters,
                .IncludeChildren = chkIncludeChildren.Checked,
                .IsCurrentItem = chkCurrentItem.Checked
            }
        End Get
        Set(value As Lorvavex.Forms.Structs.FormWorkflowExportConfig)
            ' A saved config whose form alias is not in the dropdown is ignored, and the controls
            ' keep their defaults.
            If ddlForms.Items.FindByValue(value.FormAlias) IsNot Nothing Then
                ' Clearing first makes LoadFields see a changed form, so it reloads the field list
                ' and shows the filter panel.
                ClearFields
                ddlForms.ClearSelection
                ddlForms.Items.FindByValue(value.FormAlias).Selected = True
                LoadFields()
                txtAlias.Text=value.Name
                chkAddFiles.Checked = value.AddFileContent
                chkCurrentItem.Checked = value.IsCurrentItem
                chkIncludeChildren.Checked = value.IncludeChildren
                ' Runs after LoadFields, so the panel's final visibility follows the restored
                ' current-item setting.
                CheckFilters
                ' Saved filters replace the list only when there is at least one; otherwise the
                ' list cleared above stays empty.
                If value.Filters?.Any Then
                    ReportFilters = value.Filters.ToList
                    BindFilters()
                End If

            End If

        End Set
    End Property

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            ' A failed check has already shown an alert, so nothing is saved.
            If Not ValidateFields() Then Exit Sub
            Engine.Workflow.Configuration.LorvavexFormExport.SaveActivityConfig(ActivityInfo, CurrentConfig)

            CloseAndRefresh()
        Catch ex As Exception
            ' Any exception in validation or saving shows the E4 message instead, and the dialog
            ' stays open.
            Erro("E4")
        End Try
    End Sub

    Private Function ValidateFields() As Boolean
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Erro("errselform")
            Return False
        End If
        If String.IsNullOrWhiteSpace(txtAlias.Text) Then
            Erro("errattalias")
            Return False
        End If
        ' An attachment name equal to the form alias, ignoring case, is rejected; for example,
        ' form Orders with name ORDERS fails.
        If txtAlias.Text.Equals(ddlForms.SelectedValue, StringComparison.OrdinalIgnoreCase) Then
            Erro("errinvattalias")
            Return False
        End If
        Return True
    End Function
    Private Sub Erro(message As String)
        ' The key is looked up in the glossary and shown in a browser alert; a second script with
        ' the same type and key in the same request is not added.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", $"alert('{Lorvavex.Forms.Management.MngGlossary.GetText(message)}');", True)
    End Sub

#End Region


    Private Sub chkCurrentItem_CheckedChanged(sender As Object, e As EventArgs) Handles chkCurrentItem.CheckedChanged
        CheckFilters()
    End Sub

    Private Sub CheckFilters()
        ' Filters apply only when the export is not limited to the current item, so the panel is
        ' hidden while that box is checked.
        pnlFilters.Visible = Not chkCurrentItem.Checked
    End Sub
End Class
