' Edits the configuration of a workflow activity that calls a SOAP web service. On the first
' request the page localizes its controls, locks the name when a deadline id is set, and copies
' the activity's saved SOAP configuration into the controls. Checking the URL builds a base
' configuration, lists the service's methods in a drop-down and then the chosen method's
' parameters in a repeater. Testing reads every control back into a configuration, runs it, and
' derives an attachment definition XML from the returned type description. Saving requires a
' successful test since the last change and stores the configuration with an optional XML
' attachment. State between postbacks lives in view state: the current configuration, WSDL text,
' password, test flag, last result, alias and attachment format.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Linq
Imports ExcelDataReader.Log
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Library.Services
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects.ServiceModules
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Configuration
Imports DrataVia.WFWorkflow.Services.UI
Imports RadWindow = Telerik.Web.UI.RadWindow

Namespace WFWorkflow.Modules.UI
Partial Public Class WebService1
    Inherits ComponentEditorFactory

#Region " Regionalizaчуo "


    ''' <summary>
    ''' Returns a constant identifier for this editor; it does not depend on any page or request
    ''' state.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "E8588324-A835-408D-A85B-41803920A1E2"
        End Get
    End Property

#End Region

#Region " Viewstate Members "

    ''' <summary>
    ''' Defaults to False when nothing is stored. btnTestWeb_Click sets it only on a successful
    ''' call, HideParamsPanel clears it, and btnOk_Click refuses to save while it is False.
    ''' </summary>
    Private Property IsTested As Boolean
        Get
            If ViewState("IsTested") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("IsTested"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("IsTested", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the attachment definition XML built by the last successful test; GetFileFormat later
    ''' renames its root and source paths to the alias being saved.
    ''' </summary>
    Private Property FileFormat As String
        Get
            Return CStr(ViewState("FileFormat"))
        End Get
        Set(value As String)
            ViewState.Add("FileFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' Keeps the stored password so the user can leave the password box empty on later postbacks;
    ''' GetPassword falls back to it. Page_Load asks for view-state encryption on every request,
    ''' which covers this value.
    ''' </summary>
    Private Property AuthenticationPassword As String
        Get

            Return CStr(ViewState("AuthenticationPassword"))
        End Get
        Set(value As String)
            ViewState.Add("AuthenticationPassword", value)
        End Set
    End Property


    ''' <summary>
    ''' XML produced by the last test, either the error document or the formatted result;
    ''' btnDownload_Click shows it.
    ''' </summary>
    Private Property ExecResult As String
        Get
            Return CStr(ViewState("ExecResult"))
        End Get
        Set(value As String)
            ViewState.Add("ExecResult", value)
        End Set
    End Property

    ''' <summary>
    ''' Root element name used in ExecResult; btnDownload_Click compares the alias box with it to
    ''' decide whether the tags must be renamed.
    ''' </summary>
    Private Property AttAlias As String
        Get
            Return CStr(ViewState("AttAlias"))
        End Get
        Set(value As String)
            ViewState.Add("AttAlias", value)
        End Set
    End Property

    ''' <summary>
    ''' Configuration shared by LoadMethods, ddlMethod_SelectedIndexChanged and LoadWSParams. Its
    ''' Parameters list is a cache that stays until the method changes, and storing it in view state
    ''' requires the type to be serializable.
    ''' </summary>
    Private Property CurrentSOAPConfig As SOAPConfiguration
        Get
            If ViewState("CurrentSOAPConfig") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("CurrentSOAPConfig"), SOAPConfiguration)
            End If
        End Get
        Set(value As SOAPConfiguration)
            ViewState.Add("CurrentSOAPConfig", value)
        End Set
    End Property


    <Serializable>
    Private Structure LoadedValues
        ''' <summary>
        ''' URL Do Webservice
        ''' </summary>
        ''' <remarks></remarks>
        Public EndPoint As String

        ''' <summary>
        ''' Mťtodo selecionado do webservice
        ''' </summary>
        ''' <remarks></remarks>
        Public MethodName As String

        ''' <summary>
        ''' Parтmetros enviados. Serao armazenados como um dictionary
        ''' </summary>
        ''' <remarks></remarks>
        Public Params As String

    End Structure

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Tests if Page is PostBack and load actual configuration if not
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Requested on every request, before the page saves view state that may hold the password.
        Page.RegisterRequiresViewStateEncryption()
        ' TrataRegionalization must run before LoadItem because it sets pnlUpload.Visible, and
        ' ToggleWSDL (called when LoadItem assigns WSDLContent) does nothing while that panel is
        ' hidden.
        If Not Page.IsPostBack Then
            TrataRegionalization()
            TrataPrazos()
            LoadItem() 'subprograma que carrega a atividade pela ID
        Else
            ' A newly typed password replaces the stored one, while an empty box keeps the stored
            ' password.
            If Not String.IsNullOrEmpty(txtSenha.Text) Then
                Me.AuthenticationPassword = txtSenha.Text
            End If
            ' Once any password is stored, the required-field check on the password box is
            ' switched off so it need not be retyped.
            If Not String.IsNullOrEmpty(Me.AuthenticationPassword) Then
                rfvSenha.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills labels, buttons and validator messages from the glossary and decides which upload and
    ''' mock-result parts are visible for the current user.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblnome.Text = MngGlossary.GetText("name")
        lblMethodName.Text = MngGlossary.GetText("method")
        lblUrl.Text = "URL"
        btnCheckUrl.Text = MngGlossary.GetText("loadwsdl")
        btnOk.Text = "OK"
        btnOk.Enabled = False
        btnCancel.Value = MngGlossary.GetText("cancel")
        btnCancel.Attributes.Add("onClick", "CancelEdit();")

        rfvName.ErrorMessage = Globalization.Glossary.GetText("rfvname", Nothing)

        rfvUrl.ErrorMessage = Globalization.Glossary.GetText("rfvurl", Nothing)
        rexUrl.ErrorMessage = MngGlossary.GetText("errurlincorrectformat")

        litResult.Text = MngGlossary.GetText("resultoutputs")


        lblParams.Text = MngGlossary.GetText("param")
        lblRun.Text = MngGlossary.GetText("exec")
        lblTest.Text = MngGlossary.GetText("test")
        lblParamsType.Text = MngGlossary.GetText("type")
        btnTestWeb.Text = MngGlossary.GetText("testwebservice")
        chkaddXML.Text = MngGlossary.GetText("addattachment")
        litAttAlias.Text = MngGlossary.GetText("attalias")
        btnDownload.Text = MngGlossary.GetText("showtestres")
        vlAlias.ErrorMessage = MngGlossary.GetText("erralias")

        lblAutenticacaoWS.Text = MngGlossary.GetText("auth")
        lblAutenticacaoUsuario.Text = MngGlossary.GetText("user")
        lblAutenticacaoSenha.Text = MngGlossary.GetText("password")
        ' The radio list must hold exactly four items in this order. Index 3 is also tested
        ' elsewhere to switch on the WS-Security behaviour (editable parameter names and the XML
        ' toggle panel).
        rdlTipoAutenticacao.Items(0).Text = MngGlossary.GetText("noauthentication")
        rdlTipoAutenticacao.Items(1).Text = MngGlossary.GetText("basicauthentication")
        rdlTipoAutenticacao.Items(2).Text = MngGlossary.GetText("windowsauthentication")
        rdlTipoAutenticacao.Items(3).Text = MngGlossary.GetText("wsseauthentication")

        lblUserAgent.Text = MngGlossary.GetText("useragent")
        lblConfigurarUserAgent.Text = MngGlossary.GetText("configuraruseragent")

        lblNivelXml.Text = MngGlossary.GetText("nivelxml")
        lblAlterarNivelXml.Text = MngGlossary.GetText("alterarnivelxml")

        litReturn.Text = MngGlossary.GetText("result")
        lblResult.Text = MngGlossary.GetText("content")

        ' The WSDL upload and mock-result parts appear only for users in the mock-service access
        ' roles. The result placeholder starts out following that panel, and ToggleWSDL may hide
        ' it again.
        pnlUpload.Visible = AccessManagement.Security.IsInRoles(SOAPServices.GetMockServiceAccessList())
        phResultConfig.Visible = Me.pnlUpload.Visible

        ToggleWSDL()
        PrepareAsyncUpload()

    End Sub

    ''' <summary>
    ''' Acts only while the upload panel is visible. Without WSDL text it shows the uploader and
    ''' hides the clear button and result area; with WSDL text it does the reverse. Because the
    ''' WSDLContent setter calls it, every assignment refreshes these controls.
    ''' </summary>
    Private Sub ToggleWSDL()

        If pnlUpload.Visible Then
            If String.IsNullOrWhiteSpace(WSDLContent) Then
                lblWSDL.Text = MngGlossary.GetText("loadwsdl")
                wsdlUpload.Visible = True
                btnExcluir.Visible = False
                phResultConfig.Visible = False
            Else
                lblWSDL.Text = MngGlossary.GetText("wsdlloaded")
                btnExcluir.AlternateText = MngGlossary.GetText("clearwsdl")
                wsdlUpload.Visible = False
                btnExcluir.Visible = True
                phResultConfig.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the upload control's texts and allowed extensions, makes sure the process admin folder
    ''' exists on disk, and uses that folder as both the temporary and the target folder.
    ''' </summary>
    Private Sub PrepareAsyncUpload()

        wsdlUpload.Localization.Cancel = MngGlossary.GetText("cancel")
        wsdlUpload.Localization.Remove = MngGlossary.GetText("B9")
        wsdlUpload.Localization.Select = MngGlossary.GetText("T78")
        wsdlUpload.AllowedFileExtensions = {"xml", "wsdl"}

        Dim adminPath = Services.Processo.GetAdminPath(Services.Processo.GetInfo(ProcessId), False)
        Folders.Create(Server.MapPath(adminPath), Nothing)

        ' Builds an application-relative path. For example, an admin path of "/adm/7" gives
        ' "~/adm/7/", which Server.MapPath later resolves in wsdlUpload_FileUploaded.
        wsdlUpload.TemporaryFolder = String.Format("~{0}/", adminPath)
        wsdlUpload.TargetFolder = String.Format("~{0}/", adminPath)
    End Sub

    ''' <summary>
    ''' Value for the WsdlContent in the ViewState
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property WSDLContent As String
        Get
            Return CStr(ViewState("WSDLContent"))
        End Get
        Set(value As String)
            ' Storing the text also refreshes the upload controls through ToggleWSDL.
            ViewState.Add("WSDLContent", value)
            ToggleWSDL()
        End Set
    End Property

    ''' <summary>
    ''' Path.GetFileName keeps only the file-name part of the client-supplied name before it is
    ''' joined to the mapped temporary folder. The file's text becomes WSDLContent, which switches
    ''' the panel to the "loaded" state.
    ''' </summary>
    Private Sub wsdlUpload_FileUploaded(sender As Object, e As Telerik.Web.UI.FileUploadedEventArgs) Handles wsdlUpload.FileUploaded
        Dim uploadedFile = Path.Combine(Server.MapPath(Me.wsdlUpload.TemporaryFolder), Path.GetFileName(e.File.FileName))

        Me.WSDLContent = Files.ReadFile(uploadedFile, Nothing, Nothing)
    End Sub

    Private Sub TrataPrazos()
        ' A deadline id of 1 or more locks the activity name; OnPreRender also hides the result
        ' area in that case.
        If Me.PrazoId >= 1 Then
            Me.txtnome.Enabled = False
        End If
    End Sub

