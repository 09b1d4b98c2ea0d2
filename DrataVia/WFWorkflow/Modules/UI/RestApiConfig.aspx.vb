' Edits the REST service call configured for one workflow activity. On the first request the page
' localizes its labels, fills the dropdowns and writes the stored configuration into the controls
' through the Configuration setter. Each later read of Configuration builds a new
' RESTServiceConfig from whatever the controls hold at that moment. Test_Click runs the service
' with that object and keeps the response in view state as ExecResult. Only a usable response
' enables OK, which saves the configuration together with that response. The download button puts
' the formatted output in session and opens a popup page to show it.
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports DrataVia.Library.Services
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Domain.ServiceModules
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Services.UI
Namespace WFWorkflow.Modules.UI
Partial Public Class RestApiConfig
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Overrides the base class's module identifier with a fixed constant string.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid() As String
        Get
            Return "A89369F6-55F7-4854-B216-79F394BAB6EE"
        End Get
    End Property

#Region " Page Handlers "
    ''' <summary>
    ''' Runs on every request, but the three helpers act only when the page is not a postback, so
    ''' after the first load the control values come from view state. LoadCombos must run before
    ''' LoadData, because the Configuration setter selects values in those lists. Clearing
    ''' hdApiResult here means the marker set by Test_Click lasts for one response only.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        hdApiResult.Value = String.Empty
        Regionalization()
        LoadCombos()
        LoadData()
    End Sub

    ''' <summary>
    ''' Runs after the event handlers, so this check can hide a result panel that Test_Click just
    ''' made visible whenever PrazoId is greater than zero.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        If phResult.Visible Then
            phResult.Visible = (PrazoId <= 0)
        End If
        MyBase.OnPreRender(e)
    End Sub
#End Region

#Region "Getting Ajax Response"
    ''' <summary>
    ''' Every label and list text on the page is looked up through MngGlossary by key.
    ''' </summary>
    Public Function GetText(key As String) As String
        Return MngGlossary.GetText(key)
    End Function

    ''' <summary>
    ''' Holds the response of the last successful test across postbacks until OK saves it or the
    ''' download shows it. It stays Nothing until Test_Click stores a result, and ViewState needs
    ''' the stored object to be serializable.
    ''' </summary>
    Private Property ExecResult() As ServiceReturn
        Get
            If ViewState("ExecResult") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("ExecResult"), ServiceReturn)
            End If
        End Get
        Set(ByVal Value As ServiceReturn)
            ViewState.Add("ExecResult", Value)
        End Set
    End Property
#End Region

#Region "Regionalization"
    Public Sub Regionalization()
        If Not Page.IsPostBack Then
            litMainInfo.Text = GetText("restconfiginfo")
            litName.Text = GetText("name")
            litMethod.Text = GetText("method")
            litReqType.Text = GetText("requestcontenttype")
            litContent.Text = GetText("content")
            litResult.Text = GetText("resultoutputs")
            litAttAlias.Text = GetText("attalias")
            btnTest.Text = GetText("testservice")
            btnOK.Text = Globalization.Glossary.GetText("ok", Nothing)
            btnCancel.Text = Globalization.Glossary.GetText("cancel", Nothing)

            btnDownload.Text = GetText("showtestres")
            vlAlias.ErrorMessage = GetText("erralias")
            chkaddXML.Text = GetText("addattachment")
            litRetorno.Text = GetText("expectedret")
            litReturnFmt.Text = GetText("retfmt")
            lblAutenticacao.Text = GetText("auth")
            lblAutenticacaoUsuario.Text = GetText("user")
            lblAutenticacaoSenha.Text = GetText("password")
            ' Relies on the markup declaring at least three radio items in this order.
            rdlTipoAutenticacao.Items(0).Text = GetText("noauthentication")
            rdlTipoAutenticacao.Items(1).Text = GetText("basicauthentication")
            rdlTipoAutenticacao.Items(2).Text = GetText("windowsauthentication")
            ' The certificate option is added only when the setting names a group and the current
            ' user is in it. Its value "4" is the one CheckAuthentication looks for.
            Dim certificateGroup As String = Library.Settings.GetSetting(Of String)("Lorvavex.Rest.Certificate.AccessGroup", "")
            If (Not String.IsNullOrWhiteSpace(certificateGroup) AndAlso AccessManagement.Security.IsInRoles(certificateGroup)) Then
                lblCertificate.Text = GetText("certificate")
                rdlTipoAutenticacao.Items.Add(New ListItem() With {.Text = GetText("certificate"), .Value = "4"})
            End If
            chkResult.Text = GetText("svcskiptest")
            lblResult.Text = GetText("svcreturn")
            ' The mock section is shown only to the roles that GetMockServiceAccessList returns.
            ' The Configuration getter reads the mock fields only when this section is visible.
            phResultConfig.Visible = AccessManagement.Security.IsInRoles(Library.Services.RESTServices.GetMockServiceAccessList)
        End If
    End Sub
