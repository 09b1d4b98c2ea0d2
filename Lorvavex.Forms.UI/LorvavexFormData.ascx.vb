' An ASP.NET editor control that sets up a workflow activity to read data from a published form.
' On first load it translates the labels, fills the form list for the process's area and then
' pushes the saved settings into the controls through the CurrentConfig setter. Choosing a form
' loads its last published version and that version's fields. Filters added or deleted in the grid
' live in ViewState across postbacks. On OK, CurrentConfig rebuilds the settings from the controls
' and saves them for the activity.
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.RenderControls

Partial Public Class LorvavexFormData1
    Inherits ComponentEditorFactory

    Public Overrides ReadOnly Property ModuloGuid As System.String
        Get
            Return "415973B1-A7FC-4CB1-B648-22933131141B"
        End Get
    End Property

    ''' <summary>
    ''' Lazy per-request cache resolved from ItemId. CurrentProcess and AreaId chain off it, so the
    ''' first AreaId read may cost up to two lookups.
    ''' </summary>
    Dim _ActivityInfo As DrataVia.WFWorkflow.Objects.Atividade = Nothing
    Private ReadOnly Property ActivityInfo As DrataVia.WFWorkflow.Objects.Atividade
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

    Dim _AreaId As Integer = 0
    Private ReadOnly Property AreaId As Integer
        Get
            ' Zero means "not loaded yet", so an area id of 0 is fetched again from the cached
            ' process on every read.
            If _AreaId = 0 Then
                _AreaId = CurrentProcess.AreaId
            End If
            Return _AreaId
        End Get
    End Property

    Private Property CurrentForm As Objects.PublishedForm
        Get
            ' The selected form is kept in ViewState, because fields are only rebuilt on the first
            ' request and on form changes, not on every postback.
            If ViewState("CurentForm") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("CurentForm"), Objects.PublishedForm)
            End If
        End Get
        Set(value As Objects.PublishedForm)
            ViewState.Add("CurentForm", value)
        End Set
    End Property

    Dim _FormFields As IEnumerable(Of ControlConfig) = Nothing
    Friend ReadOnly Property FormFields As IEnumerable(Of ControlConfig)
        Get
            ' Cached for the request from whatever CurrentForm holds at first read. CurrentForm
            ' must therefore be set before this is first read in a request.
            If _FormFields Is Nothing Then
                _FormFields = Engine.Configuration.ConfigurationManager.GetFieldsConfiguration(CurrentForm, True)
            End If
            Return _FormFields
        End Get
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Postbacks rely on ViewState. LoadFormsList must run before LoadConfig, because the
        ' CurrentConfig setter looks the saved form up among the drop-down items.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadFormsList()

            LoadConfig()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblFormSel.Text = Management.MngGlossary.GetText("selectform")
        chkChangeAlias.Text = Management.MngGlossary.GetText("changealias")
        lblAlias.Text = Management.MngGlossary.GetText("attname")

        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Cancel is handled entirely on the client and never posts back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        lblAddFilter.Text = Management.MngGlossary.GetText("prefilters")
        btnAddFilter.Text = Management.MngGlossary.GetText("addfilter")
        grdFilter.MasterTableView.NoMasterRecordsText = Management.MngGlossary.GetText("nofilters")

        chkSaveJSON.Text = Management.MngGlossary.GetText("savejsonatt")
        chkSingleItem.Text = Management.MngGlossary.GetText("firstrecord")

        vlAlias.ErrorMessage = Management.MngGlossary.GetText("aliasfmt")
    End Sub

    Private Sub LoadFormsList()
        EditorTools.UpdateFormsDropDownList(ddlForms, AreaId)
        ctxOpValue.ProcessId = CurrentProcess.Id
    End Sub

    Private Sub chkChangeAlias_CheckedChanged(sender As Object, e As EventArgs) Handles chkChangeAlias.CheckedChanged
        CheckAttName()
    End Sub

    Private Sub CheckAttName()
        pnlAttName.Visible = chkChangeAlias.Checked
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadFields()
    End Sub

    Private Sub LoadFields()
        ' Picking the form that is already loaded keeps its filters. Picking a different one, or
        ' one when none is loaded, clears the filters first.
        Dim hasChanged As Boolean =
                CurrentForm Is Nothing OrElse
                CurrentForm.Apelido <> ddlForms.SelectedValue
        If hasChanged Then
            ClearFields()
        End If

        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim theForm = Management.PublishedForm.GetLastPublished(ddlForms.SelectedValue)
            ' If the chosen form has no published version or an empty configuration, it stays
            ' cleared and the filter panel stays hidden.
            If theForm IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(theForm.Configuration) Then
                If hasChanged Then
                    CurrentForm = theForm
                    LoadFormFields()
                    pnlFilters.Visible = True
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

        ' The placeholder has an empty value, which btnAddFilter_Click treats as "no field
        ' chosen".
        ddlFilterFields.Items.Add(New ListItem("Selecione um campo", String.Empty))

        If FormFields?.Any Then
            ' Items show the title-or-alias text, carry the alias as value, and are sorted by the
            ' shown text.
            ddlFilterFields.Items.AddRange(FormFields.Select(Function(f) ToListItem(f)).Select(Function(r) r).OrderBy(Function(r) r.Text).ToArray)
        End If
    End Sub

    Private Function ToListItem(cfg As ControlConfig) As ListItem
        Return New ListItem(cfg.TituloOuApelido, cfg.Apelido)
    End Function

    Private Property ReportFilters As List(Of ReportFilter)
        Get
            If ViewState("ReportFilters") Is Nothing Then
                ' A missing entry yields a fresh list that is not stored. Any change must be
                ' assigned back through the setter, as the add and delete handlers do.
                Return New List(Of ReportFilter)
            Else
                Return CType(ViewState("ReportFilters"), List(Of ReportFilter))
            End If
        End Get
        Set(value As List(Of ReportFilter))
            ViewState.Add("ReportFilters", value)
        End Set
    End Property

    Private Sub btnAddFilter_Click(sender As Object, e As EventArgs) Handles btnAddFilter.Click
        Dim theValue = ctxOpValue.GetSelectedValue
        ' A blank value or no field chosen adds no filter.
        If Not String.IsNullOrWhiteSpace(theValue) AndAlso Not String.IsNullOrWhiteSpace(ddlFilterFields.SelectedValue) Then
            Dim theFilters = ReportFilters
            theFilters.Add(New ReportFilter With {
                .Identifier = Guid.NewGuid.ToString,
                .Alias = ddlFilterFields.SelectedValue,
                .Operation = ddlOperation.SelectedValue,
                .Value = theValue
            })
            ReportFilters = theFilters

            BindFilters()

            ctxOpValue.ClearSelection()
            ' Clearing the selection alone can leave typed text in the combo box, so its text is
            ' reset too.
            CType(ctxOpValue, RadComboBox).Text = String.Empty
        End If
    End Sub

    Private Sub BindFilters()
        grdFilter.DataSource = ReportFilters
        grdFilter.DataBind()
    End Sub

    Private Sub grdFilter_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdFilter.ItemDataBound
        If e.Item.ItemType = GridItemType.AlternatingItem OrElse
                e.Item.ItemType = GridItemType.Item Then

            Dim theFilter = CType(e.Item.DataItem, ReportFilter)
            CType(e.Item.FindControl("hidIdentifier"), HiddenField).Value = theFilter.Identifier
            ' The label renders HTML, so each user-supplied part is encoded and only the operation
            ' is wrapped in bold markup.
            CType(e.Item.FindControl("lblExpression"), Label).Text =
                String.Format("{0} <b>{1}</b> {2}",
                              System.Web.HttpUtility.HtmlEncode(theFilter.Alias),
                              System.Web.HttpUtility.HtmlEncode(theFilter.Operation),
                              System.Web.HttpUtility.HtmlEncode(theFilter.Value))

            Dim btn = CType(e.Item.FindControl("btnDel"), ImageButton)
            btn.CommandName = "DELITEM"
            btn.CommandArgument = theFilter.Identifier
        End If
    End Sub

    Private Sub grdFilter_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdFilter.ItemCommand
        If e.CommandName = "DELITEM" Then
            ' CommandArgument holds the identifier set in ItemDataBound. An identifier that is no
            ' longer in the list is ignored.
            Dim theFilter = ReportFilters.Where(Function(f) f.Identifier.Equals(e.CommandArgument)).FirstOrDefault
            If theFilter IsNot Nothing Then
                Dim theFilters = ReportFilters
                theFilters.Remove(theFilter)
                ReportFilters = theFilters

                BindFilters()
            End If
        End If
    End Sub

    Private Sub LoadConfig()
        CurrentConfig = Engine.Workflow.Configuration.LorvavexFormData.GetFormDataConfig(ActivityInfo)
    End Sub

    Private Property CurrentConfig As FormWorkflowDataConfig
        Get
            ' Built fresh from the current control state on each read. The attachment alias is
            ' empty unless the change-alias box is checked.
            Return New FormWorkflowDataConfig With {
                .ActivityId = ItemId,
                .AttachmentAlias = If(chkChangeAlias.Checked, txtAlias.Text, String.Empty),
                .FormAlias = ddlForms.SelectedValue,
                .SaveAsJSON = chkSaveJSON.Checked,
                .IsSingleItem = chkSingleItem.Checked,
                .Filters = ReportFilters
            }
        End Get
        Set(value As FormWorkflowDataConfig)
            ' Saved settings are applied only when their form is still in the list. Otherwise the
            ' controls keep their defaults.
            If ddlForms.Items.FindByValue(value.FormAlias) IsNot Nothing Then
                ' Clearing first makes CurrentForm Nothing, so LoadFields treats the selection as
                ' changed and reloads the form's fields.
                ClearFields()
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(value.FormAlias).Selected = True
                LoadFields()

                If Not String.IsNullOrWhiteSpace(value.AttachmentAlias) Then
                    chkChangeAlias.Checked = True
                    txtAlias.Text = value.AttachmentAlias
                End If
                CheckAttName()

                chkSaveJSON.Checked = value.SaveAsJSON
                chkSingleItem.Checked = value.IsSingleItem

                ' Filters are restored after LoadFields, because its change path resets them. An
                ' empty saved list leaves the grid empty.
                If value.Filters?.Any Then
                    ReportFilters = value.Filters.ToList
                    BindFilters()
                End If
            End If
        End Set
    End Property


    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            ' A failed check has already shown its own alert, so the control just stays open.
            If Not ValidateFields() Then
                Return
            End If

            Engine.Workflow.Configuration.LorvavexFormData.SaveActivityConfig(ActivityInfo, CurrentConfig)

            CloseAndRefresh()
        Catch ex As Exception
            Erro("E4")
        End Try
    End Sub

    Private Function ValidateFields() As Boolean
        ' Only the form choice is mandatory. A blank alias text with the box checked passes
        ' through as an empty alias.
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Erro("errselform")
            Return False
        End If


        Return True
    End Function

    Private Sub Erro(message As String)
        ' The argument is a glossary key whose text becomes an alert on page load. The fixed
        ' "Error" key means one such alert is registered per request.
        Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", $"alert('{Management.MngGlossary.GetText(message)}');", True)
    End Sub
End Class