#End Region

#Region " Authentication "

    Protected Sub rdlTipoAutenticacao_OnSelectedIndexChanged() Handles rdlTipoAutenticacao.SelectedIndexChanged
        CheckAuthentication()
    End Sub

    ''' <summary>
    ''' The values "1" and "3" show the credential panel and require a user name. The password is
    ''' required only when none is stored. For example, choosing "3" with a stored password enables
    ''' the user check and leaves the password check off.
    ''' </summary>
    Private Sub CheckAuthentication()
        Dim showCredentials = (String.Equals(Me.rdlTipoAutenticacao.SelectedItem.Value, "1")) OrElse (String.Equals(Me.rdlTipoAutenticacao.SelectedItem.Value, "3"))
        rfvUsuario.Enabled = showCredentials
        rfvSenha.Enabled = showCredentials AndAlso String.IsNullOrEmpty(Me.AuthenticationPassword)
        pnlAuthentication.Visible = showCredentials
    End Sub

    ''' <summary>
    ''' A non-blank typed password wins; otherwise the password kept in view state is used.
    ''' </summary>
    Private Function GetPassword() As String
        If String.IsNullOrWhiteSpace(Me.txtSenha.Text) Then
            Return Me.AuthenticationPassword
        Else
            Return Me.txtSenha.Text
        End If
    End Function