#End Region

#Region "Carregamento dos combos"
    ''' <summary>
    ''' Each "custom" item has an empty value, which tells RequestMethod and RequestContentType to
    ''' read the matching text box instead. The empty value in ddlResultType means the return is
    ''' ignored, and Test_Click then accepts a call that returns no content.
    ''' </summary>
    Public Sub LoadCombos()
        If Not Page.IsPostBack Then
            ddlMethod.Items.Add("GET")
            ddlMethod.Items.Add("POST")
            ddlMethod.Items.Add("PUT")
            ddlMethod.Items.Add("DELETE")
            ddlMethod.Items.Add(New ListItem(String.Format("-{0}-", GetText("custom")), String.Empty))
            ddlRequestContentType.Items.Add(New ListItem(String.Format("{0} (application/x-www-form-urlencoded)", GetText("defaultValue")), "application/x-www-form-urlencoded"))
            ddlRequestContentType.Items.Add(New ListItem("XML (application/xml)", "application/xml"))
            ddlRequestContentType.Items.Add(New ListItem("JSON (application/json)", "application/json"))
            ddlRequestContentType.Items.Add(New ListItem(String.Format("-{0}-", GetText("custom")), String.Empty))
            ddlResultType.Items.Add(New ListItem(GetText("ignorereturn"), String.Empty))
            ddlResultType.Items.Add(New ListItem("XML ou JSON", "text/xml,application/xml,application/json"))
            ddlResultType.Items.Add(New ListItem("XML", "text/xml,application/xml"))
            ddlResultType.Items.Add(New ListItem("JSON", "application/json"))
            ' Passes the process id to the parameter and header editors once, on the first load.
            restParameters.ProcessId = ProcessId
            restHeaders.ProcessId = ProcessId
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Getter: selecting "POST" returns "POST", while the custom item returns txtMethod.Text.
    ''' Setter: a value with no matching item, such as "PATCH", leaves the list on another value, so
    ''' the custom item is chosen and "PATCH" goes into the text box.
    ''' </summary>
    Public Property RequestMethod() As String
        Get
            Dim res As String = ddlMethod.SelectedValue
            If String.IsNullOrWhiteSpace(res) Then res = txtMethod.Text
            Return res
        End Get
        Set(value As String)
            If (String.IsNullOrWhiteSpace(value)) Then
                ddlMethod.SelectedIndex = 0
            Else
                ddlMethod.SelectedValue = value
                If ddlMethod.SelectedValue <> value Then
                    ddlMethod.SelectedValue = String.Empty
                    txtMethod.Text = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same list-or-text pattern as RequestMethod. For example, "text/plain" has no item, so it
    ''' ends up in txtRequestContentType while the custom item is selected.
    ''' </summary>
    Public Property RequestContentType() As String
        Get
            Dim res As String = ddlRequestContentType.SelectedValue
            If String.IsNullOrWhiteSpace(res) Then res = txtRequestContentType.Text
            Return res
        End Get
        Set(value As String)
            If (String.IsNullOrWhiteSpace(value)) Then
                ddlRequestContentType.SelectedIndex = 0
            Else
                ddlRequestContentType.SelectedValue = value
                If ddlRequestContentType.SelectedValue <> value Then
                    ddlRequestContentType.SelectedValue = String.Empty
                    txtRequestContentType.Text = value
                End If
            End If
        End Set
    End Property

