' Configuration editor for a form's REST data source. On the first request it fills labels and
' dropdowns from the glossary, then loads any existing configuration into the controls. Parameters
' and headers are kept as lists in ViewState. Each grid action first copies the rows' typed values
' back into those lists (UpdateParams/UpdateHeaders), changes the list, writes it back and rebinds
' the grid. Saving copies the grid values, validates the fields, builds a REST configuration,
' optionally applies a mock result, and runs the service once to derive the return fields before
' handing the result to FormControl.SaveDataSource.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq
Imports Telerik.Web.UI
Imports DrataVia.Library.Services
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine.DataSources
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs

Partial Public Class RESTServices
    Inherits DataSourceControl

#Region "Constantes"
    ''' <summary>
    ''' Value of the custom entry in both the method and content type dropdowns. When it is
    ''' selected, the real value comes from txtMethod or txtContentType. It only has to differ from
    ''' every real method or content type offered.
    ''' </summary>
    Private Const CUSTOM As String = "CUSTOMþ"
#End Region

#Region "Propriedades"
    ''' <summary>
    ''' Stored as the Provider of each configuration built in SaveConfiguration.
    ''' </summary>
    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            Return "REST"
        End Get
    End Property
    ''' <summary>
    ''' When ViewState holds no list, the getter returns a new list that is not stored. Adding to
    ''' that result alone does not persist, so callers in this class write the list back through the
    ''' setter after changing it.
    ''' </summary>
    Public Property Parameters As List(Of ServiceParameter)
        Get
            If ViewState("Parameters") Is Nothing Then
                Return New List(Of ServiceParameter)
            Else
                Return CType(ViewState("Parameters"), List(Of ServiceParameter))
            End If
        End Get
        Set(value As List(Of ServiceParameter))
            ViewState.Add("Parameters", value)
        End Set
    End Property
    ''' <summary>
    ''' Same storage rule as Parameters, under its own ViewState key.
    ''' </summary>
    Public Property Headers As List(Of ServiceParameter)
        Get
            If ViewState("Headers") Is Nothing Then
                Return New List(Of ServiceParameter)
            Else
                Return CType(ViewState("Headers"), List(Of ServiceParameter))
            End If
        End Get
        Set(value As List(Of ServiceParameter))
            ViewState.Add("Headers", value)
        End Set
    End Property
#End Region