#End Region

#Region " Load Item "


    ''' <summary>
    ''' Loads the activity by ItemId, shows its name and, when a SOAP configuration is saved for it,
    ''' copies every setting into the controls before listing methods and parameters.
    ''' </summary>
    Private Sub LoadItem()

        Dim itemCfg As Atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

        If itemCfg Is Nothing OrElse itemCfg.Id < 1 Then
            CancelWindow()
        End If

        Me.txtnome.Text = itemCfg.Nome

        Dim serviceConfig As SOAPServiceConfig = ServiceModules.Tools.GetSOAPConfig(itemCfg)

        If serviceConfig IsNot Nothing Then

            ' Assigned first so ToggleWSDL shows the right upload state before the other controls
            ' are filled.
            Me.WSDLContent = serviceConfig.SOAPCfg.WSDLContent
            Me.txtUrl.Text = serviceConfig.SOAPCfg.Url

            txtAttachmentAlias.Text = serviceConfig.AttAlias

            ' The numeric authentication type is turned into text so it matches the radio list's
            ' item values.
            Me.rdlTipoAutenticacao.SelectedValue = CInt(serviceConfig.SOAPCfg.AuthenticationType).ToString()
            Me.txtUsuario.Text = serviceConfig.SOAPCfg.UserName
            ' The saved password goes only into view state and never into the text box.
            Me.AuthenticationPassword = serviceConfig.SOAPCfg.UserPWD

            Me.txtNivelXml.Text = serviceConfig.SOAPCfg.XMLLevel
            Me.chkUserAgent.Checked = Not String.IsNullOrWhiteSpace(serviceConfig.SOAPCfg.UserAgent)
            Me.pnlUserAgent.Visible = Me.chkUserAgent.Checked
            Me.txtUserAgent.Text = serviceConfig.SOAPCfg.UserAgent

            chkaddXML.Checked = serviceConfig.SOAPCfg.ReturnAsXML
            ' An XML level of "0" means the option is off; chkNivelXml_CheckedChanged writes "0"
            ' when it is unchecked, keeping both sides consistent.
            chkNivelXml.Checked = (Not serviceConfig.SOAPCfg.XMLLevel = "0")
            Me.pnlNivelXml.Visible = Me.chkNivelXml.Checked
            Me.pnlToggleXml.Visible = (Me.rdlTipoAutenticacao.SelectedIndex = 3)

            CheckAuthentication()

            ' Must be set before LoadMethods, which reads it. Its saved MethodName preselects the
            ' drop-down, and its saved Parameters keep their stored values because LoadWSParams
            ' reuses them.
            Me.CurrentSOAPConfig = serviceConfig.SOAPCfg

            ' With a mock in use, the saved mock answer is shown so a new test can return it
            ' again.
            If serviceConfig.SOAPCfg.UseMock Then
                txtResult.Text = serviceConfig.SOAPCfg.MockReturn
            End If

            LoadMethods()

            Me.serviceOutputs.LoadConfig(serviceConfig, False)

        End If
    End Sub

    Protected Sub btnCheckUrl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCheckUrl.Click
        If txtUrl.Text.StartsWith("http://") OrElse txtUrl.Text.StartsWith("https://") Then
            Me.CurrentSOAPConfig = Me.GetSOAPBaseConfig
            LoadMethods()
        Else
            HideMethodsPanel()
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errurlincorrectformat") & "');", True)
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared connection part of the configuration from the controls. User agent and XML
    ''' level are taken only while their panels are visible, so hidden values are ignored.
    ''' </summary>
    Private Function GetSOAPBaseConfig() As SOAPConfiguration
        ' Worked example: ItemId 42 gives the identifier "LORVAVEX_SOAP_ATV_42".
        Dim baseConfig As SOAPConfiguration = New SOAPConfiguration() With {
                                                .Identifier = String.Format("LORVAVEX_SOAP_ATV_{0}", Me.ItemId),
                                                .Description = "Workflow SOAP Service",
                                                .Title = txtnome.Text,
                                                .Endpoint = txtUrl.Text,
                                                .AuthenticationType = CShort(rdlTipoAutenticacao.SelectedValue),
                                                .WSDLContent = Me.WSDLContent
                                            }

        If pnlUserAgent.Visible Then
            baseConfig.UserAgent = Me.txtUserAgent.Text
        End If

        If pnlNivelXml.Visible Then
            baseConfig.XMLLevel = txtNivelXml.Text
        End If

        ' Basic and WS-Security (item value "3") pass the user and password into the configuration here.
        If baseConfig.AuthenticationType = ServiceAuthenticationType.Basic OrElse String.Equals(Me.rdlTipoAutenticacao.SelectedValue, "3") Then
            baseConfig.SetCredentials(Me.txtUsuario.Text, Me.GetPassword())
        End If

        Return baseConfig
    End Function