#Region "Carregamento dos dados"
    ''' <summary>
    ''' On the first load the results are hidden and OK stays disabled until a test succeeds. The
    ''' stored configuration is then pushed into the controls.
    ''' </summary>
    Private Sub LoadData()
        If Not Page.IsPostBack Then
            phResult.Visible = False
            btnOK.Enabled = False
            Configuration = Domain.ServiceModules.Tools.GetRESTConfig(AtividadeId)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is cached. Each read builds a fresh object from the current control values. The
    ''' identifier comes from ItemId, so ItemId 42 gives "LORVAVEX_REST_ATV_42". The radio value is
    ''' parsed with CShort into the authentication enum.
    ''' </summary>
    Private Property Configuration As RESTServiceConfig
        Get
            Dim RESTCfg As New RESTServiceConfig() With {
                    .ActivityId = AtividadeId,
                    .AttachErrorResponse = serviceOutputs.AttachErrorResponse,
                    .ErrorOutputs = serviceOutputs.ErrorOutputs,
                    .AttachmentAlias = txtAttachmentAlias.Text,
                    .RESTCfg = New RESTConfiguration() With {
                    .Identifier = $"LORVAVEX_REST_ATV_{ItemId}",
                    .Description = "Workflow REST Service",
                    .Title = txtName.Text,
                    .AcceptedReturnFormat = ddlResultType.SelectedValue,
                    .AuthenticationType = CType(CShort(rdlTipoAutenticacao.SelectedValue), ServiceAuthenticationType),
                    .Content = txtContent.Text,
                    .Endpoint = txtUrl.Text,
                    .Method = RequestMethod,
                    .ContentType = RequestContentType,
                    .ThrowErrorOnException = True,
                    .Parameters = restParameters.Items,
                    .Headers = restHeaders.Items
                   }
                }
            ' User and password are attached only for Basic, and the certificate thumbprint (the
            ' list's value field) only for CERT.
            If (RESTCfg.RESTCfg.AuthenticationType = ServiceAuthenticationType.Basic) Then
                RESTCfg.RESTCfg.SetCredentials(txtUsuario.Text, txtSenha.Text)
            End If
            If (RESTCfg.RESTCfg.AuthenticationType = ServiceAuthenticationType.CERT) Then
                RESTCfg.RESTCfg.Certificate = ddlCertificates.SelectedValue
            End If

            ' When the section is hidden, UseMock and MockReturn keep whatever the new object
            ' starts with.
            If phResultConfig.Visible Then
                RESTCfg.RESTCfg.UseMock = chkResult.Checked
                RESTCfg.RESTCfg.MockReturn = txtResult.Text
            End If

            Return RESTCfg
        End Get
        Set(value As RESTServiceConfig)
            ' A Nothing value is replaced by an empty configuration for the current activity, so
            ' the form resets to defaults.
            Dim retCfg As RESTServiceConfig = value
            If (value Is Nothing) Then
                retCfg = New RESTServiceConfig()
                retCfg.ActivityId = AtividadeId
            End If
            With retCfg
                txtAttachmentAlias.Text = If(retCfg.AttachmentAlias, String.Empty)
                txtName.Text = If(retCfg.RESTCfg.Title, String.Empty)
                ddlResultType.SelectedValue = If(retCfg.RESTCfg.AcceptedReturnFormat, String.Empty)
                ' Selects the radio item by the enum's numeric value as text, the same form the
                ' getter parses back.
                rdlTipoAutenticacao.SelectedValue = CInt(retCfg.RESTCfg.AuthenticationType).ToString()
                txtContent.Text = If(retCfg.RESTCfg.Content, String.Empty)
                txtUrl.Text = If(retCfg.RESTCfg.Url, String.Empty)
                RequestMethod = retCfg.RESTCfg.Method
                RequestContentType = retCfg.RESTCfg.ContentType
                restParameters.Items = retCfg.RESTCfg.Parameters
                restHeaders.Items = retCfg.RESTCfg.Headers
                txtUsuario.Text = retCfg.RESTCfg.UserName
                txtSenha.Text = retCfg.RESTCfg.UserPWD

                serviceOutputs.LoadConfig(retCfg, True)

                ' CheckAuthentication must run first, because for value "4" it binds
                ' ddlCertificates. Only then can the stored thumbprint be selected.
                CheckAuthentication()
                If retCfg.RESTCfg.AuthenticationType = ServiceAuthenticationType.CERT AndAlso Not String.IsNullOrWhiteSpace(retCfg.RESTCfg.Certificate) Then
                    ddlCertificates.SelectedValue = retCfg.RESTCfg.Certificate
                End If
                chkResult.Checked = retCfg.RESTCfg.UseMock
                txtResult.Text = retCfg.RESTCfg.MockReturn
                ' The mock text panel follows the checkbox from the start.
                phMockDef.Visible = chkResult.Checked
            End With
        End Set
    End Property

    ''' <summary>
    ''' Keeps the credential and certificate panels in step with the chosen authentication type.
    ''' </summary>
    Protected Sub rdlTipoAutenticacao_OnSelectedIndexChanged() Handles rdlTipoAutenticacao.SelectedIndexChanged
        CheckAuthentication()
    End Sub

    ''' <summary>
    ''' Only value "1" shows the user and password panel and turns on their required validators, so
    ''' no other type asks for credentials. Value "4" shows and fills the certificate list.
    ''' </summary>
    Private Sub CheckAuthentication()
        Dim selected As Boolean = (rdlTipoAutenticacao.SelectedValue = "1")
        rfvUsuario.Enabled = selected
        rfvSenha.Enabled = selected
        pnlAuthentication.Visible = selected
        If rdlTipoAutenticacao.SelectedValue = "4" Then
            pnlCertificate.Visible = True
            LoadCertificates()
        Else
            pnlCertificate.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Lists the certificates by friendly name, with the thumbprint as the value. The preselection
    ''' reads Configuration, which means the value comes from the current state of the controls.
    ''' </summary>
    Private Sub LoadCertificates()
        ddlCertificates.DataTextField = "FriendlyName"
        ddlCertificates.DataValueField = "Thumbprint"
        ddlCertificates.DataSource = Library.Certificate.GetCertificates
        ddlCertificates.DataBind()
        If Not String.IsNullOrWhiteSpace(Configuration.RESTCfg.Certificate) Then
            ddlCertificates.SelectedValue = Configuration.RESTCfg.Certificate
        End If
    End Sub