#Region "Métodos Page"
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs only on the first request. Later postbacks keep dropdown items, grid rows and typed
        ' values through ViewState, and rerunning would add the dropdown items again and overwrite
        ' the user's edits.
        If Not Page.IsPostBack Then

            ' Must run before LoadConfiguration, which selects among the method, content type and
            ' authentication items added here.
            TrataRegionalization()

            LoadConfiguration()

        End If

    End Sub
    Private Sub TrataRegionalization()

        'Setar Labels na tela
        lblTitle.Text = String.Format(MngGlossary.GetText("configtitle"), MyProvider.Title)
        lblDSName.Text = MngGlossary.GetText("dsname")
        lblURL.Text = MngGlossary.GetText("endpoint")
        lblMethod.Text = MngGlossary.GetText("method")

        ' Assumes the markup already provides at least three authentication items in this order.
        rdlTipoAutenticacao.Items(0).Text = MngGlossary.GetText("noauthentication")
        rdlTipoAutenticacao.Items(1).Text = MngGlossary.GetText("basicauthentication")
        rdlTipoAutenticacao.Items(2).Text = MngGlossary.GetText("windowsauthentication")
        ' The certificate option is added only when exactly the three markup items exist, and only
        ' for users in the role group named by the setting. With no setting it never appears. Its
        ' value "4" is what CheckAuthentication tests for.
        If rdlTipoAutenticacao.Items.Count = 3 Then
            Dim CertGroup As String = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.Rest.Certificate.AccessGroup", "")
            If ((Not String.IsNullOrWhiteSpace(CertGroup)) AndAlso
                DrataVia.AccessManagement.Security.IsInRoles(CertGroup)) Then

                lblCertificate.Text = MngGlossary.GetText("certificate")
                rdlTipoAutenticacao.Items.Add(New ListItem With {.Text = MngGlossary.GetText("certificate"),
                                                                 .Value = "4"})

            End If
        End If

        lblAutenticacaoUsuario.Text = MngGlossary.GetText("user")
        lblAutenticacaoSenha.Text = MngGlossary.GetText("password")

        'Opções do Combo Method
        ddlMethod.Items.Add("GET")
        ddlMethod.Items.Add("POST")
        ddlMethod.Items.Add("PUT")
        ddlMethod.Items.Add("DELETE")
        ' The custom entry carries the CUSTOM value, so its displayed text can be localised
        ' without affecting UpdateControls or GetRESTConfig.
        ddlMethod.Items.Add(New ListItem(String.Format("-{0}-", MngGlossary.GetText("custom")), CUSTOM))


        'Obtem valores para indicar parametros de configuração
        lblParams.Text = MngGlossary.GetText("msgparams")
        lblContentType.Text = MngGlossary.GetText("ctttype")
        'Opções do Combo ContentType
        ddlContentType.Items.Add(New ListItem($"{MngGlossary.GetText("defaultValue")} (application/x-www-form-urlencoded)", "application/x-www-form-urlencoded"))
        ddlContentType.Items.Add(New ListItem("XML (application/xml)", "application/xml"))
        ddlContentType.Items.Add(New ListItem("JSON (application/json)", "application/json"))
        ddlContentType.Items.Add(New ListItem($"-{MngGlossary.GetText("custom")}-", CUSTOM))

        'Obtem valores para indicar parametros de configuração
        lblcontent.Text = MngGlossary.GetText("msgbody")

        chkRunAfterSave.Text = MngGlossary.GetText("execaftersave")

        'Obter Cabeçalhos do GRid a partir do GLossário
        grdParams.Columns.FindByUniqueName("ParamName").HeaderText = MngGlossary.GetText("name")
        grdParams.Columns.FindByUniqueName("ExecValue").HeaderText = MngGlossary.GetText("value")
        grdParams.Columns.FindByUniqueName("TestValue").HeaderText = MngGlossary.GetText("testvalue")
        grdParams.Columns.FindByUniqueName("ISREQUIRED").HeaderText = MngGlossary.GetText("T29")

        ' On this first bind the lists are always empty, so this text shows. LoadConfiguration
        ' rebinds after reading a saved configuration.
        grdParams.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("noparamadd")
        'Faz o binding do grid
        BindParams()

        'Obtem Mensagem de Adicionar param
        btnAddParam.Text = MngGlossary.GetText("restaddparam")

        'Títulos dos blocos
        litMain.Text = MngGlossary.GetText("basicconfig")
        litParams.Text = MngGlossary.GetText("params")
        litHeaders.Text = MngGlossary.GetText("headers")

        'Mensagem de adicionar cabeçalho
        btnAddHeader.Text = MngGlossary.GetText("addheader")

        vlAlias.ErrorMessage = MngGlossary.GetText("aliasfmt")

        'Obter Cabeçalhos do GRid a partir do GLossário
        grdHeaders.Columns.FindByUniqueName("ParamName").HeaderText = MngGlossary.GetText("name")
        grdHeaders.Columns.FindByUniqueName("ExecValue").HeaderText = MngGlossary.GetText("value")
        grdHeaders.Columns.FindByUniqueName("TestValue").HeaderText = MngGlossary.GetText("testvalue")
        grdHeaders.Columns.FindByUniqueName("ISREQUIRED").HeaderText = MngGlossary.GetText("T29")

        grdHeaders.MasterTableView.NoMasterRecordsText = MngGlossary.GetText("noheaders")
        'Faz o binding do grid
        BindHeaders()

        '...configura controles...
        UpdateControls()

        chkResult.Text = MngGlossary.GetText("svcskiptest")
        lblResult.Text = MngGlossary.GetText("svcreturn")
        litReturn.Text = MngGlossary.GetText("svcrettitle")

        ' The mock result section is visible only to members of the access list returned by the
        ' services library. SaveConfiguration reads this visibility to decide whether the mock
        ' settings apply at all.
        phResultConfig.Visible = DrataVia.AccessManagement.Security.IsInRoles(DrataVia.Library.Services.RESTServices.GetMockServiceAccessList)

    End Sub
    Private Sub ddlMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlMethod.SelectedIndexChanged
        'Força o Update de todos...
        UpdateControls()

        ' After the postback, focus goes to the custom method box when the custom entry was just
        ' chosen, and otherwise back to the dropdown. The script key is shared with
        ' ddlContentType_SelectedIndexChanged, so if both fire in one postback only the first
        ' registered script is emitted.
        If txtMethod.Visible Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "FOCUSCONTROL", String.Format("document.getElementById('{0}').focus();", txtMethod.ClientID), True)
        Else
            Page.ClientScript.RegisterStartupScript(GetType(String), "FOCUSCONTROL", String.Format("document.getElementById('{0}').focus();", ddlMethod.ClientID), True)
        End If
    End Sub
    Private Sub ddlContentType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlContentType.SelectedIndexChanged
        'Força o Update de todos...
        UpdateControls()


        ' Same focus handling as for the method dropdown, using the custom content type box.
        If txtContentType.Visible Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "FOCUSCONTROL", String.Format("document.getElementById('{0}').focus();", txtContentType.ClientID), True)
        Else
            Page.ClientScript.RegisterStartupScript(GetType(String), "FOCUSCONTROL", String.Format("document.getElementById('{0}').focus();", ddlContentType.ClientID), True)
        End If
    End Sub
    ''' <summary>
    ''' Recomputes visibility from the current selections; it is called on first load, after each
    ''' dropdown change and from LoadConfiguration. The body is hidden only when the selected value
    ''' is form-urlencoded (compared case-insensitively). Choosing custom shows the body even if the
    ''' typed content type is form-urlencoded, because the dropdown value is tested, not the
    ''' textbox.
    ''' </summary>
    Private Sub UpdateControls()
        'Verifica se é para mostrar ou não o método Custom
        txtMethod.Visible = ddlMethod.SelectedValue = CUSTOM

        'Verifica se é para mostrar ou não o ContentType Custom
        txtContentType.Visible = ddlContentType.SelectedValue = CUSTOM

        'Verifica se é para mostrar ou não o Body
        phBody.Visible = (ddlContentType.SelectedValue.ToLower <> "application/x-www-form-urlencoded")
    End Sub
#End Region

#Region "PARAMETERS"
    ''' <summary>
    ''' Copies edits typed in existing rows into the list first. Rebinding recreates the rows from
    ''' the list, so without this step those edits would be lost.
    ''' </summary>
    Private Sub btnAddParam_Click(sender As Object, e As EventArgs) Handles btnAddParam.Click
        'Atualiza valores atuais
        UpdateParams()

        'Pega os dados atuais da memória
        Dim m_Params = Me.Parameters

        'Adiciona um Novo...
        m_Params.Add(New ServiceParameter With {.ParameterName = String.Format("NEWþ{0}", Guid.NewGuid)})

        ' New rows get the name "NEWþ" plus a GUID, which gives each row a unique key for the
        ' delete button and the UpdateParams lookup before the user types a name. Writing the list
        ' back makes it reach ViewState (see Parameters).
        Parameters = m_Params
        BindParams()
    End Sub

    ''' <summary>
    ''' Runs for each data row during BindParams and copies one list entry into that row's controls.
    ''' </summary>
    Private Sub grdParams_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdParams.ItemDataBound

        If (e.Item.ItemType = GridItemType.AlternatingItem) OrElse (e.Item.ItemType = GridItemType.Item) Then
            Dim dataItem = CType(e.Item.DataItem, ServiceParameter)

            'Só existe antes de salvar se tiver sido recém criado
            If Not dataItem.ParameterName.StartsWith("NEWþ") Then
                ' Placeholder names are not shown, so a new row starts with an empty name box.
                DirectCast(e.Item.FindControl("txtParamName"), TextBox).Text = dataItem.ParameterName
            End If

            'Atualiza dados
            Dim fpkExecValue = DirectCast(e.Item.FindControl("fpkExecValue"), FormsFieldsPicker)
            ' The picker receives the form id. IncludeAfterSave follows the run-after-save
            ' checkbox at bind time.
            fpkExecValue.FormId = FormConfigInfo.Id
            fpkExecValue.Value = dataItem.ParameterValue

            'Indica se é pra incluir os campos de após salvar.
            fpkExecValue.IncludeAfterSave = chkRunAfterSave.Checked

            DirectCast(e.Item.FindControl("txtTestValue"), TextBox).Text = dataItem.TestValue
            DirectCast(e.Item.FindControl("chkRequired"), CheckBox).Checked = dataItem.IsRequired

            Dim btnDel = DirectCast(e.Item.FindControl("btnDel"), ImageButton)
            btnDel.CommandName = "DELPARAM"

            ' The delete button keeps the name the row was bound with. UpdateParams and
            ' grdParams_ItemCommand use it to find the row's entry even after the user has edited
            ' the name box.
            btnDel.CommandArgument = dataItem.ParameterName

        End If
    End Sub

    Private Sub grdParams_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdParams.ItemCommand
        If e.CommandName = "DELPARAM" Then

            Dim m_Params = Me.Parameters

            'Exclui o registro
            Dim m_Param = (From p In m_Params Where p.ParameterName = CStr(e.CommandArgument) Select p).FirstOrDefault

            If m_Param IsNot Nothing Then
                'remove 
                m_Params.Remove(m_Param)
            End If

            Parameters = m_Params
            UpdateParams()
            BindParams()
        End If
    End Sub
    ''' <summary>
    ''' Copies each grid row's typed values into the entry with the row's bound name and writes the
    ''' list back to ViewState. This must run before any rebind, because rebinding replaces the rows
    ''' and their typed values.
    ''' </summary>
    Private Sub UpdateParams()

        Dim m_Params = Me.Parameters

        For Each dataItem As GridDataItem In grdParams.MasterTableView.Items

            Dim btnDel = DirectCast(dataItem.FindControl("btnDel"), ImageButton)

            Dim curParam = (From p In m_Params Where p.ParameterName = btnDel.CommandArgument Select p).FirstOrDefault

            If curParam IsNot Nothing Then

                Dim txtParamName As TextBox = DirectCast(dataItem.FindControl("txtParamName"), TextBox)

                ' A blank name box keeps the current name. An unnamed new row therefore stays a
                ' placeholder, and ValidateConfig will reject it.
                If Not String.IsNullOrWhiteSpace(txtParamName.Text) Then

                    If Not (txtParamName.Text.Trim = btnDel.CommandArgument.Trim) Then
                        'Se é para renomear, verificar se não duplicou...
                        If (From p In m_Params Where p IsNot curParam AndAlso p.ParameterName.Equals(txtParamName.Text, StringComparison.InvariantCultureIgnoreCase) Select p).FirstOrDefault IsNot Nothing Then
                            'Remove o elemento duplicado
                            m_Params.Remove(curParam)
                            Continue For
                        End If
                    End If

                    'Se não duplicou, atualiza.
                    curParam.ParameterName = txtParamName.Text.Trim
                End If

                'Atualiza dados
                Dim fpkExecValue = DirectCast(dataItem.FindControl("fpkExecValue"), FormsFieldsPicker)

                fpkExecValue.IncludeAfterSave = chkRunAfterSave.Checked
                ' The picker's value, trimmed names, test value and required flag are the four
                ' values later checked by ValidateConfig and sent through GetRESTConfig.
                curParam.ParameterValue = fpkExecValue.Value

                Dim txtTestValue As TextBox = DirectCast(dataItem.FindControl("txtTestValue"), TextBox)
                curParam.TestValue = txtTestValue.Text

                Dim chkRequired As CheckBox = DirectCast(dataItem.FindControl("chkRequired"), CheckBox)
                curParam.IsRequired = chkRequired.Checked

            End If
        Next

        'Bind dos parametros
        Parameters = m_Params
    End Sub

    ''' <summary>
    ''' Binds straight from ViewState through the Parameters getter; grdParams_ItemDataBound fills
    ''' each row.
    ''' </summary>
    Private Sub BindParams()
        grdParams.DataSource = Parameters
        grdParams.DataBind()
    End Sub
#End Region

#Region "HEADERS"
    Private Sub btnAddHeader_Click(sender As Object, e As EventArgs) Handles btnAddHeader.Click
        'Atualiza valores atuais
        UpdateHeaders()

        ' With nothing chosen in ddlHeaders, a placeholder header is added, as for parameters.
        ' Otherwise the chosen header name is added unless an entry with exactly that name
        ' (case-sensitive) already exists. In that case an error is shown and nothing is added.
        If String.IsNullOrWhiteSpace(ddlHeaders.SelectedValue) Then
            ' ...adiciona novo como sempre foi feito...
            Headers.Add(New ServiceParameter With {.ParameterName = String.Format("NEWþ{0}", Guid.NewGuid)})
        Else
            ' ...agora valida se não é duplicado...
            If Not Headers.Where(Function(h) h.ParameterName.Equals(ddlHeaders.SelectedValue)).Select(Function(h) h).Any Then
                Headers.Add(New ServiceParameter With {.ParameterName = ddlHeaders.SelectedValue})
            Else
                ShowError("@dupheader")
            End If
        End If

        'Bind
        BindHeaders()
    End Sub
    ''' <summary>
    ''' Fills rows the same way as grdParams_ItemDataBound. The delete command name is also
    ''' "DELPARAM", here handled by grdHeaders_ItemCommand.
    ''' </summary>
    Private Sub grdHeaders_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdHeaders.ItemDataBound
        If (e.Item.ItemType = GridItemType.AlternatingItem) OrElse (e.Item.ItemType = GridItemType.Item) Then
            Dim dataItem = CType(e.Item.DataItem, ServiceParameter)

            'Só existe antes de salvar se tiver sido recém criado
            If Not dataItem.ParameterName.StartsWith("NEWþ") Then
                DirectCast(e.Item.FindControl("txtParamName"), TextBox).Text = dataItem.ParameterName
            End If

            'Atualiza dados
            Dim fpkExecValue = DirectCast(e.Item.FindControl("fpkExecValue"), FormsFieldsPicker)
            fpkExecValue.FormId = FormConfigInfo.Id
            fpkExecValue.IncludeAfterSave = chkRunAfterSave.Checked
            fpkExecValue.Value = dataItem.ParameterValue

            DirectCast(e.Item.FindControl("txtTestValue"), TextBox).Text = dataItem.TestValue
            DirectCast(e.Item.FindControl("chkRequired"), CheckBox).Checked = dataItem.IsRequired

            Dim btnDel = DirectCast(e.Item.FindControl("btnDel"), ImageButton)
            btnDel.CommandName = "DELPARAM"

            btnDel.CommandArgument = dataItem.ParameterName

        End If
    End Sub
    ''' <summary>
    ''' Same delete order as grdParams_ItemCommand: remove, save the other rows' edits, then rebind.
    ''' </summary>
    Private Sub grdHeaders_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles grdHeaders.ItemCommand
        If e.CommandName = "DELPARAM" Then

            Dim m_Headers = Me.Headers

            'Exclui o registro
            Dim m_Param = (From p In m_Headers Where p.ParameterName = CStr(e.CommandArgument) Select p).FirstOrDefault

            If m_Param IsNot Nothing Then
                'remove 
                m_Headers.Remove(m_Param)
            End If

            Headers = m_Headers
            UpdateHeaders()

            BindHeaders()

        End If
    End Sub
    ''' <summary>
    ''' Same row-to-entry matching as UpdateParams, by the name stored on each delete button.
    ''' </summary>
    Private Sub UpdateHeaders()

        Dim m_Params = Me.Headers

        For Each dataItem As GridDataItem In grdHeaders.MasterTableView.Items

            Dim btnDel = DirectCast(dataItem.FindControl("btnDel"), ImageButton)

            Dim curParam = (From p In m_Params Where p.ParameterName = btnDel.CommandArgument Select p).FirstOrDefault

            If curParam IsNot Nothing Then

                Dim txtParamName As TextBox = DirectCast(dataItem.FindControl("txtParamName"), TextBox)

                ' Unlike UpdateParams, a non-blank name is taken as typed, with no trimming and no
                ' duplicate check.
                If Not String.IsNullOrWhiteSpace(txtParamName.Text) Then
                    curParam.ParameterName = txtParamName.Text
                End If

                'Atualiza dados
                Dim fpkExecValue = DirectCast(dataItem.FindControl("fpkExecValue"), FormsFieldsPicker)
                curParam.ParameterValue = fpkExecValue.Value

                Dim txtTestValue As TextBox = DirectCast(dataItem.FindControl("txtTestValue"), TextBox)
                curParam.TestValue = txtTestValue.Text

                Dim chkRequired As CheckBox = DirectCast(dataItem.FindControl("chkRequired"), CheckBox)
                curParam.IsRequired = chkRequired.Checked

            End If
        Next

        'Bind dos parametros
        Headers = m_Params

    End Sub

    ''' <summary>
    ''' Binds from ViewState through the Headers getter; grdHeaders_ItemDataBound fills each row.
    ''' </summary>
    Private Sub BindHeaders()

        grdHeaders.DataSource = Headers
        grdHeaders.DataBind()
    End Sub
