' Edits the offline-form settings tied to one workflow activity, the one identified by ItemId. On
' the first request it sets the localized texts, fills the form, entry-point and predecessor
' dropdowns, and then restores any saved configuration, including the data-source mappings.
' Choosing another form rebuilds the data-source repeater. Each repeater row lets a data source be
' mapped to another activity that has an attachment format. OK saves the configuration, creating
' or updating it, and then copies the form's title, alias and data format onto the activity
' itself.
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Services
Imports SELVILOR.Alvitix.Services.Management
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports SELVILOR.Alvitix.Lorvavex.Services
Imports SELVILOR.Alvitix.Lorvavex.Management
Imports DrataVia.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.Processo

Public Class AlvitixOfflineForm1
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "B73CA527-D874-422C-B021-AD332D1C5D1E"
        End Get
    End Property
    ''' <summary>
    ''' Filled only inside LoadDataSources and read by rptDataSources_ItemDataBound, so it holds
    ''' items only during a request that called LoadDataSources. It is not kept across postbacks.
    ''' </summary>
    Private activityListItems As New List(Of ListItem)
    ''' <summary>
    ''' LoadCombos must run before RecuperaItem, because RecuperaItem selects saved values by
    ''' looking them up in the bound dropdown items. On postbacks nothing is reloaded and the
    ''' controls keep their view-state contents.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If (Not IsPostBack) Then Me.TrataRegionalization()
        If (Not IsPostBack) Then Me.LoadCombos()
        If Not (IsPostBack) Then
            Me.RecuperaItem()
        End If

    End Sub
    Private Sub TrataRegionalization()

        lblbUsers.Text = MngGlossary.GetText("usersoff")
        lblEntryPoint.Text = MngGlossary.GetText("returnpoint")
        lblformname.Text = MngGlossary.GetText("formname")
        lblTitle.Text = MngGlossary.GetText("offlinetitle")
        lblPredecessor.Text = MngGlossary.GetText("predecessor")

        lblacesso.Text = Glossary.GetText("accesslist")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")

        ' Cancel is a client-side button (its caption is set through Value) that runs the page's
        ' CancelEdit script without posting back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

    End Sub
    Private Sub LoadCombos()
        ' Binding happens only while ddlForms is empty, so calling this again does not duplicate
        ' items.
        If ddlForms.Items.Count <= 0 Then
            ddlForms.DataSource = FormInfo.ListPublished()
            ddlForms.DataTextField = "Title"
            ddlForms.DataValueField = "GUID"
            ddlForms.DataBind()

            ddlEntryPoint.DataSource = DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.List(Me.ProcessId)
            ddlEntryPoint.DataTextField = "Nome"
            ddlEntryPoint.DataValueField = "Id"
            ddlEntryPoint.DataBind()

            ' Same published-form list as ddlForms, but keyed by numeric Id rather than GUID,
            ' because the predecessor is stored as an integer.
            ddlPredecessor.DataSource = FormInfo.ListPublished()
            ddlPredecessor.DataTextField = "Title"
            ddlPredecessor.DataValueField = "Id"
            ddlPredecessor.DataBind()
            ' The "0" placeholder maps to Predecessor = 0 when saving.
            ddlPredecessor.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), "0"))
        End If
    End Sub
    Private Sub RecuperaItem()
        ' Nothing means this activity has no saved configuration yet, so the controls keep their
        ' defaults.
        Dim oConfig As Objects.OfflineFormConfig = Management.OfflineFormConfig.GetInfo(Me.ItemId)
        If Not oConfig Is Nothing Then
            'set form guid
            If Not ddlForms.Items.FindByValue(oConfig.FormGuid) Is Nothing Then
                ddlForms.ClearSelection()
                ddlForms.Items.FindByValue(oConfig.FormGuid).Selected = True
            End If
            'set entry point
            If Not ddlEntryPoint.Items.FindByValue(oConfig.EntryPointId) Is Nothing Then
                ddlEntryPoint.ClearSelection()
                ddlEntryPoint.Items.FindByValue(oConfig.EntryPointId).Selected = True
            End If
            'set previous form
            If Not ddlPredecessor.Items.FindByValue(oConfig.Predecessor) Is Nothing Then
                ddlPredecessor.ClearSelection()
                ddlPredecessor.Items.FindByValue(oConfig.Predecessor).Selected = True
            End If
            'set users
            If oConfig.UsersList.StartsWith("%") Then
                txtUsers.Text = oConfig.UsersList
                usersList.SelectedValues = String.Empty
            Else
                txtUsers.Text = String.Empty
                usersList.SelectedValues = oConfig.UsersList
            End If

            'set title
            txtTitle.Text = oConfig.FormTitle
            'set access list
            listaacesso.SelectedValues = oConfig.AccessList

            ' Passing the saved mappings lets each repeater row preselect its previously mapped
            ' activity.
            LoadDataSources(oConfig.MappedDataSources)
        End If
    End Sub
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        Try
            ' If the selected GUID resolves to Nothing, reading info.Id throws, and the Catch
            ' block shows the generic error alert.
            Dim info As Form = FormInfo.GetInfobyGuid(ddlForms.SelectedValue)
            Dim formId As Integer = info.Id
            Dim oConfig As Objects.OfflineFormConfig = Management.OfflineFormConfig.GetInfo(Me.ItemId)
            Dim bNewRecord As Boolean = False
            ' A missing configuration means this save creates a record instead of updating one.
            If oConfig Is Nothing Then
                oConfig = New Objects.OfflineFormConfig
                bNewRecord = True
            End If

            oConfig.ActivityId = Me.ItemId
            'set form id
            oConfig.FormId = formId
            'set form guid
            oConfig.FormGuid = info.GUID
            'set form alias
            oConfig.FormAlias = LorvavexForm.GetActivityAlias(info)

            With oConfig
                'entry point
                .EntryPointId = If(IsNumeric(ddlEntryPoint.SelectedValue), CInt(ddlEntryPoint.SelectedValue), 0)
                'access list
                .AccessList = listaacesso.SelectedValues
                'users list
                .UsersList = usersList.SelectedValues
                .FormTitle = txtTitle.Text
                .Predecessor = If(IsNumeric(ddlPredecessor.SelectedValue), CInt(ddlPredecessor.SelectedValue), 0)
                'datasources
                .MappedDataSources = GetMappedDataSources()
                ' Every save through this editor clears the delete flag.
                .DeleteOfflineForm = False

            End With
            'check user txtusers
            If Not String.IsNullOrWhiteSpace(txtUsers.Text) Then
                oConfig.UsersList = txtUsers.Text
            End If

            ' On failure ValidateObject has already queued the alert, and nothing is stored.
            If Not ValidateObject(oConfig) Then Exit Sub
            'update or create
            If bNewRecord Then
                Management.OfflineFormConfig.Create(oConfig)
            Else
                Management.OfflineFormConfig.Update(oConfig)
            End If

            'recupera atividade
            Dim oAct As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            ' The configuration is already saved by this point. If the activity cannot be found,
            ' the window is cancelled and the activity is left unchanged.
            If oAct Is Nothing OrElse oAct.Id < 1 Then CancelWindow() : Exit Sub
            oAct.Nome = info.Title
            oAct.AliasAnexo = LorvavexForm.GetActivityAlias(info)
            oAct.FormatoAnexo = FormInfo.GetPublishedDataFormat(formId)
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(oAct)

            ' Reached only after both the configuration and the activity were written.
            CloseAndRefresh()

        Catch ex As Exception
            ' Any exception in the save path ends here with one localized alert. No partial result
            ' is reported.
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Glossary.GetText("errupdatem"), MngGlossary.GetText("forminfo").ToLower()) & " !');", True)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Gathers one message per missing field, each prefixed with "\n", which the JavaScript string
    ''' turns into a line break. For example, entry point 0 and blank users give the summary text
    ''' followed by two lines. The script key "Error" is the same one the save handler's Catch uses.
    ''' </summary>
    Private Function ValidateObject(configInfo As Objects.OfflineFormConfig) As Boolean
        Dim builder As New System.Text.StringBuilder
        If configInfo.EntryPointId = 0 Then builder.AppendFormat("\n{0}", MngGlossary.GetText("errentrypoint"))
        If configInfo.FormId = 0 Then builder.AppendFormat("\n{0}", MngGlossary.GetText("errform"))
        If String.IsNullOrWhiteSpace(configInfo.UsersList) Then builder.AppendFormat("\n{0}", MngGlossary.GetText("errusers"))

        If String.IsNullOrWhiteSpace(builder.ToString) Then
            Return True
        Else
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", String.Format("alert('{0}{1}');", MngGlossary.GetText("errsummary"), builder.ToString), True)
            Return False
        End If
    End Function
    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        ' Passing Nothing discards earlier mappings, so rows for the newly chosen form start
        ' unselected.
        LoadDataSources(Nothing)
    End Sub
    ''' <summary>
    ''' Hides the repeater first, so it stays hidden whenever there is no form, no data sources, or
    ''' no overridable source. Only overridable sources become rows, and each row carries its saved
    ''' SourceIdentifier when mappedSources contains that source's id.
    ''' </summary>
    Private Sub LoadDataSources(mappedSources As IEnumerable(Of DataSourceInfo))
        rptDataSources.Visible = False
        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Dim dataSources As IEnumerable(Of DataSource) = FormInfo.GetPublishedDataSources(FormInfo.GetInfobyGuid(ddlForms.SelectedValue).Id)
            If Not dataSources Is Nothing Then
                dataSources = (From s In dataSources Where s.Overridable = True Select s)
                If dataSources.Any Then
                    Dim dsList As New List(Of DataSourceInfo)
                    For Each dr In dataSources
                        Dim ods As New DataSourceInfo
                        ods.DataSourceId = dr.Id
                        ods.DataSourceName = dr.Title
                        If Not mappedSources Is Nothing Then
                            If (From m As DataSourceInfo In mappedSources Where m.DataSourceId = dr.Id Select m).Any Then
                                'get mapped type
                                ods.SourceIdentifier = (From m As DataSourceInfo In mappedSources Where m.DataSourceId = dr.Id Select m.SourceIdentifier).FirstOrDefault
                            End If
                        End If

                        dsList.Add(ods)
                    Next

                    'Load Activity ListItems
                    Dim actList = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, "", "", Nothing)
                    activityListItems = New List(Of ListItem)
                    activityListItems.Add(New ListItem(Glossary.GetText("msgselect"), "0"))
                    ' Offers every other activity of the process that has an attachment format,
                    ' after a "0" placeholder that GetMappedDataSources treats as unmapped.
                    For Each ac In (From a In actList Where a.Id <> Me.ItemId AndAlso Not String.IsNullOrWhiteSpace(a.FormatoAnexo) Select a)

                        activityListItems.Add(New ListItem() With {.Value = ac.Id, .Text = ac.Nome})
                    Next

                    ' The test counts all activities in the process, before the filter above. A
                    ' process whose list holds exactly one activity never shows the repeater, and
                    ' saving then stores an empty mapping list.
                    If actList.Count <> 1 Then
                        'load data sources
                        rptDataSources.Visible = True
                        rptDataSources.DataSource = dsList
                        rptDataSources.DataBind()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Header rows get the localized caption. Item and alternating rows get the source id in a
    ''' hidden field, the source name, and the activity choices.
    ''' </summary>
    Private Sub rptDataSources_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptDataSources.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            Dim lblDataSources As Label = e.Item.FindControl("lblDataSources")
            lblDataSources.Text = MngGlossary.GetText("datasources")

        ElseIf e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim info As DataSourceInfo = DirectCast(e.Item.DataItem, DataSourceInfo)
            Dim hfDataSourceId As HiddenField = e.Item.FindControl("hfDataSourceId")
            hfDataSourceId.Value = info.DataSourceId.ToString
            Dim lblDsName As Label = e.Item.FindControl("lbldsName")
            lblDsName.Text = info.DataSourceName

            Dim ddlDataSource As DropDownList = e.Item.FindControl("ddlDataSource")
            ' Each row gets fresh ListItem copies. Selecting a value sets Selected on the item
            ' object, so shared items would change every row's selection.
            ddlDataSource.Items.AddRange((From f In activityListItems Select New ListItem() With {.Value = f.Value, .Text = f.Text}).ToArray)
            ' The saved identifier is selected only if that activity is still offered; otherwise
            ' the placeholder stays.
            If Not String.IsNullOrWhiteSpace(info.SourceIdentifier) Then
                If Not ddlDataSource.Items.FindByValue(info.SourceIdentifier) Is Nothing Then
                    ddlDataSource.ClearSelection()
                    ddlDataSource.Items.FindByValue(info.SourceIdentifier).Selected = True
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns an empty list when the repeater is hidden, which clears any stored mappings on save.
    ''' Rows left at "0" are skipped. For example, rows set to "0" and "15" yield one entry with
    ''' SourceIdentifier "15" and that row's hidden data-source id.
    ''' </summary>
    Private Function GetMappedDataSources() As List(Of DataSourceInfo)
        Dim dsList As New List(Of DataSourceInfo)

        If Not rptDataSources.Visible Then Return dsList

        For Each item As RepeaterItem In rptDataSources.Items
            Dim ddlDataSource As DropDownList = item.FindControl("ddlDataSource")
            If IsNumeric(ddlDataSource.SelectedValue) AndAlso CInt(ddlDataSource.SelectedValue) <> 0 Then
                Dim info As New DataSourceInfo
                Dim hfDataSourceId As HiddenField = item.FindControl("hfDataSourceId")

                info.SourceIdentifier = ddlDataSource.SelectedValue
                info.DataSourceId = CInt(hfDataSourceId.Value)
                dsList.Add(info)
            End If
        Next

        Return dsList
    End Function

End Class