#End Region

#Region "Ok/Cancel/Test"
    ''' <summary>
    ''' Saves only when every validator passes, storing the configuration together with the last
    ''' test response, and then closes the editor.
    ''' </summary>
    Protected Sub Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Page.Validate()
        If Page.IsValid Then
            Domain.ServiceModules.Tools.SaveRESTConfig(Configuration, ExecResult)
            CloseAndRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Builds the configuration from the controls and calls the service. Every failure path adds a
    ''' failing CustomValidator with Display None, so the message shows in the page's validation
    ''' summary instead of next to a control.
    ''' </summary>
    Protected Sub Test_Click(sender As Object, e As EventArgs)
        Page.Validate()
        Dim hasResult As Boolean = False
        If Page.IsValid Then
            Dim RESTServiceConf As RESTServiceConfig = Configuration
            Try
                Dim res As ServiceReturn = New RESTServices(RESTServiceConf.RESTCfg).ExecuteService(True)

                ' If no alias was typed, it defaults to the upper-cased result of
                ' Library.Text.ClearString applied to the name.
                If String.IsNullOrWhiteSpace(txtAttachmentAlias.Text) Then
                    txtAttachmentAlias.Text = Library.Text.ClearString(txtName.Text).ToUpper
                End If
                If Not res.IsSuccessStatusCode Then
                    Dim SaveResult As New System.Web.UI.WebControls.CustomValidator()
                    SaveResult.IsValid = False
                    SaveResult.Display = ValidatorDisplay.None
                    SaveResult.Text = ""
                    SaveResult.ErrorMessage = $"Error executing service. HTTP Return Code {res.HttpStatusCode} {vbCrLf} {If(res.ReturnContent, String.Empty)}"
                    Page.Validators.Add(SaveResult)
                Else
                    ' A successful call counts as a result when no return format is expected or
                    ' the body is not empty. For example, the format "application/json" with an
                    ' empty body gives "Expected return not received!".
                    If String.IsNullOrWhiteSpace(RESTServiceConf.RESTCfg.AcceptedReturnFormat) OrElse
                           (Not String.IsNullOrWhiteSpace(res.ReturnContent)) Then
                        ExecResult = res
                        hasResult = True
                    Else
                        Dim SaveResult As New System.Web.UI.WebControls.CustomValidator()
                        SaveResult.IsValid = False
                        SaveResult.Display = ValidatorDisplay.None
                        SaveResult.Text = ""
                        SaveResult.ErrorMessage = "Expected return not received!"
                        Page.Validators.Add(SaveResult)
                        hasResult = False
                    End If
                    ' The attachment option is checked and enabled, and download is offered, only
                    ' when there is a result and a return format was expected.
                    chkaddXML.Checked = hasResult AndAlso Not String.IsNullOrWhiteSpace(RESTServiceConf.RESTCfg.AcceptedReturnFormat)
                    chkaddXML.Enabled = chkaddXML.Checked
                    btnDownload.Visible = chkaddXML.Checked
                End If
            Catch ex As Exception
                Dim SaveResult As New System.Web.UI.WebControls.CustomValidator()
                SaveResult.IsValid = False
                SaveResult.Display = ValidatorDisplay.None
                SaveResult.Text = ""
                SaveResult.ErrorMessage = $"Test error: {vbCrLf}{ex.Message}"
                Page.Validators.Add(SaveResult)
                hasResult = False
            End Try
        End If
        ' Each test resets these settings, so a failed rerun disables OK again. The marker
        ' "RESTAPIOUTPUT" matches the session key and popup window name used by btnDownload_Click.
        phResult.Visible = hasResult
        btnOK.Enabled = hasResult
        hdApiResult.Value = If(hasResult AndAlso Not String.IsNullOrWhiteSpace(Configuration.RESTCfg.AcceptedReturnFormat), "RESTAPIOUTPUT", String.Empty)

    End Sub

    ''' <summary>
    ''' Fails when the custom method item is selected and its text box is blank.
    ''' </summary>
    Protected Sub MethodValidation_ServerValidate(source As Object, args As ServerValidateEventArgs)
        args.IsValid = Not String.IsNullOrWhiteSpace(RequestMethod)
    End Sub
    ''' <summary>
    ''' A content type is required only when there is request content. For example, an empty body
    ''' passes even with a blank custom type.
    ''' </summary>
    Protected Sub ReqTypeValidation_ServerValidate(source As Object, args As ServerValidateEventArgs)
        args.IsValid = (Not String.IsNullOrWhiteSpace(RequestContentType)) OrElse String.IsNullOrWhiteSpace(txtContent.Text)
    End Sub