#End Region

#Region "Métodos DataSourceControl"
    ''' <summary>
    ''' Returns True only when validation, the identifier, the mock check, the test call and saving
    ''' all succeed. Any failure shows a message and returns False.
    ''' </summary>
    Public Overrides Function SaveConfiguration() As Boolean
        Try

            ' Grid values must reach ViewState first, because ValidateConfig and GetRESTConfig
            ' read the lists, not the grids.
            UpdateParams()
            UpdateHeaders()


            'Verificar se os dados foram todos preenchidos corretamente
            If Not ValidateConfig() Then
                Return False
            End If

            'Verificar o Identifier. Se ele alterar após as verificações, será retornado nulo
            Dim snIdentifier = GetIdentifier(txtDSName)
            ' An empty identifier stops the save without any further message here.
            If String.IsNullOrWhiteSpace(snIdentifier) Then Return False

            Dim newConfig As New Engine.DataSources.RESTServices.RESTServiceConfig With {.Identifier = snIdentifier,
                                                                      .Provider = Me.ProviderIdentifier,
                                                                      .RESTConfig = GetRESTConfig,
                                                                      .Title = txtDSName.Text,
                                                                      .RunAfterSave = chkRunAfterSave.Checked}

            'Verifica se é para configurar o mock
            If phResultConfig.Visible Then
                ' Mock settings are set only when the section is visible to this user. When mock
                ' is checked, a non-empty result text is required.
                newConfig.RESTConfig.UseMock = chkResult.Checked
                If newConfig.RESTConfig.UseMock Then
                    'Valida informação do resultado...
                    If String.IsNullOrWhiteSpace(txtResult.Text) Then
                        ShowError($"{MngGlossary.GetText("svcresultmissing")}!")
                        Return False
                    Else
                        newConfig.RESTConfig.MockReturn = txtResult.Text
                    End If
                End If
            End If

            'Executa uma conexão de teste para popular os campos de saída do datasource
            If Not TestConfig(newConfig) Then
                Return False
            End If

            FormControl.SaveDataSource(newConfig)

            'Grava a configuração
            Return True

        Catch ex As Exception
            ' Any exception from the steps above shows a generic message and is logged as an error
            ' event with the full exception text, then execution falls through to return False.
            ShowError($"{MngGlossary.GetText("E4")}!")
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa.RESTServices.SaveConfiguration", ex.ToString, EventCodes.Management, Nothing)
        End Try

        'Em caso de erro
        Return False
    End Function

    ''' <summary>
    ''' Checks fields in order and stops at the first problem, showing its glossary key. It also
    ''' clears the body text when the body section is hidden, so a hidden body is never saved.
    ''' </summary>
    Private Function ValidateConfig() As Boolean

        If String.IsNullOrWhiteSpace(txtDSName.Text) Then
            ShowError("@noname")
            Return False
        End If

        If String.IsNullOrWhiteSpace(txtURL.Text) Then
            ShowError("@noendpoint")
            Return False
        End If

        If (ddlMethod.SelectedValue = CUSTOM) Then
            If String.IsNullOrWhiteSpace(txtMethod.Text) Then
                ShowError("@nomethod")
                Return False
            End If
        End If

        ' phBody's visibility was set by UpdateControls from the content type.
        If Not phBody.Visible Then
            'Se não tem body, não tem conteúdo
            txtContent.Text = String.Empty
        ElseIf String.IsNullOrWhiteSpace(txtContent.Text) Then
            ShowError("@nocontent")
            Return False
        End If

        If (ddlContentType.SelectedValue = CUSTOM) Then
            If String.IsNullOrWhiteSpace(txtContentType.Text) Then
                ShowError("@noctttype")
                Return False
            End If
        End If

        'Verifica se todos os parameters estão OK
        For Each p In Me.Parameters
            ' Every parameter needs a real name, a value and a test value. A placeholder name
            ' means the name box was left blank. Empty lists pass.
            If p.ParameterName.StartsWith("NEWþ") OrElse
                 String.IsNullOrWhiteSpace(p.ParameterValue) OrElse
                 String.IsNullOrWhiteSpace(p.TestValue) Then
                ShowError("@noparamdef")
                Return False
            End If
        Next

        'Verifica se todos os cabeçalhos estão OK
        For Each h In Me.Headers
            ' Same rule for headers.
            If h.ParameterName.StartsWith("NEWþ") OrElse
                 String.IsNullOrWhiteSpace(h.ParameterValue) OrElse
                 String.IsNullOrWhiteSpace(h.TestValue) Then
                ShowError("@noheaderdef")
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds the REST configuration from the controls, replacing the custom dropdown value with
    ''' the typed method or content type.
    ''' </summary>
    Private Function GetRESTConfig() As RESTConfiguration
        Dim mtd As String = ddlMethod.SelectedValue
        If mtd = CUSTOM Then mtd = txtMethod.Text

        Dim ctt As String = ddlContentType.SelectedValue
        If ctt = CUSTOM Then ctt = txtContentType.Text


        ' Headers and Parameters are the ViewState lists at this moment. The selected radio value
        ' is parsed as an integer and cast to ServiceAuthenticationType, so every item value must
        ' be numeric.
        Dim Config = New RESTConfiguration With {
                                            .Endpoint = txtURL.Text,
                                            .Identifier = "FORMREST",
                                            .Title = "Form REST Service",
                                            .AcceptedReturnFormat = "text/xml,application/xml,application/json",
                                            .Content = txtContent.Text,
                                            .ContentType = ctt,
                                            .Headers = Me.Headers,
                                            .Method = mtd,
                                            .AuthenticationType = CType(CInt(rdlTipoAutenticacao.SelectedValue), ServiceAuthenticationType),
                                            .Parameters = Me.Parameters
                                                        }

        ' Credentials are set only for Basic, and the certificate thumbprint (the ddlCertificates
        ' value field) only for Certificate. Other types carry neither.
        If Config.AuthenticationType = ServiceAuthenticationType.Basic Then
            Config.SetCredentials(txtSOAPUSR.Text, txtSOAPPWD.Text)

        ElseIf Config.AuthenticationType = ServiceAuthenticationType.Certificate Then
            Config.Certificate = ddlCertificates.SelectedValue
        End If

        Return Config
    End Function