#End Region

#Region " WSDL Methods "

    Private Sub LoadMethods()
        Try
            ' Panels are hidden first, so any early exit or failure below leaves no stale method
            ' or parameter controls on screen.
            HideMethodsPanel()

            If String.IsNullOrWhiteSpace(txtUrl.Text.Replace("https://", String.Empty).Replace("http://", String.Empty)) OrElse (Me.CurrentSOAPConfig Is Nothing) Then
                Exit Sub
            End If

            Dim wsServices As SOAPServices = New SOAPServices(Me.CurrentSOAPConfig)

            ' When the service reports no methods, the user gets the not-found alert and the
            ' methods row stays hidden.
            If Not wsServices.Methods?.Any() Then
                Page.ClientScript.RegisterStartupScript(GetType(String), "Error", String.Format("alert('{0}!')", MngGlossary.GetText("webmethodnotfound")), True)
                Exit Sub
            End If

            ddlMethod.Items.Clear()
            ' Index 0 is always this empty placeholder; LoadWSParams treats any index below 1 as
            ' "no method selected".
            ddlMethod.Items.Add(New ListItem(MngGlossary.GetText("selectmethod"), String.Empty))

            ' Normalised to an empty string so the comparison below cannot fail; the match against
            ' each listed method is exact and case-sensitive.
            If CurrentSOAPConfig.MethodName Is Nothing Then
                CurrentSOAPConfig.MethodName = String.Empty
            End If

            For Each currentMethod As String In wsServices.Methods
                If CurrentSOAPConfig.MethodName.Equals(currentMethod) Then
                    ddlMethod.Items.Add(New ListItem(currentMethod, currentMethod) With {.Selected = True})
                Else
                    ddlMethod.Items.Add(New ListItem(currentMethod, currentMethod))
                End If
            Next

            trMethods.Visible = True

            ' Loads the parameters for the method preselected above, if there is one.
            LoadWSParams()
        Catch ex As Exception
            ' Any error while reading the service shows the same not-found alert and is recorded
            ' as a critical event.
            Page.ClientScript.RegisterStartupScript(GetType(String), "Error", String.Format("alert('{0}!')", MngGlossary.GetText("webmethodnotfound")), True)
            Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "UI.WebService.aspx.LoadMethodsCombo()", ex.ToString(), EventCodes.WF_WorkflowStructureError_107000, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the method row and, through HideParamsPanel, resets the test state. The XML level
    ''' panel keeps following its checkbox.
    ''' </summary>
    Private Sub HideMethodsPanel()
        trMethods.Visible = False
        Me.pnlNivelXml.Visible = Me.chkNivelXml.Checked
        Me.pnlToggleXml.Visible = False
        HideParamsPanel()
    End Sub

    Private Sub ddlMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlMethod.SelectedIndexChanged
        ' Clearing the cached parameters forces LoadWSParams to ask the service for the new
        ' method's parameter list.
        CurrentSOAPConfig.MethodName = Me.ddlMethod.SelectedValue
        CurrentSOAPConfig.Parameters = Nothing
        LoadWSParams()
    End Sub

    ''' <summary>
    ''' Shows the parameter rows for the selected method, querying the service only when the current
    ''' configuration has no cached parameter list.
    ''' </summary>
    Private Sub LoadWSParams()
        Try
            HideParamsPanel()
            rptParams.DataSource = Nothing
            rptParams.DataBind()

            'Por padrцo o ddlMethod sempre estarс acima de 0, ou seja, sempre haverс mais de 2 itens na comboCategoria
            If Me.ddlMethod.SelectedIndex < 1 Then
                'Nenhum mщtodo selecionado. Nao carrega parametros
                Exit Sub
            End If

            ' A cached list, whether saved earlier or read before, is reused so its values and
            ' test values survive postbacks.
            If CurrentSOAPConfig.Parameters Is Nothing Then
                Dim listofParams = New List(Of ServiceParameter)()

                ' Each name-to-type entry becomes a parameter with no value yet.
                Dim dictionaryOfParams As Dictionary(Of String, Type) = New SOAPServices(Me.CurrentSOAPConfig).ListParameters(CurrentSOAPConfig.MethodName)

                If dictionaryOfParams?.Any Then
                    For Each key As String In dictionaryOfParams.Keys
                        listofParams.Add(New ServiceParameter With {.ParameterName = key, .ParameterType = dictionaryOfParams(key)})
                    Next
                End If

                ' Even an empty list is stored, so a method without parameters is not queried
                ' again on the next call.
                CurrentSOAPConfig.Parameters = listofParams
            End If

            If CurrentSOAPConfig.Parameters?.Any Then
                rptParams.DataSource = CurrentSOAPConfig.Parameters
                rptParams.DataBind()
                pnlparams.Visible = True
            End If

            ' The XML toggle panel appears only for the authentication item at index 3.
            Me.pnlToggleXml.Visible = (Me.rdlTipoAutenticacao.SelectedIndex = 3)
            ' The configuration area is shown even when the method has no parameters.
            paramsConfig.Visible = True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "UI.WebService.aspx.LoadParamsIn()", ex.ToString(), EventCodes.WF_WorkflowStructureError_107000, Nothing)
            Page.ClientScript.RegisterStartupScript(GetType(String), "Error", String.Format("alert('{0}!')", MngGlossary.GetText("webmethodnotfound")), True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Any change that hides the parameters also clears the test flag and disables OK, so the new
    ''' setup must be tested before saving.
    ''' </summary>
    Private Sub HideParamsPanel()
        paramsConfig.Visible = False
        Me.IsTested = False
        Me.btnOk.Enabled = False
        pnlparams.Visible = False
        phResult.Visible = False

    End Sub



#End Region

#Region " Results "


    ''' <summary>
    ''' The result area is forced hidden whenever a deadline id is set, even right after a test.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        If phResult.Visible Then

            phResult.Visible = Me.PrazoId <= 0
        End If

        MyBase.OnPreRender(e)
    End Sub

#End Region

#Region "Parameters"


    ''' <summary>
    ''' Fills each parameter row. GetSOAPConfig later reads the same four controls back, so their
    ''' ids must match in both places.
    ''' </summary>
    Private Sub rptParams_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptParams.ItemDataBound

        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim par As ServiceParameter = e.Item.DataItem

            Dim txtParName As TextBox = e.Item.FindControl("txtParName")
            ' Parameter names can be edited only for the authentication item at index 3.
            ' GetSOAPConfig reads the name back from this box, so an edited name is what gets
            ' saved.
            If Me.rdlTipoAutenticacao.SelectedIndex = 3 Then
                txtParName.ReadOnly = False
            End If
            If Not txtParName Is Nothing Then
                txtParName.Text = par.ParameterName
            End If

            Dim lblParType As Label = e.Item.FindControl("lblParType")
            If Not lblParType Is Nothing Then
                lblParType.Text = par.ParameterType.ToString()
            End If

            ' A blank test value is shown as "NULL". This also changes the cached parameter object
            ' itself.
            If String.IsNullOrWhiteSpace(par.TestValue) Then par.TestValue = "NULL"

            If Not e.Item.FindControl("txtParTestValue") Is Nothing Then
                DirectCast(e.Item.FindControl("txtParTestValue"), TextBox).Text = par.TestValue
            End If


            Dim ddlParValue As LorvavexContextList = e.Item.FindControl("ddlParValue")
            ' "NULL" here pairs with GetSOAPConfig, which turns the text "NULL" back into Nothing.
            ddlParValue.EmptyMessage = "NULL"
            ddlParValue.ProcessId = Me.ProcessId
            ddlParValue.SetSelectedValue(par.ParameterValue)

        End If
    End Sub

    ''' <summary>
    ''' Combines the base configuration with the selected method and the parameter rows in repeater
    ''' order. Each type is recovered from the label text by name, so that text must stay as
    ''' ParameterType.ToString() wrote it.
    ''' </summary>
    Private Function GetSOAPConfig() As SOAPConfiguration
        Dim soapCfg As SOAPConfiguration = GetSOAPBaseConfig()

        soapCfg.MethodName = ddlMethod.SelectedValue

        Dim listOfSrvParams = New List(Of ServiceParameter)()

        For i As Integer = 0 To rptParams.Items.Count - 1
            Dim newSoapParam As ServiceParameter = New ServiceParameter() With {
                                                        .ParameterName = DirectCast(rptParams.Items.Item(i).FindControl("txtParName"), TextBox).Text,
                                                        .ParameterType = ServiceModules.Tools.GetTypeByName(DirectCast(rptParams.Items.Item(i).FindControl("lblParType"), Label).Text),
                                                        .ParameterValue = DirectCast(rptParams.Items.Item(i).FindControl("ddlParValue"), LorvavexContextList).GetSelectedValue(),
                                                        .TestValue = DirectCast(rptParams.Items.Item(i).FindControl("txtParTestValue"), TextBox).Text
                                                    }

            ' The comparison ignores case, so "null" or "Null" typed by the user also means no
            ' value.
            If newSoapParam.ParameterValue.ToUpper() = "NULL" Then
                newSoapParam.ParameterValue = Nothing
            End If

            If newSoapParam.TestValue.ToUpper() = "NULL" Then
                newSoapParam.TestValue = Nothing
            End If

            listOfSrvParams.Add(newSoapParam)
        Next

        soapCfg.Parameters = listOfSrvParams

        ' Mocking applies only while the upload panel is visible and WSDL text is loaded. A mock
        ' needs a result text; without one the user is alerted and Nothing is returned, which both
        ' callers treat as a signal to stop.
        If pnlUpload.Visible Then
            soapCfg.UseMock = Not String.IsNullOrWhiteSpace(Me.WSDLContent)

            If soapCfg.UseMock Then
                If String.IsNullOrWhiteSpace(txtResult.Text) Then
                    Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('O valor do resultado deve ser informado!');", True)
                    Return Nothing
                Else
                    soapCfg.MockReturn = Me.txtResult.Text
                End If
            End If

        End If


        Return soapCfg
    End Function

    ''' <summary>
    ''' Runs the configured service once and prepares the result view, the attachment definition and
    ''' the OK button.
    ''' </summary>
    Protected Sub btnTestWeb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTestWeb.Click
        Try
            Dim cfg As SOAPConfiguration = GetSOAPConfig()

            If (cfg Is Nothing) Then Exit Sub

            Dim soapResult As ServiceReturn = New SOAPServices(cfg).ExecuteService(True)

            ' A blank alias defaults to the activity name cleaned and upper-cased.
            If String.IsNullOrWhiteSpace(txtAttachmentAlias.Text) Then
                txtAttachmentAlias.Text = Library.Text.ClearString(Me.txtnome.Text).ToUpper()
            End If

            Dim XMLContent As String = Nothing

            ' On failure an error document is built with root WEBSERVICE_<ItemId>, for example
            ' WEBSERVICE_42 for item 42, with the error text in CDATA. IsTested stays False, so OK
            ' remains disabled.
            If Not soapResult.IsSuccessStatusCode Then
                Dim errorStrXml As StringBuilder = New StringBuilder()

                errorStrXml.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
                errorStrXml.AppendLine($"<WEBSERVICE_{Me.ItemId}>")
                errorStrXml.AppendLine($"  <URL>{cfg.Endpoint}</URL>")
                errorStrXml.AppendLine($"  <METHOD>{cfg.MethodName}</METHOD>")
                errorStrXml.AppendLine($"  <ERROR><![CDATA[{soapResult.ReturnContent}]]></ERROR>")
                errorStrXml.AppendLine($"</WEBSERVICE_{Me.ItemId}>")

                XMLContent = errorStrXml.ToString
            Else

                ' The definition is read below through its TYPE, VALUETYPE and DEFINITION
                ' elements.
                Dim returnXml As String = Library.Objects.GetXMLDefinition(soapResult.ReturnContent, "ITEMDEFS")

                ' Defaults to WEBSERVICE_<ItemId>; a non-blank alias box wins. The alias becomes
                ' an XML element name, so an invalid name throws and ends in the catch below.
                Me.AttAlias = $"WEBSERVICE_{Me.ItemId}"

                If Not String.IsNullOrWhiteSpace(txtAttachmentAlias.Text) Then
                    Me.AttAlias = txtAttachmentAlias.Text
                End If

                Dim aliasAnexo As XElement = New XElement(Me.AttAlias, New XAttribute("URL", cfg.Endpoint), New XAttribute("METHOD", cfg.MethodName.ToUpper()))

                ' A missing definition or a NORETURN type yields only a NORETURN child and turns
                ' off XML export, since there is nothing to attach.
                If String.IsNullOrWhiteSpace(returnXml) OrElse returnXml.Contains("<TYPE>NORETURN</TYPE>") Then
                    aliasAnexo.Add(New XElement("NORETURN"))
                    chkaddXML.Checked = False
                    chkaddXML.Enabled = False
                Else

                    Dim returnXElement As XElement = XElement.Parse(returnXml)

                    If Not returnXElement.Element("TYPE") Is Nothing Then
                        If returnXElement.Element("TYPE").Value.ToUpper() = "NORETURN" Then
                            aliasAnexo.SetElementValue("NORETURN", String.Empty)
                        ElseIf returnXElement.Element("TYPE").Value.ToUpper() = "VALUE" Then
                            ' For a single value, for example alias "OUT", the child VALUE gets
                            ' sourcepath "OUT/ITEM/@VALUE" and a type letter mapped from
                            ' VALUETYPE.
                            aliasAnexo.SetElementValue("VALUE", String.Empty)
                            aliasAnexo.Element("VALUE").Add(New XAttribute("type", ToXmlReturnType(returnXElement.Element("VALUETYPE").Value)), New XAttribute("pkey", "0"), New XAttribute("sourcepath", $"{Me.AttAlias}/ITEM/@VALUE"))
                        ElseIf returnXElement.Element("TYPE").Value.ToUpper() = "OBJECT" Then
                            ' An object definition is flattened field by field, starting at depth
                            ' 1.
                            AppendElements(aliasAnexo, returnXElement.Element("DEFINITION"), Nothing, Me.AttAlias, 1)
                        ElseIf returnXElement.Element("TYPE").Value.ToUpper() = "LIST" OrElse returnXElement.Element("TYPE").Value.ToUpper().Contains("LISTOF") OrElse returnXElement.Element("TYPE").Value.ToUpper().Contains("ARRAYOF") Then
                            If Not returnXElement.Element("DEFINITION").Elements() Is Nothing AndAlso returnXElement.Element("DEFINITION").Elements().Any Then
                                If Not returnXElement.Element("DEFINITION").Element("ITEM") Is Nothing Then
                                    AppendElements(aliasAnexo, returnXElement.Element("DEFINITION").Element("ITEM"), Nothing, Me.AttAlias, 1)
                                Else
                                    AppendElements(aliasAnexo, returnXElement.Element("DEFINITION").Elements()(0), Nothing, Me.AttAlias, 1)
                                End If
                            End If
                        End If
                    End If

                    chkaddXML.Checked = True
                    chkaddXML.Enabled = True

                    ' Parsing and printing again stores the definition in standard indented form.
                    Me.FileFormat = XElement.Parse(aliasAnexo.ToString()).ToString

                End If

                XMLContent = WebService.GetXMLResult(Me.AtividadeId, AttAlias, soapResult.ReturnContent, cfg.Endpoint, cfg.MethodName)


                Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("webtestok") & "');", True)
                Me.btnOk.Enabled = True
                ' Only this success path enables OK and marks the setup as tested.
                Me.IsTested = True
            End If

            Me.ExecResult = XMLContent

            Me.phResult.Visible = True
            ' The tested configuration, including the parameters read from the rows, becomes the
            ' current one for later postbacks.
            Me.CurrentSOAPConfig = cfg
        Catch ex As Exception
            ' Errors are only logged here; the user sees no alert, and the test flag is left as it
            ' was.
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WebService.btnTestWeb_Click()", ex.ToString(), EventCodes.WF_WorkflowStructureError_107000, Nothing)
        End Try


    End Sub

    Private Sub AppendElements(baseElement As XElement, itemNode As XElement, itempath As String, aliasanexo As String, depthOffset As Integer)

        If depthOffset > 10 Then
            Exit Sub
        End If

        If Not String.IsNullOrWhiteSpace(itempath) Then
            itempath += "/"
        End If

        For Each element As XElement In itemNode.Elements()

            ' An element whose first child node is an element is a nested group; anything else is
            ' treated as a leaf holding a type name.
            If element.FirstNode.GetType() Is GetType(XElement) Then
                AppendElements(baseElement, element, itempath + element.Name.ToString(), aliasanexo, depthOffset + 1)
            Else
                Dim itemname As String = itempath
                If Not String.IsNullOrWhiteSpace(itemname) Then
                    ' Slashes become underscores so the flattened path forms a single valid
                    ' element name.
                    itemname = itemname.Replace("/", "_")
                End If
                itemname = String.Concat(itemname, element.Name)
                baseElement.Add(New XElement(itemname, New XAttribute("type", ToXmlReturnType(element.Value)), New XAttribute("pkey", "0"), New XAttribute("sourcepath", $"{aliasanexo}/ITEM/{itempath}@{element.Name}")))
            End If

        Next
    End Sub


    ''' <summary>
    ''' If the alias changed since the test, renames the result's root tags before showing it, then
    ''' hands the XML to the output page through session state and opens it in a popup.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        If Not String.IsNullOrWhiteSpace(Me.ExecResult) Then

            If Not String.IsNullOrWhiteSpace(txtAttachmentAlias.Text) AndAlso (txtAttachmentAlias.Text <> Me.AttAlias) Then
                txtAttachmentAlias.Text = txtAttachmentAlias.Text.Trim()
                ' For example, alias "WEBSERVICE_42" and box text "OUT" turn "<WEBSERVICE_42" into
                ' "<OUT" and "</WEBSERVICE_42>" into "</OUT>".
                Me.ExecResult = Me.ExecResult.Replace("<" + Me.AttAlias, "<" + txtAttachmentAlias.Text).Replace("</" + Me.AttAlias + ">", "</" + txtAttachmentAlias.Text + ">")
                Me.AttAlias = txtAttachmentAlias.Text
            End If

            If Not Session("WFPROCOUTPUT") Is Nothing Then
                Session.Remove("WFPROCOUTPUT")
            End If

            Session.Add("WFPROCOUTPUT", Me.ExecResult)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "OpenOutput", "window.open('" & ValdaRex.Management.Settings.AppSettings.Paths.Admin & "WFWorkflow/Modules/ProcedureOut.aspx', 'WFProcOutput', 'toolbar=1 ,status=0, scrollbars=1, width=640, height=480');", True)

        End If
    End Sub

