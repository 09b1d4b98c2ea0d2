' Configures a SOAP web-service data source for a form. The user chooses authentication, an
' optional user agent and XML level, and an endpoint. They then load the service's method list,
' pick a method, bind each of its parameters in a grid, and save. The endpoint and any uploaded
' WSDL live in ViewState through ServiceName and WSDLContent, so they survive postbacks.
' GetBaseConfig turns the current control state into connection settings, which are used to list
' methods and parameters and, extended by GetSOAPConfig, to save. Saving first runs the service
' through TestConfig, and the result decides the return-value map that is stored.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports Lorvavex.Forms.Engine.DataSources.SOAPServices
Imports Telerik.Web.UI
Imports DrataVia.Library
Imports DrataVia.AccessManagement
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.UI.FormControl
Imports Lorvavex.Forms.UI.Utils
Imports DrataVia.Globalization

''' <summary>
''' Editor control for one data source of provider type WEBSERVICE; the base class supplies
''' MainEditor, FormConfigInfo, ShowError and GetIdentifier.
''' </summary>
Public Class SOAPServices
    Inherits DataSourceControl

    ' =================================================================== '
    ' Declaração de Controles                                             '
    ' =================================================================== '
    Protected WithEvents lblTitle As Literal
    Protected WithEvents lblDSName As Label
    Protected WithEvents txtDSName As TextBox
    Protected WithEvents vlAlias As RegularExpressionValidator
    Protected WithEvents chkRunAfterSave As CheckBox

    Protected WithEvents lblAuth As Label
    Protected WithEvents rdlTipoAutenticacao As RadioButtonList
    Protected WithEvents pnlAuthentication As Panel
    Protected WithEvents lblAutenticacaoUsuario As Label
    Protected WithEvents rfvUsuario As RequiredFieldValidator
    Protected WithEvents txtSOAPUSR As TextBox
    Protected WithEvents lblAutenticacaoSenha As Label
    Protected WithEvents rfvSenha As RequiredFieldValidator
    Protected WithEvents txtSOAPPWD As TextBox

    Protected WithEvents chkUserAgent As CheckBox
    Protected WithEvents lblConfigurarUserAgent As Label
    Protected WithEvents pnlUserAgent As Panel
    Protected WithEvents lblUserAgent As Label
    Protected WithEvents txtUserAgent As TextBox
    Protected WithEvents pnlToggleNivelXml As Panel
    Protected WithEvents chkNivelXml As CheckBox
    Protected WithEvents lblAlterarNivelXml As Label
    Protected WithEvents pnlNivelXml As Panel
    Protected WithEvents lblNivelXml As Label
    Protected WithEvents txtNivelXml As TextBox

    Protected WithEvents lblUrlWeb As Label
    Protected WithEvents txtServiceURL As TextBox
    Protected WithEvents btnLoadService As Button
    Protected WithEvents pnlUpload As Panel
    Protected WithEvents lblWSDL As Label
    Protected WithEvents btnExcluir As ImageButton
    Protected WithEvents wsdlUpload As RadAsyncUpload
    Protected WithEvents lblMethodsWeb As Label
    Protected WithEvents ddlMethods As DropDownList
    Protected WithEvents phParams As PlaceHolder
    Protected WithEvents lblParams As Label
    Protected WithEvents grdParams As RadGrid
    Protected WithEvents phResultConfig As PlaceHolder
    Protected WithEvents litReturn As Literal
    Protected WithEvents lblResult As Label
    Protected WithEvents txtResult As TextBox


    ' =================================================================== '
    ' Propriedades                                                        '
    ' =================================================================== '

    Public Overrides ReadOnly Property ProviderIdentifier As String
        Get
            ' Stamped into the Provider field of every config built in SaveConfiguration.
            Return "WEBSERVICE"
        End Get
    End Property

    ''' <summary>
    ''' Endpoint committed by LoadServiceMethods; GetBaseConfig reads this value and not
    ''' txtServiceURL, so a URL typed but never loaded is not what gets listed, tested or saved.
    ''' </summary>
    Private Property ServiceName As String
        Get
            Return CStr(Me.ViewState("ServiceName"))
        End Get
        Set(value As String)
            ' StateBag.Add replaces an existing entry, so repeated assignments keep only the
            ' latest value.
            Me.ViewState.Add("ServiceName", value)
        End Set
    End Property

    Private Property WSDLContent As String
        Get
            Return CStr(Me.ViewState("WSDLContent"))
        End Get
        Set(value As String)
            Me.ViewState.Add("WSDLContent", value)
            ' Every assignment, whether from an upload, a restore or a clear, immediately
            ' refreshes the upload and mock-result controls.
            ToggleWSDL()
        End Set
    End Property

    ' =================================================================== '
    ' Carga Inicial                                                       '
    ' =================================================================== '

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Setup runs only on the first request; on postbacks the controls rely on ViewState, so
        ' labels, the placeholder method and the restored config are not rebuilt.
        If Page.IsPostBack = False Then
            TrataRegionalization()
            ' pnlUpload.Visible is decided inside TrataRegionalization, so that call must come
            ' first.
            If pnlUpload.Visible Then
                PrepareAsyncUpload()
            End If
            ' Runs after localization because restoring WSDLContent calls ToggleWSDL, which
            ' depends on pnlUpload.Visible being already set.
            LoadConfiguration()
        End If
    End Sub


    Private Sub TrataRegionalization()
        Me.lblTitle.Text = String.Format(MngGlossary.GetText("configtitle"), MyProvider.Title)

        Me.lblParams.Text = MngGlossary.GetText("params")
        Me.lblDSName.Text = MngGlossary.getText("dsname")
        Me.chkRunAfterSave.Text = MngGlossary.GetText("execaftersave")

        ' Columns are found by unique name, so these names must match the column names in the grid
        ' markup.
        Me.grdParams.Columns.FindByUniqueName("ParamName").HeaderText = MngGlossary.getText("params")
        Me.grdParams.Columns.FindByUniqueName("ParamType").HeaderText = MngGlossary.getText("T79")
        Me.grdParams.Columns.FindByUniqueName("ExecValue").HeaderText = MngGlossary.getText("value")
        Me.grdParams.Columns.FindByUniqueName("TestValue").HeaderText = MngGlossary.getText("testvalue")
        Me.grdParams.Columns.FindByUniqueName("ISREQUIRED").HeaderText = MngGlossary.getText("T29")

        ' Parameters stay hidden until LoadParams binds a real method.
        phParams.Visible = False
        vlAlias.ErrorMessage = MngGlossary.getText("aliasfmt")

        ' Items are addressed by position; CheckAuthentication expects item values "1" and "3" and
        ' index 3, so item order and values must stay aligned.
        Me.rdlTipoAutenticacao.Items(0).Text = MngGlossary.GetText("noauthentication")
        Me.rdlTipoAutenticacao.Items(1).Text = MngGlossary.GetText("basicauthentication")
        Me.rdlTipoAutenticacao.Items(2).Text = MngGlossary.GetText("windowsauthentication")
        Me.rdlTipoAutenticacao.Items(3).Text = MngGlossary.GetText("wsseauthentication")
        Me.lblAutenticacaoUsuario.Text = MngGlossary.getText("user")
        Me.lblAutenticacaoSenha.Text = MngGlossary.getText("password")
        Me.lblUserAgent.Text = MngGlossary.GetText("useragent")
        Me.lblConfigurarUserAgent.Text = MngGlossary.getText("configuraruseragent")
        Me.lblUrlWeb.Text = MngGlossary.GetText("T137")

        Me.lblMethodsWeb.Text = MngGlossary.GetText("T138")


        Me.lblNivelXml.Text = MngGlossary.getText("nivelxml")
        Me.lblAlterarNivelXml.Text = MngGlossary.getText("alterarnivelxml")
        Me.lblAuth.Text = MngGlossary.GetText("usrauth")

        Me.btnLoadService.Text = MngGlossary.getText("loadservice")

        ' Placeholder with an empty value at index 0; the SelectedIndex > 0 and = 0 tests
        ' elsewhere depend on it staying first.
        ddlMethods.Items.Add(New ListItem(MngGlossary.getText("T140"), String.Empty))
        grdParams.MasterTableView.NoMasterRecordsText = MngGlossary.getText("noparams")
        lblResult.Text = MngGlossary.getText("svcreturn")
        litReturn.Text = MngGlossary.getText("svcrettitle")

        ' Only users in the mock-service access list see the WSDL upload and the mock result
        ' section; for everyone else both stay hidden for the life of the page.
        phResultConfig.Visible = DrataVia.AccessManagement.Security.IsInRoles(DrataVia.Library.Services.SOAPServices.GetMockServiceAccessList())
        pnlUpload.Visible = phResultConfig.Visible

        ToggleWSDL()
    End Sub

    ''' <summary>
    ''' Acts only when the upload panel is visible. With no WSDL it shows the uploader and hides the
    ''' delete button and the mock result; with a WSDL it does the reverse.
    ''' </summary>
    Private Sub ToggleWSDL()
        If pnlUpload.Visible Then
            If String.IsNullOrWhiteSpace(WSDLContent) Then
                Me.lblWSDL.Text = MngGlossary.getText("loadwsdl")
                wsdlUpload.Visible = True
                btnExcluir.Visible = False
                phResultConfig.Visible = False
            Else
                Me.lblWSDL.Text = MngGlossary.getText("wsdlloaded")
                btnExcluir.AlternateText = MngGlossary.getText("clearwsdl")
                wsdlUpload.Visible = False
                btnExcluir.Visible = True
                phResultConfig.Visible = True
            End If
        End If
    End Sub

    Private Sub PrepareAsyncUpload()

        wsdlUpload.Localization.Cancel = MngGlossary.getText("cancel")
        wsdlUpload.Localization.Remove = Lorvavex.Forms.Management.MngGlossary.GetText("B9")
        wsdlUpload.Localization.Select = MngGlossary.getText("T78")
        ' Only .xml and .wsdl files are accepted by the uploader.
        wsdlUpload.AllowedFileExtensions = {"xml", "wsdl"}

        ' Temporary and target folders are both the form's folder; wsdlUpload_FileUploaded reads
        ' the file back from TemporaryFolder.
        wsdlUpload.TemporaryFolder = Server.MapPath(FormManagement.GetFormPath(FormConfigInfo.Id, True))
        wsdlUpload.TargetFolder = Server.MapPath(FormManagement.GetFormPath(FormConfigInfo.Id, True))

        ' The size limit applies unless the Lorvavex.RemoveAttachmentSizeLimit setting is true.
        If Not DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.RemoveAttachmentSizeLimit", False) Then
            wsdlUpload.MaxFileSize = Constantes.RadUploadFileMaxSize
        End If

    End Sub

    Private Sub wsdlUpload_FileUploaded(sender As Object, e As FileUploadedEventArgs) Handles wsdlUpload.FileUploaded
        ' Stores the whole file text in ViewState through WSDLContent, which also switches the
        ' panel to the loaded state.
        WSDLContent = Files.ReadFile(System.IO.Path.Combine(wsdlUpload.TemporaryFolder, e.File.FileName), Nothing, Nothing)
    End Sub

    Protected Sub rdlTipoAutenticacao_OnSelectedIndexChanged() Handles rdlTipoAutenticacao.SelectedIndexChanged
        CheckAuthentication()
    End Sub

    Private Sub CheckAuthentication()
        ' Basic ("1") and WSSE ("3") need a user and a password, so the required-field validators
        ' are enabled only then and the other modes can be saved with empty credentials.
        Dim VisibilityValue As Boolean = String.Equals(rdlTipoAutenticacao.SelectedItem.Value, "1") OrElse String.Equals(rdlTipoAutenticacao.SelectedItem.Value, "3")
        rfvUsuario.Enabled = VisibilityValue
        rfvSenha.Enabled = VisibilityValue
        pnlAuthentication.Visible = VisibilityValue
        ' This also drives pnlNivelXml, which CheckXmlLevel sets as well; whichever runs last
        ' decides. In LoadConfiguration, CheckXMLLevel runs later and wins.
        pnlNivelXml.Visible = rdlTipoAutenticacao.SelectedIndex = 3
    End Sub

    Private Sub chkUserAgent_CheckedChanged(sender As Object, e As EventArgs) Handles chkUserAgent.CheckedChanged
        CheckUserAgent()
    End Sub

    Private Sub CheckUserAgent()
        If chkUserAgent.Checked Then
            pnlUserAgent.Visible = True
        Else
            pnlUserAgent.Visible = False
            ' Clearing the text means re-checking starts from an empty user agent; GetBaseConfig
            ' ignores the text while the box is unchecked anyway.
            txtUseragent.Text = String.Empty
        End If
    End Sub

    Private Sub chkNivelXml_CheckedChanged(sender As Object, e As EventArgs) Handles chkNivelXml.CheckedChanged
        CheckXmlLevel()
    End Sub

    Private Sub CheckXmlLevel()
        If chkNivelXml.Checked Then
            pnlNivelXml.Visible = True
        Else
            pnlNivelXml.Visible = False
            ' Resets the level to "0" when unchecked; GetBaseConfig sends XMLLevel only while the
            ' box is checked.
            txtNivelXml.Text = "0"
        End If
    End Sub


    Private Sub btnLoadService_Click(sender As Object, e As EventArgs) Handles btnLoadService.Click
        LoadServiceMethods()
        ' Results shown in the main editor belong to the previous service, so they are cleared
        ' after reloading.
        Me.MainEditor.ClearResults()
    End Sub

    ''' <summary>
    ''' Commits the typed URL as the endpoint, then asks the library for the method names. On an
    ''' exception it logs the error; names gathered before the failure are still listed after the
    ''' placeholder.
    ''' </summary>
    Private Sub LoadServiceMethods()
        ServiceName = txtServiceURL.Text

        ddlMethods.Items.Clear()
        Dim items As New List(Of System.Web.UI.WebControls.ListItem)
        Try
            Dim srv As New DrataVia.Library.Services.SOAPServices(GetBaseConfig())
            For Each meth As String In srv.Methods
                items.Add(New System.Web.UI.WebControls.ListItem(meth, meth))
            Next
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Errors, "DataSources.SOAP", ex.ToString, EventCodes.errtreat1, Nothing)
        End Try
        ddlMethods.Items.Add(New ListItem(MngGlossary.GetText("T140"), String.Empty))
        ' Placeholder is added first and the methods are then sorted by text, so index 0 is always
        ' the placeholder; the Select is an identity projection.
        ddlMethods.Items.AddRange(items.Select(Function(i) i).OrderBy(Function(i) i.Text).ToArray)
    End Sub

    Private Sub ddlMethods_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlMethods.SelectedIndexChanged
        LoadMethodParams()
    End Sub

    Private Sub LoadMethodParams()
        LoadParams()
        Me.MainEditor.ClearResults()

        ' Fills the name from the method only when the name is empty and a real method is picked,
        ' so a name the user typed is kept.
        If String.IsNullOrWhiteSpace(txtDSName.Text) AndAlso ddlMethods.SelectedIndex > 0 Then
            txtDSName.Text = ddlMethods.SelectedItem.Text
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh service object from the current base config and lists the chosen method's
    ''' parameters as a name-to-Type map. A method with {"id": Int32} binds one row showing id and
    ''' System.Int32 with empty values. The grid is shown even with zero rows, so
    ''' NoMasterRecordsText appears; with the placeholder picked, the grid is neither rebound nor
    ''' shown.
    ''' </summary>
    Private Sub LoadParams()
        phParams.Visible = False
        If ddlMethods.SelectedIndex > 0 Then
            Dim results As Dictionary(Of String, Type) = (New DrataVia.Library.Services.SOAPServices(GetBaseConfig)).ListParameters(ddlMethods.SelectedValue)
            Dim resultList As New List(Of DrataVia.Library.Services.ServiceParameter)
            If results IsNot Nothing AndAlso results.Any Then
                For Each res As KeyValuePair(Of String, Type) In results
                    resultList.Add(New DrataVia.Library.Services.ServiceParameter With {.ParameterName = res.Key,
                                                                                              .ParameterType = res.Value,
                                                                                              .ParameterValue = "",
                                                                                              .TestValue = ""})
                Next
            End If
            grdParams.DataSource = resultList
            grdParams.DataBind()
            phParams.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Fires only during DataBind in LoadParams. Header, footer and other item types are skipped
    ''' because they carry no ServiceParameter.
    ''' </summary>
    Private Sub grdParams_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles grdParams.ItemDataBound
        If e.Item.ItemType = GridItemType.Item OrElse e.Item.ItemType = GridItemType.AlternatingItem Then
            Dim data As DrataVia.Library.Services.ServiceParameter = CType(e.Item.DataItem, DrataVia.Library.Services.ServiceParameter)
            CType(e.Item.FindControl("lblParamName"), Label).Text = data.ParameterName
            CType(e.Item.FindControl("lblParamType"), Label).Text = data.ParameterType.ToString
            Dim ctlValue As ServerControls.FormsFieldsPicker = CType(e.Item.FindControl("fpkExecValue"), ServerControls.FormsFieldsPicker)
            ctlValue.FormId = FormConfigInfo.Id
            ' The field picker's after-save option follows chkRunAfterSave as it stands at bind
            ' time; GetSOAPConfig and LoadConfiguration apply it again before reading or writing
            ' values.
            ctlValue.IncludeAfterSave = chkRunAfterSave.Checked
            ctlValue.Value = data.ParameterValue
            ' LoadParams never sets IsRequired, so freshly bound rows show the ServiceParameter
            ' default.
            CType(e.Item.FindControl("chkRequired"), CheckBox).Checked = data.IsRequired
            CType(e.Item.FindControl("txtTestValue"), TextBox).Text = data.TestValue
        End If

    End Sub

    ''' <summary>
    ''' Returns True only after the config has validated, executed successfully in TestConfig and
    ''' been stored. Every failure path shows an error or returns early without saving.
    ''' </summary>
    Public Overrides Function SaveConfiguration() As Boolean

        Try
            ' Index 0 is the placeholder, so no real method has been chosen.
            If ddlMethods.SelectedIndex = 0 Then
                ShowError("@errmethod")
                Return False
            End If

            If String.IsNullOrWhiteSpace(txtDSName.Text) Then
                txtDSName.Text = $"{ddlMethods.SelectedItem.Text}"
            End If

            ' An empty identifier stops the save here without any further message from this
            ' method.
            Dim Identifier As String = GetIdentifier(txtDSName)
            If String.IsNullOrWhiteSpace(Identifier) Then
                Return False
            End If

            ' ReturnValues starts as Nothing and is filled by TestConfig through its ByRef
            ' parameter before saving.
            Dim config As New SOAPServiceConfig With {
                    .Identifier = Identifier,
                    .Provider = ProviderIdentifier,
                    .SOAPConfig = GetSOAPConfig(),
                    .ReturnValues = Nothing,
                    .Title = txtDSName.Text,
                    .RunAfterSave = chkRunAfterSave.Checked}

            ' The mock section is visible only to users in the mock access list who have a loaded
            ' WSDL, since ToggleWSDL hides it otherwise. UseMock follows whether a WSDL is
            ' present, and a mock requires a non-empty return text.
            If phResultConfig.Visible Then
                config.SOAPConfig.UseMock = Not String.IsNullOrWhiteSpace(WSDLContent)
                If config.SOAPConfig.UseMock Then
                    If String.IsNullOrWhiteSpace(txtResult.Text) Then
                        ShowError($"{MngGlossary.GetText("svcresultmissing")}!")
                        Return False
                    Else
                        config.SOAPConfig.MockReturn = txtResult.Text
                    End If
                End If
            End If

            ' The service is executed with the exact config about to be saved, mocked or not; a
            ' failed call aborts the save.
            If Not TestConfig(config) Then
                Return False
            End If

            FormControl.SaveDataSource(config)

            Return True

        Catch ex As Exception
            ' Any exception shows a generic error, logs the details and falls through to Return
            ' False.
            ShowError($"{MngGlossary.GetText("E4")}!")
            DrataVia.Monitoring.Events.Raise(EventTypes.Errors, "SelbeRa.SOAPServices.SaveConfiguration", ex.ToString, EventCodes.errtreat1, Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Connection settings come from live control state, with the endpoint taken from ServiceName
    ''' in ViewState. The authentication value is the radio value converted to Short, so item values
    ''' must be numeric. UserAgent and XMLLevel are set only while their boxes are checked.
    ''' </summary>
    Private Function GetBaseConfig() As DrataVia.Library.Services.SOAPConfiguration
        Dim baseConfig As New DrataVia.Library.Services.SOAPConfiguration With {.Endpoint = ServiceName,
                                                                                      .Identifier = "FORMWS",
                                                                                      .Title = "Form WebService",
                                                                                      .AuthenticationType = CShort(CInt(rdlTipoAutenticacao.SelectedValue)),
                                                                                      .WSDLContent = WSDLContent}
        If chkUserAgent.Checked Then
            baseConfig.UserAgent = txtUserAgent.Text
        End If
        If chkNivelXml.Checked Then
            baseConfig.XMLLevel = txtNivelXml.Text
        End If
        ' Basic and WSSE authentication (values "1" and "3") get credentials attached here.
        If baseConfig.AuthenticationType = DrataVia.Library.Services.ServiceAuthenticationType.Basic OrElse String.Equals(rdlTipoAutenticacao.SelectedValue, "3") Then
            baseConfig.SetCredentials(txtSOAPUSR.Text, txtSOAPPWD.Text)
        End If
        Return baseConfig
    End Function

    ''' <summary>
    ''' Adds the selected method and, when the grid has rows, one parameter per row read back from
    ''' the row's controls. With no rows, Parameters is left as GetBaseConfig produced it.
    ''' </summary>
    Private Function GetSOAPConfig() As DrataVia.Library.Services.SOAPConfiguration
        Dim svcConfig As DrataVia.Library.Services.SOAPConfiguration = GetBaseConfig()
        svcConfig.MethodName = ddlMethods.SelectedValue

        If grdParams.MasterTableView.Items.Count > 0 Then
            Dim paramList As New List(Of DrataVia.Library.Services.ServiceParameter)
            For Each itm As GridDataItem In grdParams.MasterTableView.Items
                Dim param As New DrataVia.Library.Services.ServiceParameter
                Dim paramName As Label = CType(itm.FindControl("lblParamName"), Label)
                param.ParameterName = paramName.Text

                Dim paramValue As ServerControls.FormsFieldsPicker = CType(itm.FindControl("fpkExecValue"), ServerControls.FormsFieldsPicker)
                ' The after-save option is reapplied from the current checkbox before the value is
                ' read, so the value reflects the checkbox state at save time.
                paramValue.IncludeAfterSave = chkRunAfterSave.Checked
                param.ParameterValue = paramValue.Value

                Dim testValue As TextBox = CType(itm.FindControl("txtTestValue"), TextBox)
                param.TestValue = testValue.Text

                Dim required As CheckBox = CType(itm.FindControl("chkRequired"), CheckBox)
                param.IsRequired = required.Checked

                paramList.Add(param)
            Next
            svcConfig.Parameters = paramList
        End If

        Return svcConfig
    End Function

    ''' <summary>
    ''' Executes the configured service once. On success it builds the list of values a form can
    ''' read from the return; on failure it shows the HTTP status code and leaves
    ''' config.ReturnValues unchanged.
    ''' </summary>
    Private Function TestConfig(ByRef config As SOAPServiceConfig) As Boolean
        Dim returns As New List(Of DataSourceReturn)
        Dim result As DrataVia.Library.Services.ServiceReturn = New DrataVia.Library.Services.SOAPServices(config.SOAPConfig).ExecuteService(True)
        If result.IsSuccessStatusCode Then
            ' For an object return, each entry from GetPropertyList becomes one return value whose
            ' access path is the key.
            If DrataVia.Library.Objects.IsObjectType(result.ReturnContent.GetType) Then
                Dim props As Dictionary(Of String, Type) = DrataVia.Library.Objects.GetPropertyList(result.ReturnContent)
                For Each item As String In props.Keys
                    Dim dRet As New DataSourceReturn With {.AccessPath = item,
                                                           .ValueType = GetPropertyTypeText(props(item)),
                                                           .Name = GetPropertyName(item)
                                                           }
                    ' Names collide when GetPropertyName gives the same name for more than one
                    ' key. For example, if two keys both yield "Name", the count is 2 and both
                    ' entries use their full key as the name, keeping them distinct.
                    If props.Keys.Where(Function(p) GetPropertyName(p).Equals(GetPropertyName(item))).Select(Function(p) GetPropertyName(p)).Count > 1 Then
                        dRet.Name = dRet.AccessPath
                    End If
                    returns.Add(dRet)
                Next
            Else
                ' A non-object return becomes a single value with access path ".", which refers to
                ' the whole return.
                returns.Add(New DataSourceReturn With {.Name = MngGlossary.GetText("result"), .AccessPath = ".", .ValueType = GetPropertyTypeText(result.ReturnContent.GetType)})
            End If
        Else
            ShowError(String.Format(MngGlossary.getText("errserviceexec"), result.HttpStatusCode))
            Return False
        End If

        config.ReturnValues = returns

        Return True
    End Function

    ''' <summary>
    ''' Restores a saved config into the controls. Order matters: authentication, credentials, WSDL,
    ''' user agent, XML level and ServiceName must be set before LoadServiceMethods calls the
    ''' service. The method must be selected before LoadParams, and the grid rows must exist before
    ''' saved parameter values are written into them.
    ''' </summary>
    Private Sub LoadConfiguration()
        If FormControl.CurrentDataSource IsNot Nothing Then

            Dim conf As SOAPServiceConfig = CType(FormControl.CurrentDataSource, SOAPServiceConfig)

            txtDSName.Text = conf.Title
            chkRunAfterSave.Checked = conf.RunAfterSave

            ' A saved authentication type with no matching item leaves the default selection in
            ' place.
            If Not rdlTipoAutenticacao.Items.FindByValue(CInt(conf.SOAPConfig.AuthenticationType).ToString) Is Nothing Then
                rdlTipoAutenticacao.ClearSelection()
                rdlTipoAutenticacao.Items.FindByValue(CInt(conf.SOAPConfig.AuthenticationType).ToString).Selected = True
            End If
            CheckAuthentication()

            ' Credentials are restored only for types that show the credential panel, which are
            ' Basic and WSSE.
            If pnlAuthentication.Visible Then
                txtSOAPUSR.Text = conf.SOAPConfig.UserName
                txtSOAPPWD.Text = conf.SOAPConfig.UserPWD
            End If

            ' This assignment runs ToggleWSDL, which switches the upload panel and the mock
            ' section to match.
            WSDLContent = conf.SOAPConfig.WSDLContent
            txtResult.Text = conf.SOAPConfig.MockReturn

            chkUserAgent.Checked = Not String.IsNullOrWhiteSpace(conf.SOAPConfig.UserAgent)
            If chkUserAgent.Checked Then
                txtUserAgent.Text = conf.SOAPConfig.UserAgent
            End If

            chkNivelXml.Checked = Not String.IsNullOrWhiteSpace(conf.SOAPConfig.XMLLevel)
            If chkNivelXml.Checked Then
                txtNivelXml.Text = conf.SOAPConfig.XMLLevel
            End If

            ServiceName = conf.SOAPConfig.Url
            txtServiceURL.Text = ServiceName
            CheckUserAgent()
            CheckXMLLevel()
            LoadServiceMethods()
            ' The saved method is reselected only if the service still lists it. Otherwise the
            ' placeholder stays and LoadParams binds nothing.
            If Not ddlMethods.Items.FindByValue(conf.SOAPConfig.MethodName) Is Nothing Then
                ddlMethods.ClearSelection()
                ddlMethods.Items.FindByValue(conf.SOAPConfig.MethodName).Selected = True
            End If

            LoadParams()

            If grdParams.MasterTableView.Items.Count > 0 Then

                If conf.SOAPConfig?.Parameters IsNot Nothing Then
                    Dim retLst As New List(Of DrataVia.Library.Services.ServiceParameter)
                    For Each itm As GridDataItem In grdParams.MasterTableView.Items
                        Dim paramName As Label = CType(itm.FindControl("lblParamName"), Label)
                        ' Saved parameters are matched to grid rows by name, ignoring case, with
                        ' the first match used. Rows without a match keep their empty defaults,
                        ' and saved parameters the method no longer has are dropped.
                        Dim param As DrataVia.Library.Services.ServiceParameter = conf.SOAPConfig.Parameters.Where(Function(p) p.ParameterName.Equals(paramName.Text, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p).FirstOrDefault
                        If param IsNot Nothing Then
                            Dim paramValue As ServerControls.FormsFieldsPicker = CType(itm.FindControl("fpkExecValue"), ServerControls.FormsFieldsPicker)
                            paramValue.IncludeAfterSave = chkRunAfterSave.Checked
                            paramValue.Value = param.ParameterValue
                            Dim testValue As TextBox = CType(itm.FindControl("txtTestValue"), TextBox)
                            testValue.Text = param.TestValue
                            CType(itm.FindControl("chkRequired"), CheckBox).Checked = param.IsRequired
                        End If
                    Next
                End If

            End If


        End If
    End Sub

    ''' <summary>
    ''' Clearing the WSDL runs ToggleWSDL, which brings back the uploader and hides the mock
    ''' section. The method list is reset to the placeholder, so the service must be reloaded before
    ''' a method can be saved again. ServiceName is kept.
    ''' </summary>
    Private Sub btnExcluir_Click(sender As Object, e As ImageClickEventArgs) Handles btnExcluir.Click
        WSDLContent = String.Empty
        ddlMethods.Items.Clear()
        ddlMethods.Items.Add(New ListItem(MngGlossary.GetText("T140"), String.Empty))
        phParams.Visible = False
    End Sub

End Class