#End Region

#Region "Métodos Estáticos"
    ''' <summary>
    ''' Runs the service once with the given configuration. Each returned property key becomes a
    ''' return field whose AccessPath is the key, with Name and ValueType taken from GetPropertyName
    ''' and GetPropertyTypeText. A success with no properties stores an empty list, replacing
    ''' earlier return values. A failure leaves ReturnValues untouched and reports the HTTP status
    ''' code.
    ''' </summary>
    Private Function TestConfig(ByRef config As Engine.DataSources.RESTServices.RESTServiceConfig) As Boolean

        Dim dsReturns As New List(Of DataSourceReturn)
        Dim returnValue = New DrataVia.Library.Services.RESTServices(config.RESTConfig).ExecuteService(True)

        If returnValue.IsSuccessStatusCode Then
            'Deu tudo certo, verifica se já tem campos de retorno definidos no configuração

            'Se tem resultados...
            If returnValue.ReturnProperties IsNot Nothing Then
                'Para cada campo de retorno (key sendo o nome do campo de retorno
                'e value o tipo)
                For Each key As String In returnValue.ReturnProperties.Keys
                    dsReturns.Add(New DataSourceReturn With {.Name = GetPropertyName(key),
                                                             .AccessPath = key,
                                                             .ValueType = GetPropertyTypeText(returnValue.ReturnProperties(key))
                                    })
                Next
            End If

        Else
            ' The glossary text is a format string that receives the HTTP status code.
            ShowError(String.Format(MngGlossary.GetText("errserviceexec"), returnValue.HttpStatusCode))
            Return False
        End If

        'Atualiza nome dos resultados
        config.ReturnValues = dsReturns

        Return True
    End Function
    ''' <summary>
    ''' Flattens a JSON object into propList, mapping dotted paths to the CLR type of each value.
    ''' Arrays are followed through their first object element with "name." as prefix. Properties
    ''' whose value is a plain object are not descended into. count starts at 1 and each array step
    ''' adds 1, so at most ten levels are read. Example:
    ''' {"id":5,"items":[{"code":"x"},{"code":"y"}]} gives "id" → Int64 (Json.NET reads integers as
    ''' Int64) and "items.code" → String, taken from the first element only.
    ''' </summary>
    Private Shared Sub AddProperties(baseObj As JObject,
                                     ByRef propList As Dictionary(Of String, Type),
                                     Optional prefix As String = Nothing,
                                     Optional count As Integer = 1)
        'Se passar de 10 níveis, para por aqui...
        If count > 10 Then Exit Sub

        For Each v As JProperty In baseObj.Properties

            If TypeOf v.Value Is JValue Then

                ' A JSON null has no value to take a type from, so it is recorded as String.
                If CType(v.Value, JValue).Value IsNot Nothing Then
                    propList.Add($"{prefix}{v.Name}", CType(v.Value, JValue).Value.GetType)
                Else
                    propList.Add($"{prefix}{v.Name}", GetType(String))
                End If

            ElseIf TypeOf v.Value Is JArray Then

                Dim innerPrefix As String = $"{prefix}{v.Name}."

                AddProperties(v.Value.Children(Of JObject).First, propList, innerPrefix, count + 1)

            End If

        Next

    End Sub
#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Fills the controls from the data source being edited, if any. With none, the defaults set by
    ''' TrataRegionalization stay.
    ''' </summary>
    Private Sub LoadConfiguration()

        If FormControl.CurrentDataSource IsNot Nothing Then

            'No meu caso, só estou configurando um REST Server
            Dim conn As Engine.DataSources.RESTServices.RESTServiceConfig = CType(FormControl.CurrentDataSource, Engine.DataSources.RESTServices.RESTServiceConfig)

            txtDSName.Text = conn.Title
            chkRunAfterSave.Checked = conn.RunAfterSave
            txtURL.Text = conn.RESTConfig.Url

            ' The stored authentication type is selected only if an item with that value exists.
            ' The certificate item exists only for users in its group, so for other users the
            ' default selection stays.
            If rdlTipoAutenticacao.Items.FindByValue(CInt(conn.RESTConfig.AuthenticationType).ToString) IsNot Nothing Then
                rdlTipoAutenticacao.ClearSelection()
                rdlTipoAutenticacao.Items.FindByValue(CInt(conn.RESTConfig.AuthenticationType).ToString).Selected = True
            End If

            ' Sets panel visibility from the selection, which decides below whether credentials
            ' are loaded into the boxes. For the certificate type it also loads the list and
            ' reselects the saved certificate.
            CheckAuthentication()

            If pnlAuthentication.Visible Then
                txtSOAPUSR.Text = conn.RESTConfig.UserName
                txtSOAPPWD.Text = conn.RESTConfig.UserPWD
            End If

            ddlMethod.ClearSelection()
            ' A stored method not among the fixed entries is shown as custom with its text in the
            ' box. For example, "PATCH" selects the custom entry and puts "PATCH" in txtMethod.
            If ddlMethod.Items.FindByValue(conn.RESTConfig.Method) IsNot Nothing Then
                ddlMethod.Items.FindByValue(conn.RESTConfig.Method).Selected = True
            Else
                'Indica Método Diferente
                ddlMethod.Items.FindByValue(CUSTOM).Selected = True
                txtMethod.Text = conn.RESTConfig.Method
            End If

            ddlContentType.ClearSelection()
            ' Same handling for content type; for example, "text/plain" selects custom and fills
            ' txtContentType.
            If ddlContentType.Items.FindByValue(conn.RESTConfig.ContentType) IsNot Nothing Then
                ddlContentType.Items.FindByValue(conn.RESTConfig.ContentType).Selected = True
            Else
                'Indica ContentType Diferente
                ddlContentType.Items.FindByValue(CUSTOM).Selected = True
                txtContentType.Text = conn.RESTConfig.ContentType
            End If


            txtContent.Text = conn.RESTConfig.Content


            ' Stored lists replace the ViewState defaults only when non-empty. ToList gives
            ' ViewState its own list object.
            If conn.RESTConfig.Parameters IsNot Nothing AndAlso conn.RESTConfig.Parameters.Any Then
                Parameters = conn.RESTConfig.Parameters.ToList
            End If
            If conn.RESTConfig.Headers IsNot Nothing AndAlso conn.RESTConfig.Headers.Any Then
                Headers = conn.RESTConfig.Headers.ToList
            End If

            ' Runs after all selections so the custom boxes and the body section match the loaded
            ' values; the grids are then rebound with the loaded lists.
            UpdateControls()
            BindParams()
            BindHeaders()

            ' The mock result box is shown only when mock use was saved as checked.
            chkResult.Checked = conn.RESTConfig.UseMock
            phResult.Visible = chkResult.Checked
            txtResult.Text = conn.RESTConfig.MockReturn
        End If


    End Sub
    ''' <summary>
    ''' Postback handler for the authentication radio list; all logic is in CheckAuthentication.
    ''' </summary>
    Protected Sub rdlTipoAutenticacao_OnSelectedIndexChanged() Handles rdlTipoAutenticacao.SelectedIndexChanged
        CheckAuthentication()
    End Sub
    Private Sub CheckAuthentication()

        ' Values "1" and "3" show the user/password panel and enable its required-field
        ' validators. Any other value hides the panel and disables the validators, so no
        ' credentials are demanded.
        Dim blnVisible As Boolean = (rdlTipoAutenticacao.SelectedItem.Value = "1" OrElse rdlTipoAutenticacao.SelectedItem.Value = "3")

        rfvUsuario.Enabled = blnVisible
        rfvSenha.Enabled = blnVisible

        pnlAuthentication.Visible = blnVisible

        ' Only "4" shows the certificate panel and reloads the list. Any other value hides the
        ' panel and clears the certificate selection.
        If rdlTipoAutenticacao.SelectedValue = "4" Then
            pnlCertificate.Visible = True
            LoadCertificates()
        Else
            pnlCertificate.Visible = False
            ddlCertificates.SelectedValue = Nothing
        End If
    End Sub

    Private Sub chkResult_CheckedChanged(sender As Object, e As EventArgs) Handles chkResult.CheckedChanged
        ' Shows or hides the mock result box immediately on postback; SaveConfiguration reads the
        ' checkbox itself.
        phResult.Visible = chkResult.Checked
    End Sub
    ''' <summary>
    ''' Binds the certificates from the library with FriendlyName as text and Thumbprint as value;
    ''' the thumbprint is what GetRESTConfig stores. It then reselects the saved thumbprint of the
    ''' data source being edited, when one is set.
    ''' </summary>
    Private Sub LoadCertificates()

        ddlCertificates.DataTextField = "FriendlyName"
        ddlCertificates.DataValueField = "Thumbprint"

        ddlCertificates.DataSource = DrataVia.Library.Certificate.GetCertificates
        ddlCertificates.DataBind()

        If FormControl.CurrentDataSource IsNot Nothing Then
            'No meu caso, só estou configurando um REST Server
            Dim conn As Engine.DataSources.RESTServices.RESTServiceConfig = CType(FormControl.CurrentDataSource, Engine.DataSources.RESTServices.RESTServiceConfig)

            If Not conn.RESTConfig Is Nothing AndAlso Not String.IsNullOrWhiteSpace(conn.RESTConfig.Certificate) Then
                ddlCertificates.SelectedValue = conn.RESTConfig.Certificate
            End If
        End If

    End Sub

#End Region


End Class