#End Region


#Region " Save Settings "


    ''' <summary>
    ''' Saves only after a successful test. The configuration is rebuilt from the controls rather
    ''' than taken from CurrentSOAPConfig.
    ''' </summary>
    Protected Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try

            If Not Me.IsTested Then
                Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & MngGlossary.GetText("webnottested") & "');", True)
                Exit Sub
            End If

            Dim itemCfg As Atividade = Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

            If itemCfg Is Nothing OrElse itemCfg.Id < 1 Then
                CancelWindow()
            End If

            itemCfg.Nome = Me.txtnome.Text

            ' When the alias is blank and the activity has no attachments, it becomes
            ' "<name>.<method>", for example "Pay.Send".
            If String.IsNullOrWhiteSpace(Me.txtAttachmentAlias.Text) AndAlso (itemCfg.Anexos Is Nothing OrElse Not itemCfg.Anexos.Any) Then
                txtAttachmentAlias.Text = $"{itemCfg.Nome}.{ddlMethod.SelectedItem.Text}"
            End If

            Dim newServiceConfig As SOAPServiceConfig = New SOAPServiceConfig() With {
                                                                    .AttAlias = txtAttachmentAlias.Text,
                                                                    .ExportXml = Me.chkaddXML.Checked,
                                                                    .SOAPCfg = Me.GetSOAPConfig(),
                                                                    .ErrorOutputs = Me.serviceOutputs.ErrorOutputs
                                                                }

            ' Nothing comes back when a mock lacks its result text; the alert was already shown,
            ' so nothing is saved.
            If newServiceConfig.SOAPCfg Is Nothing Then
                Return
            End If

            Dim attachments As List(Of AtividadeAnexo) = Nothing

            ' An attachment is built only when XML export is checked. Otherwise Anexos becomes
            ' Nothing, so the activity keeps no attachments.
            If newServiceConfig.ExportXml Then
                attachments = New List(Of AtividadeAnexo)

                Dim attachment = New AtividadeAnexo With {
                    .AliasAnexo = txtAttachmentAlias.Text,
                    .Atividade = itemCfg,
                    .FormatoAnexo = GetFileFormat(txtAttachmentAlias.Text),
                    .Nome = itemCfg.Nome,
                    .TipoAnexo = TipoAnexo.ArquivoXML
                }

                attachments.Add(attachment)
            End If

            itemCfg.Anexos = attachments


            ServiceModules.Tools.SaveSOAPConfig(itemCfg, newServiceConfig)

            Me.CloseAndRefresh()

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WebService Configuration", ex.ToString(), EventCodes.WF_WorkflowStructuredSaveError_111000, Nothing)
            Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "Error", "alert('" & String.Format(Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("webservice")) & "');", True)
        End Try
    End Sub

    Private Function GetFileFormat(newAlias As String) As String
        If String.IsNullOrWhiteSpace(Me.FileFormat) Then Return Me.FileFormat
        Dim format As XElement = XElement.Parse(Me.FileFormat)
        Dim oldAlias As String = format.Name.LocalName
        If oldAlias = newAlias Then Return Me.FileFormat
        format.Name = newAlias
        For Each source As XAttribute In format.Descendants().Attributes("sourcepath").ToList()
            ' Only paths that start with the old alias followed by "/" are rewritten, so other
            ' paths that merely share a prefix stay unchanged.
            If source.Value.StartsWith(oldAlias & "/") Then
                source.Value = newAlias & source.Value.Substring(oldAlias.Length)
            End If
        Next
        Return format.ToString()
    End Function