#End Region

#Region "Test Handling"
    ''' <summary>
    ''' Formats the stored result with the attachment alias and replaces any earlier session entry.
    ''' It then registers a startup script that opens the output page in a window named
    ''' "RESTAPIOUTPUT".
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        If Not String.IsNullOrWhiteSpace(ExecResult.ReturnContent) Then
            Dim alias_id As String = Configuration.AttachmentAlias
            Dim retContent As String = Domain.ServiceModules.Tools.GetReturnXMLContent(ExecResult, txtAttachmentAlias.Text)
            If (Session("RESTAPIOUTPUT") IsNot Nothing) Then
                Session.Remove("RESTAPIOUTPUT")
            End If
            Session.Add("RESTAPIOUTPUT", retContent)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "OpenOutput", "window.open('" + ValdaRex.Management.Settings.AppSettings.Paths.Admin + "WFWorkflow/Modules/OutputXmlContent.aspx', 'RESTAPIOUTPUT', 'toolbar=1 ,status=0, scrollbars=1, width=640, height=480');", True)
        End If
    End Sub

    ''' <summary>
    ''' Shows the mock return editor only while mock use is checked.
    ''' </summary>
    Private Sub chkResult_CheckedChanged(sender As Object, e As EventArgs) Handles chkResult.CheckedChanged
        phMockDef.Visible = chkResult.Checked
    End Sub
#End Region

End Class
End Namespace
