' Links a published form to a workflow activity and saves that link. On the first request it
' localizes the labels, fills the form combo with published forms and restores any saved
' configuration. Choosing a form, or restoring one, builds a repeater that maps the form's
' overridable data sources to other activities of the same process. On OK the activity is renamed
' after the form. Its Form-type attachments and its exits are matched to the form's attachment and
' action fields, and then the configuration is created or updated. The activityListItems field
' must be filled by LoadDataSources before the repeater binds, because ItemDataBound reads it.
Imports System.Web.UI.WebControls
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports Processo = DrataVia.WFWorkflow.Services.Processo

Public Class AlvitixFormMobile1
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

    ''' <summary>
    ''' Holds the options for each repeater row's activity combo. A page instance lasts one request,
    ''' so this list starts empty again on every postback until LoadDataSources runs.
    ''' </summary>
    Dim activityListItems As New List(Of ListItem)

    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "1b34d0fa-d951-425a-97f7-7f1c6652794d"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs only on the first request; on later postbacks the combo and repeater rows come back
        ' from view state, and running this again would discard the user's choices.
        If Not IsPostBack Then
            TrataRegionalization()
            ' Must run before RecuperaItem, which selects the saved form by value in ddlForms.
            LoadCombo()
            RecuperaItem()
        End If
    End Sub

    Private Sub TrataRegionalization()
        chkMultiple.Text = Management.MngGlossary.GetText("multiple")
        lblformname.Text = Management.MngGlossary.GetText("formname")
        lblacesso.Text = DrataVia.Globalization.Glossary.GetText("accesslist", Nothing)
        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

    End Sub

    Private Sub LoadCombo()
        ' Binds only while the combo is empty, so calling this again never duplicates the
        ' published forms.
        If ddlForms.Items.Count <= 0 Then
            ddlForms.DataSource = SELVILOR.Alvitix.Services.Management.FormInfo.ListPublished(0)
            ddlForms.DataTextField = "Title"
            ddlForms.DataValueField = "GUID"
            ddlForms.DataBind()
        End If
    End Sub

    Private Sub RecuperaItem()
        ' ItemId is the key for both the saved configuration and the activity; when nothing is
        ' saved, the page keeps its defaults.
        Dim info As Objects.FormProcessConfig = Management.FormProcessConfig.GetInfo(ItemId)
        If Not info Is Nothing Then
            ' If the saved form is no longer listed, the default selection stays, and the data
            ' sources below load for that form instead.
            If ddlForms.Items.FindByValue(info.FormGuid) IsNot Nothing Then
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(info.FormGuid).Selected = True
            End If
            chkMultiple.Checked = info.IsMultiple
            CType(listaacesso, DrataVia.WebControls.AccessList).SelectedValues = info.AccessList
            ' Passes the saved mappings so that each repeater row can preselect the activity
            ' chosen before.
            LoadDataSources(info.MappedDataSources)
        End If
    End Sub

    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ' Any exception in this handler, including one from the lookups below, ends in the alert
        ' in the catch block, and the window stays open.
        Try
            Dim form As Form = SELVILOR.Alvitix.Services.Management.FormInfo.GetInfobyGuid(ddlForms.SelectedValue)
            Dim formid As Integer = form.Id
            Dim activity As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

            ' With no valid activity, nothing is saved and the edit window is cancelled.
            If activity Is Nothing OrElse activity.Id < 1 Then
                Me.CancelWindow()
                Return
            End If
            'Atualiza nome da atividade e alias da atividade que será o template de nomeclatura do hyperlink de anexos
            activity.Nome = form.Title
            ' With no alias, LoadDataSources in other activities' editors falls back to this
            ' activity's numeric Id as its combo value.
            If chkMultiple.Checked Then
                activity.AliasAnexo = String.Empty
            Else
                activity.AliasAnexo = Services.LorvavexForm.GetActivityAlias(form)
            End If
            ' LoadDataSources lists only activities with a non-blank FormatoAnexo, so this value
            ' makes the activity selectable as a data source elsewhere.
            activity.FormatoAnexo = SELVILOR.Alvitix.Services.Management.FormInfo.GetPublishedDataFormat(formid, 0)
            'Cria anexos nas atividades para todos campos de anexos do formulário
            Dim fields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField) = SELVILOR.Alvitix.Services.Management.FormInfo.GetPublishedFields(formid, 0)
            ' DefineAttachments only changes activity.Anexos in memory; the Update call below
            ' persists it, so this call must come first.
            DefineAttachments(form, activity, fields)

            Processo.Configuration.Atividade.Update(activity)

            'CRIA SAÍDAS PARA OS CAMPOS AÇÃO
            'Identifica todos campos de ação do formulário
            Dim actionfields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField) = fields.Where(Function(f) TypeOf (f) Is SELVILOR.Alvitix.Objects.ActionField).Select(Function(f) f)

            'Recupera lista de saídas
            Dim saidas As IEnumerable(Of AtividadeSaida) = Processo.Configuration.Atividade.ListSaidas(activity.Id)

            ' A missing list is treated as empty, so the existence checks and the delete loop
            ' below still work.
            If saidas Is Nothing Then saidas = New List(Of AtividadeSaida)

            ' Collects the exits the form requires. Exits are matched by Valor only, so an
            ' existing exit with the same value is kept unchanged, including its title.
            Dim saidasMantidas As New List(Of AtividadeSaida)
            'Se não houver campos de ação no formulário cria saída OK para processo seguir adiante
            If Not actionfields.Any() Then
                Dim saida As New AtividadeSaida
                With saida
                    .Atividade = activity
                    .Titulo = String.Empty
                    ' Example: a form with no action fields keeps one OK exit, and every other
                    ' existing exit is deleted below.
                    .Valor = Defaults.OKButtonValue
                End With
                saidasMantidas.Add(saida)

                'Verifica se saída ok existe
                If Not saidas.Where(Function(s) s.Valor = saida.Valor).Select(Function(s) s).Any Then
                    Processo.Configuration.Atividade.CreateSaida(saida)
                End If
            Else
                'Senão, cria saída para cada campo de ação
                For Each actionfield In actionfields
                    Dim saida As New AtividadeSaida
                    With saida
                        .Atividade = activity
                        ' Example: an action field titled "Approve" with default value "1" gives
                        ' the title "Approve [1]" and the value "1".
                        .Titulo = $"{actionfield.Title} [{actionfield.DefaultValue}]"
                        .Valor = actionfield.DefaultValue
                    End With

                    saidasMantidas.Add(saida)

                    'Verifica se saída com valor deste actionfield já existe e só cria uma nova saída, caso não exista.
                    If Not saidas.Where(Function(s) s.Valor = saida.Valor).Select(Function(s) s).Any() Then
                        Processo.Configuration.Atividade.CreateSaida(saida)
                    End If
                Next
            End If

            'Apaga saídas que não foram mapeadas
            For Each saida In saidas
                ' Deletes each existing exit whose value matches none of the required exits.
                If Not saidasMantidas.Where(Function(s) s.Valor = saida.Valor).Select(Function(s) s).Any Then
                    Processo.Configuration.Atividade.DeleteSaida(saida.Id)
                End If
            Next

            'CADASTRA CONFIGURAÇÕES DO FORMULÁRIO NA ATIVIDADE
            Dim config As Objects.FormProcessConfig = Management.FormProcessConfig.GetInfo(ItemId)
            ' Decides below whether the configuration is created or updated.
            Dim create As Boolean = False
            If config Is Nothing Then
                config = New Objects.FormProcessConfig
                create = True
            End If

            'Cria objeto com informações do formulário configurado na atividade
            config.ActivityId = Me.ItemId
            config.FormId = formid
            config.FormGuid = form.GUID
            config.IsMultiple = chkMultiple.Checked
            config.AccessList = CType(listaacesso, DrataVia.WebControls.AccessList).SelectedValues
            ' Built from the repeater rows posted back; if the repeater is hidden, this is an
            ' empty list and any saved mappings are cleared.
            config.MappedDataSources = GetMappedDataSources()

            If create Then
                Management.FormProcessConfig.Create(config)
            Else
                Management.FormProcessConfig.Update(config)
            End If

            Me.CloseAndRefresh()

        Catch ex As Exception
            ' Builds the localized "update error" text and shows it as a client-side alert. Steps
            ' already saved before the failure are not undone here.
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem", Nothing), Management.MngGlossary.GetText("forminfo").ToLower) & " !');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the activity's Form-type attachments to the form's attachment fields. Each field
    ''' reuses the attachment with the same alias or gets a new one, and Form attachments left
    ''' without a field are dropped. Attachments of other types are never touched.
    ''' </summary>
    Private Sub DefineAttachments(form As SELVILOR.Alvitix.Objects.Form, atividade As Atividade, fields As IEnumerable(Of SELVILOR.Alvitix.Objects.FormField))
        ' Works on a copy, which is assigned back to atividade.Anexos at the end.
        Dim anexos As List(Of DrataVia.WFWorkflow.Objects.AtividadeAnexo) = atividade.Anexos.ToList

        'Verifica quantos campos de anexos existem no formulário adicional com os links das listagens
        Dim attachmentsFields As List(Of SELVILOR.Alvitix.Objects.FormField) = fields.Where(Function(f) TypeOf (f) Is SELVILOR.Alvitix.Objects.AttachmentField).ToList

        'Se existem campos do tipo anexo
        If attachmentsFields IsNot Nothing AndAlso attachmentsFields.Any Then
            'Recupera todos os anexos da atividade do tipo Form
            Dim formAttachments As List(Of DrataVia.WFWorkflow.Objects.AtividadeAnexo) = anexos.Where(Function(anx) anx.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Form).ToList

            'Remove do collection que contém os anexos atuais, os anexos do tipo Form
            'Ao final do processo, apenas os anexos do collection dos anexos atuais serão mantidos.
            For index = attachmentsFields.Count - 1 To 0 Step -1

                ' The loop runs backwards because each field is removed with RemoveAt at the end
                ' of its pass.
                Dim attachmentField As SELVILOR.Alvitix.Objects.FormField = attachmentsFields(index)
                Dim [alias] As String = Services.LorvavexForm.GetAttachmentAlias(form, attachmentField.Name)
                Dim nome As String = $"{atividade.Nome}-[{attachmentField.Title}]"
                ' The alias match ignores case, so an alias that differs only in case still reuses
                ' the existing attachment.
                Dim attachment As DrataVia.WFWorkflow.Objects.AtividadeAnexo = formAttachments.Where(Function(a) a.AliasAnexo.Equals([alias], StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault

                If attachment IsNot Nothing Then
                    attachment.Atividade = atividade
                    attachment.Nome = nome
                    attachment.FormatoAnexo = "<FILE/>"
                    attachment.AliasAnexo = [alias]
                    attachment.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Form
                    ' Removing the attachment from formAttachments keeps it out of the cleanup
                    ' loop, so it survives.
                    formAttachments.Remove(attachment)
                Else
                    attachment = New DrataVia.WFWorkflow.Objects.AtividadeAnexo With {
                        .Atividade = atividade,
                        .Nome = nome,
                        .FormatoAnexo = "<FILE/>",
                        .AliasAnexo = [alias],
                        .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Form
                    }
                    ' A new attachment is added only to anexos, never to formAttachments, so the
                    ' cleanup cannot remove it.
                    anexos.Add(attachment)
                End If
                'REmove o campo do formulário da lista dos campos restantes
                attachmentsFields.RemoveAt(index)
            Next

            'Apaga todos os anexos das atividades do tipo Form que ainda estiverem sem campos no formulário
            For Each attachment As DrataVia.WFWorkflow.Objects.AtividadeAnexo In formAttachments
                ' Whatever is left in formAttachments had no matching field, so it is dropped from
                ' the final list.
                anexos.Remove(attachment)
            Next
        End If
        atividade.Anexos = anexos
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        ' No saved mappings are passed, so choosing another form starts every row unselected.
        LoadDataSources()
    End Sub

    Private Sub LoadDataSources(Optional mappedSources As IEnumerable(Of Objects.DataSourceInfo) = Nothing)
        ' The repeater starts hidden and stays hidden on every early exit, which makes
        ' GetMappedDataSources return an empty list.
        rptDataSources.Visible = False

        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim formInfo = SELVILOR.Alvitix.Services.Management.FormInfo.GetInfobyGuid(ddlForms.SelectedValue)

            Dim dataSources As IEnumerable(Of SELVILOR.Alvitix.Objects.DataSource) = SELVILOR.Alvitix.Services.Management.FormInfo.GetPublishedDataSources(formInfo.Id, 0)

            If dataSources IsNot Nothing Then
                ' Only overridable data sources can be mapped to another activity.
                dataSources = dataSources.Where(Function(s) s.Overridable).Select(Function(s) s)
                If dataSources.Any Then
                    'MONTA LISTA DE DATASOURCES MAPEADAS
                    Dim dataSourcesInfo = New List(Of Objects.DataSourceInfo)
                    For Each ds As SELVILOR.Alvitix.Objects.DataSource In dataSources

                        Dim info As New Objects.DataSourceInfo
                        info.DataSourceId = ds.Id
                        info.DataSourceName = ds.Title
                        ' Example: if the saved mappings hold DataSourceId 5 with identifier "12",
                        ' the row for data source 5 preselects the option whose value is "12".
                        If mappedSources IsNot Nothing AndAlso mappedSources.Where(Function(m) m.DataSourceId = ds.Id).Select(Function(m) m).Any Then
                            info.SourceIdentifier = mappedSources.Where(Function(m) m.DataSourceId = ds.Id).Select(Function(m) m.SourceIdentifier).FirstOrDefault
                        End If
                        dataSourcesInfo.Add(info)
                    Next

                    'CARREGA DADOS NO REPEATER PARA MAPEAR DATASOURCES DO FORMULÁRIO PARA DATASOURCES DO FLUXO DE PROTOCOLO

                    'Recupera atividades do processo
                    Dim atividades As IEnumerable(Of Atividade) = Processo.Configuration.Atividade.List(ProcessId, "", "", Nothing)

                    'Grava lista de atividades para serem utilizadas no combo de seleção na lista de DataSources
                    activityListItems = New List(Of ListItem)
                    ' The placeholder option has the value "0". That value is not blank, so
                    ' GetMappedDataSources saves it as a mapping.
                    activityListItems.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect", Nothing), "0"))
                    Dim aliases As New List(Of String)

                    ' Leaves out the activity being edited and any activity without an attachment
                    ' format.
                    For Each activity In atividades.Where(Function(a) a.Id <> ItemId AndAlso Not String.IsNullOrWhiteSpace(a.FormatoAnexo)).Select(Function(a) a)
                        Dim [alias] As String = activity.AliasAnexo
                        If String.IsNullOrWhiteSpace([alias]) Then
                            [alias] = activity.Id.ToString
                        End If
                        ' Activities that share an alias appear once, under the name of the first
                        ' one listed.
                        If Not aliases.Contains([alias]) Then
                            activityListItems.Add(New ListItem With {.Value = [alias], .Text = activity.Nome})
                            aliases.Add([alias])
                        End If
                    Next

                    ' When the process lists exactly one activity, the repeater stays hidden and
                    ' no mappings are saved.
                    If atividades.Count <> 1 Then
                        rptDataSources.Visible = True
                        rptDataSources.DataSource = dataSourcesInfo
                        rptDataSources.DataBind()
                    End If

                End If
            End If
        End If
    End Sub

    Private Sub rptDataSources_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptDataSources.ItemDataBound
        'Trata cabeçalho do repeater, caso dos itens
        If e.Item.ItemType = ListItemType.Header Then
            ' Header rows only get the localized title; item rows are filled in the branch below.
            CType(e.Item.FindControl("lblDataSources"), Label).Text = Management.MngGlossary.GetText("datasources")
        ElseIf e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            'Carrega e apresenta itens do repeater, caso dos itens
            Dim dsinfo As Objects.DataSourceInfo = CType(e.Item.DataItem, Objects.DataSourceInfo)
            CType(e.Item.FindControl("hfDataSourceId"), HiddenField).Value = dsinfo.DataSourceId.ToString
            CType(e.Item.FindControl("lbldsName"), Label).Text = dsinfo.DataSourceName

            Dim controlList As DropDownList = CType(e.Item.FindControl("ddlDataSource"), DropDownList)
            ' Each row gets its own ListItem copies, because a ListItem carries its Selected state
            ' and sharing one instance across rows would share the selection.
            controlList.Items.AddRange(activityListItems.Select(Function(f) (New ListItem With {.Value = f.Value, .Text = f.Text})).ToArray)
            ' A saved identifier that is no longer among the options leaves the row on the
            ' placeholder.
            If Not String.IsNullOrWhiteSpace(dsinfo.SourceIdentifier) AndAlso controlList.Items.FindByValue(dsinfo.SourceIdentifier) IsNot Nothing Then
                controlList.ClearSelection()
                controlList.Items.FindByValue(dsinfo.SourceIdentifier).Selected = True
            End If
        End If
    End Sub

    Private Function GetMappedDataSources() As List(Of Objects.DataSourceInfo)
        Dim result As New List(Of Objects.DataSourceInfo)
        ' A hidden repeater means there is nothing to map, so an empty list is returned.
        If Not rptDataSources.Visible Then Return result

        For Each item As RepeaterItem In rptDataSources.Items
            Dim combo As DropDownList = CType(item.FindControl("ddlDataSource"), DropDownList)
            ' Rows with a blank selection are skipped.
            If Not String.IsNullOrWhiteSpace(combo.SelectedValue) Then
                Dim info As New Objects.DataSourceInfo
                Dim hfDsId As HiddenField = CType(item.FindControl("hfDataSourceId"), HiddenField)
                info.SourceIdentifier = combo.SelectedValue
                ' The hidden field holds the DataSourceId that ItemDataBound wrote, as a number in
                ' string form.
                info.DataSourceId = CInt(hfDsId.Value)
                result.Add(info)
            End If
        Next
        Return result
    End Function
End Class