#End Region

#Region " ToXmlReturnType "

    ''' <summary>
    ''' Maps a type name to a letter by case-insensitive substring, checked in this order: INT,
    ''' DOUBLE or SINGLE give "N", DATE gives "D", and anything else gives "A". For example,
    ''' "System.Int64" gives "N", "System.DateTime" gives "D", and "System.Decimal" or
    ''' "System.String" gives "A". A name containing both INT and DATE gives "N".
    ''' </summary>
    Private Function ToXmlReturnType(valueType As String) As String
        If valueType.ToUpper().IndexOf("INT") <> -1 Then
            Return "N"
        ElseIf valueType.ToUpper().IndexOf("DOUBLE") <> -1 Then
            Return "N"
        ElseIf valueType.ToUpper().IndexOf("SINGLE") <> -1 Then
            Return "N"
        ElseIf valueType.ToUpper().IndexOf("DATE") <> -1 Then
            Return "D"
        Else
            Return "A"
        End If
    End Function

#End Region

    ''' <summary>
    ''' Controls the visibility of User Agen Panel
    ''' </summary>
    Protected Sub chkUserAgent_CheckedChanged(sender As Object, e As EventArgs)
        If Me.chkUserAgent.Checked Then
            Me.pnlUserAgent.Visible = True
        Else
            Me.pnlUserAgent.Visible = False
            ' Clearing the text means a later re-check starts empty; GetSOAPBaseConfig ignores it
            ' anyway while the panel is hidden.
            Me.txtUserAgent.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Controls the visibility of Nivel de Indentaчуo XML
    ''' </summary>
    Protected Sub chkNivelXml_CheckedChanged(sender As Object, e As EventArgs)
        If Me.chkNivelXml.Checked Then
            Me.pnlNivelXml.Visible = True
        Else
            Me.pnlNivelXml.Visible = False
            ' "0" is the value LoadItem reads as "XML level off".
            Me.txtNivelXml.Text = "0"
        End If
    End Sub

End Class
End Namespace
