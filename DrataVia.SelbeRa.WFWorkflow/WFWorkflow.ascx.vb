' Hosts a configured form inside a workflow activity and turns each save of it into workflow
' attachments. Initialize checks the license, stores the item parameters in ViewState and calls
' InicializaForm. InicializaForm loads the form control by alias, picks a record to prefill, sets
' div visibility and, on the first pass only, loads XML data sources from attachments; Page_Load
' repeats the build on later requests once Initialized is set. On save, the form's events link the
' record to the workflow item, and GravaAnexosForm renders HTML, copies uploads, writes XML, HTML
' or PDF attachments and raises ReturnItem. GravaConfig and RecuperaConfig import and export the
' activity configuration as a string.
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.SelbeRa.Management.Tools

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Text
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls

Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.UI

<Serializable()>
Public Class SelbeRaModule
    Inherits System.Web.UI.UserControl
    Implements IWFLModule, IWMessage, IWFLDocumentation

    ''' <summary>
    ''' Returned by ModuleGuid, which GravaAnexosForm also passes to the module configuration lookup
    ''' to get the title stored on each attachment.
    ''' </summary>
    Friend Const FormModuleGUID As String = "3AAA48DC-9426-4270-9B3B-407C8C094769"

    Public ReadOnly Property ModuleGuid As String Implements IWFLModule.ModuleGuid
        Get
            Return FormModuleGUID
        End Get
    End Property

    Public ReadOnly Property IsInteractive As Boolean Implements IWFLModule.IsInteractive
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Deletes the form configuration stored for the activity as the current user and returns
    ''' whatever the data layer reports.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements IWFLModule.DeleteItem
        Return New DLFormularioWorkFlow().Del(AtividadeId, DataTools.CurrentUserId)
    End Function

    ''' <summary>
    ''' Serializes the activity's stored form configuration to a string; GravaConfig reads back this
    ''' same string shape when importing.
    ''' </summary>
    Public Function RecuperaConfig(ByVal AtividadeId As Integer) As String Implements IWFLModule.RecuperaConfig
        Dim objDLConfigForm As DLFormularioWorkFlow = New DLFormularioWorkFlow
        Dim objConf As New confFormularioWorkFlow

        objConf = objDLConfigForm.GetInfo(AtividadeId, DataTools.CurrentUserId)

        Return DrataVia.Library.Objects.ConvertObjectToString(objConf)
    End Function

    ''' <summary>
    ''' Each non-blank entry of the semicolon-separated attachment access list becomes one related
    ''' item with the code 100. An empty or whitespace list returns Nothing rather than an empty
    ''' list, so callers must handle null. Example: "G1;;G2;" yields two items, for "G1" and "G2".
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems
        Dim objDLConfigForm As DLFormularioWorkFlow = New DLFormularioWorkFlow
        Dim objConf As New confFormularioWorkFlow

        objConf = objDLConfigForm.GetInfo(atividadeId, DataTools.CurrentUserId)

        If String.IsNullOrWhiteSpace(objConf.ListaAcessoAnexo) Then
            Return Nothing
        End If

        Dim listaGrupos As New List(Of String)
        listaGrupos.AddRange(objConf.ListaAcessoAnexo.Split(";"c))

        Dim lstRel As New System.Collections.Generic.List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo)

        For idx As Integer = 0 To listaGrupos.Count - 1
            If Not String.IsNullOrWhiteSpace(listaGrupos(idx)) Then
                lstRel.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(100, listaGrupos(idx)))
            End If
        Next

        Return lstRel
    End Function

    ''' <summary>
    ''' Rebuilds a configuration exported by RecuperaConfig. The activity id is replaced, and the
    ''' import service maps the access list and the activity ids inside Dados for the given import.
    ''' File paths are then moved to the target form's folder, and only after that are square
    ''' brackets turned into ATIVIDADE tags. When updateValue is set, the stored row for the
    ''' activity is deleted before the new one is added.
    ''' </summary>
    Public Sub GravaConfig(importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, updateValue As Boolean) Implements IWFLModule.GravaConfig
        Dim objDLConfigForm As DLFormularioWorkFlow = New DLFormularioWorkFlow
        Dim objConf As confFormularioWorkFlow = DrataVia.Library.Objects.GetObjectFromString(GetType(confFormularioWorkFlow), configuracao)
        With objConf
            .AtividadeId = atividadeId
            .ListaAcessoAnexo = Services.Processo.Import.ReplaceAccessList(importIdentifier, .ListaAcessoAnexo)
            .Dados = Services.Processo.Import.ReplaceActivityIds(importIdentifier, .Dados)
            ' ChangeXMLPath parses Dados as XML, so it must run before the bracket replacement
            ' below changes the markup.
            .Dados = ChangeXMLPath(.Dados, .Apelido)
            ' Example: "[12]" becomes "<ATIVIDADE>12</ATIVIDADE>"; every bracket in Dados is
            ' replaced, wherever it stands.
            .Dados = .Dados.Replace("[", "<ATIVIDADE>").Replace("]", "</ATIVIDADE>")
        End With

        If updateValue Then objDLConfigForm.Del(atividadeId, DataTools.CurrentUserId)
        objDLConfigForm.Add(objConf, DataTools.CurrentUserId)

    End Sub

    ''' <summary>
    ''' Keeps only the file name of each DADOS/DADO/CAMINHO node and prefixes the folder that
    ''' Diretorios.GetPathName returns for the form found by alias. Example: "/old/dir/data.xml"
    ''' becomes that folder followed by "data.xml". Text that is not well-formed XML makes LoadXml
    ''' throw, and the exception reaches GravaConfig.
    ''' </summary>
    Private Function ChangeXMLPath(ByVal strXML As String, ByVal strApelido As String) As String

        Dim objXMLConfiguracao As New XmlDocument
        Dim strNomeArquivo As String
        Dim confForm As confFormulario = (New DLFormulario).GetInfo_Apelido(strApelido, DataTools.CurrentUserId)

        objXMLConfiguracao.LoadXml(strXML)

        For Each nodeCaminho As XmlNode In objXMLConfiguracao.SelectNodes("DADOS/DADO/CAMINHO")
            strNomeArquivo = System.IO.Path.GetFileName(nodeCaminho.InnerText)
            nodeCaminho.InnerText = Ferramentas.Diretorios.GetPathName(confForm.PortalID, confForm.AreaID, confForm.Id, DataTools.CurrentUserId, True) & strNomeArquivo
        Next

        Return objXMLConfiguracao.InnerXml
    End Function

    Public ReadOnly Property MessageConfigurationControl As String Implements IWMessage.MessageConfigurationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    Public ReadOnly Property MessagePresentationControl As String Implements IWMessage.MessagePresentationControl
        Get
            Return "SelbeRaMSG.ascx"
        End Get
    End Property

    ''' <summary>
    ''' Raised with ErroFatal when initialization or saving fails and with Sucesso at the end of
    ''' GravaAnexosForm; the list of related activity ids is always empty in this control.
    ''' </summary>
    Public Event ReturnItem(ByVal status As RetornoAtividade, relatedActivitiesIds As List(Of Integer)) Implements IWFLModule.ReturnItem

#Region "Implementação dos métodos da interface IWFLDocumentation"

    ''' <summary>
    ''' The four documentation methods delegate to the shared Tools helpers with the "forms"
    ''' category, keyed by the item id.
    ''' </summary>
    Public Function GetDescription(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetDescription

        Return Tools.GetDescription(itemId, "forms")

    End Function

    Public Function GetExternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetExternalDependencies

        Return Tools.GetExternalDependencies(itemId, "forms")

    End Function

    Public Function GetComments(ByVal itemId As Integer) As String Implements IWFLDocumentation.GetComments

        Return Tools.GetComments(itemId, "forms")

    End Function

    Public Function GetInternalDependencies(ByVal itemId As Integer) As List(Of String) Implements IWFLDocumentation.GetInternalDependencies

        Return Tools.GetInternalDependencies(itemId, "forms")

    End Function

#End Region

    ''' <summary>
    ''' Alias of the loaded form, kept in ViewState so the save handlers on a postback know which
    ''' form and table they work with; it is empty until InicializaForm sets it.
    ''' </summary>
    Private Property ApelidoForm As String
        Get
            If ViewState("ApelidoForm") Is Nothing Then
                Return String.Empty
            Else
                Return CType(ViewState("ApelidoForm"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Add("ApelidoForm", Value)
        End Set
    End Property

    ''' <summary>
    ''' Workflow parameters handed over by Initialize. They are kept in ViewState so Page_Load can
    ''' rebuild the form on postbacks, which means the object has to be storable in ViewState. The
    ''' value is Nothing until Initialize runs, and InicializaForm throws in that case.
    ''' </summary>
    Private Property ItemParams As ItemParametro
        Get

            Return CType(ViewState("ItemParams"), ItemParametro)

        End Get
        Set(ByVal Value As ItemParametro)

            ViewState.Add("ItemParams", Value)

        End Set
    End Property

    ''' <summary>
    ''' Separates the first build, which loads data sources from attachments, from later rebuilds;
    ''' Page_Load only rebuilds once this is True. A missing ViewState value gives Nothing, which
    ''' converts to False.
    ''' </summary>
    Private Property Initialized As Boolean
        Get
            If ViewState("Initialized") Is Nothing Then
                Return Nothing
            Else
                Return CBool(ViewState("Initialized"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("Initialized", value)
        End Set
    End Property

    ''' <summary>
    ''' Reset to False by Initialize; no other code in this control reads or writes it.
    ''' </summary>
    Public Property isFormsPostBack As Boolean
        Get
            If ViewState("isFormsPostBack") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("isFormsPostBack"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Add("isFormsPostBack", Value)
        End Set
    End Property

#Region "Initialize Workflow Module"

    ''' <summary>
    ''' Entry point called by the workflow engine. Without the licensed feature, it logs a warning
    ''' and reports ErroFatal at once. Otherwise the order matters. The parameters are stored and
    ''' the request markers removed. Initialized is then cleared so InicializaForm also loads data
    ''' sources through InicializaDados. Initialized is set only after the build, so later requests
    ''' take the rebuild path in Page_Load.
    ''' </summary>
    Public Sub Initialize(ByVal Item As ItemParametro, ByVal ParamId As Integer) Implements IWFLModule.Initialize

        If Not SELVILOR.License.Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96") Then
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "SelbeRa Workflow Module", "Client license not found for SelbeRa module", DrataVia.Monitoring.EventCodes.WFLFormsModuleError, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
        Else
            ItemParams = Item
            isFormsPostBack = False

            ' Ensures these request flags are absent when this build starts.
            HttpContext.Current.Items.Remove("ReloadFormInfo")
            HttpContext.Current.Items.Remove("SkipNotify")

            Initialized = False

            InicializaForm()

            ' The null-conditional calls let this line run with no HTTP context or no entry; the
            ' entry is removed only when it holds non-blank text.
            If Not String.IsNullOrWhiteSpace(HttpContext.Current?.Items.Item("InitializeDivAndData")?.ToString()) Then
                HttpContext.Current.Items.Remove("InitializeDivAndData")
            End If

            Initialized = True

        End If

    End Sub
#End Region

#Region "PAGE EVENTS"

    ''' <summary>
    ''' Dynamically added controls have to be recreated on every request for their events, such as
    ''' the form's save events, to fire. This rebuild happens only after Initialize has completed,
    ''' as recorded in ViewState.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If Initialized Then
            InicializaForm()
        End If

        If Not Page.IsPostBack Then
            ' Written only on the first load, from a Boolean setting that defaults to False, so
            ' the text is "True" or "False".
            breaklineinputhidden.Text = Library.Settings.GetSetting(Of Boolean)("SelbeRa.BreakLines", False)
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

    End Sub

#End Region

#Region "Form initialization"

    ''' <summary>
    ''' Builds the form for the current activity and adds it to plhForm. It reads the activity's
    ''' form configuration and the form by alias, throwing if either is missing. It then computes
    ''' the control path, chooses a record to prefill, sets up the optional message tab, loads the
    ''' control, hooks the save handlers, applies div rules and, on the first pass, loads data
    ''' sources. Any exception is logged, together with the context summary when there is one, and
    ''' reported as ErroFatal.
    ''' </summary>
    Private Sub InicializaForm()

        Try

            If HttpContext.Current IsNot Nothing Then

                ' Forces the flag to "False" for this request whether or not an earlier step set
                ' it.
                If HttpContext.Current.Items("LoadDataBaseOnly") Is Nothing Then
                    HttpContext.Current.Items.Add("LoadDataBaseOnly", "False")
                Else
                    HttpContext.Current.Items("LoadDataBaseOnly") = "False"
                End If

            End If

            If ItemParams Is Nothing OrElse ItemParams.AtividadeId = 0 Then
                Throw New Exception("Item parameters not found !")
            End If

            Dim objDLConfigForm As DLFormularioWorkFlow = New DLFormularioWorkFlow
            Dim objConfFormularioWorkFlow As confFormularioWorkFlow = objDLConfigForm.GetInfo(ItemParams.AtividadeId, DataTools.CurrentUserId)

            Dim objDLConfigurarFormulario As DLFormulario = New DLFormulario
            Dim objConfFormulario As confFormulario

            'Carrega IDs e apelidos da inst vindos da config da atividade
            If String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.Apelido) Then
                ' The activity must name a form alias; without one there is no control to load.
                Throw New Exception(String.Format("Form configuration not found for activity {0} / ItemId:{1}!", ItemParams.AtividadeId, ItemParams.ItemProcesso.Item.Id))
            End If

            objConfFormulario = objDLConfigurarFormulario.GetInfo_Apelido(objConfFormularioWorkFlow.Apelido, DataTools.CurrentUserId)

            ' An Id of 0 is how the alias lookup reports that no form matched.
            If objConfFormulario.Id = 0 Then
                Throw New Exception(String.Format("Form information not found for alias {0}!", objConfFormularioWorkFlow.Apelido))
            End If

            ' The final False asks for the form's folder, and the alias plus ".ascx" completes the
            ' path of the control. InicializaDados passes TipoArquivo.xml to the same helper to
            ' locate the form definition file.
            Dim strFormToLoad As String = Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId, False)
            Trace.Write(String.Format("LOADED FORM FOR ACTIVITY [{0}]", ItemParams.AtividadeId))
            strFormToLoad += objConfFormulario.Apelido & ".ascx"

            ApelidoForm = objConfFormulario.Apelido
            ' Stored in the shared context so the catch blocks here and in GravaAnexosForm can log
            ' which activity, form and item were involved.
            Library.Context.SetContextValue("SelbeRaWorkflowLogInformation", $"ActivityId:{ItemParams.AtividadeId} / FormName: {objConfFormulario.Titulo} / FormId: {objConfFormulario.Id} / ItemWorkflowId: {ItemParams.ItemProcesso.Item.Id} / ProcessId: {ItemParams.Processo.Id}")

            'AUTOPREENCHIMENTO
            '(0 - Erro - Item nao encontrado | Id - Item encontrado)
            Dim ActivityParamStr As String
            ' Nullable pair of automatic code and GUID of a record to prefill. It stays without a
            ' value when neither activity setting identifies an existing record.
            Dim intFormId As KeyValuePair(Of Integer, String)?

            intFormId = Nothing

            Dim objAtividade As Atividade = Services.Processo.Configuration.Atividade.GetInfo(ItemParams.AtividadeId)

            If Not objAtividade Is Nothing Then

                ' RelatedItemId is read first. After %% variables are expanded, a numeric value is
                ' taken as a workflow item id and looked up in the form-item link table.
                ActivityParamStr = objAtividade.LeConfiguracao(Of String)("RelatedItemId", String.Empty).ToString()
                If Not String.IsNullOrWhiteSpace(ActivityParamStr) Then
                    If ActivityParamStr.Contains("%%") Then ActivityParamStr = Services.Tools.TrataCamposDinamicos(ActivityParamStr, ItemParams)
                    If IsNumeric(ActivityParamStr) Then
                        Dim relatedForm As KeyValuePair(Of Integer, String) = CheckFormExistence(CInt(ActivityParamStr), ApelidoForm)
                        If relatedForm.Key <> 0 Then intFormId = relatedForm
                    End If
                End If

                ' RelatedCodigoAutomatico is tried only when RelatedItemId is blank after
                ' expansion; a non-numeric or unmatched RelatedItemId does not fall through to it.
                ' A numeric value here is the record's automatic code, checked directly against
                ' the form's table. Example: with RelatedItemId empty and RelatedCodigoAutomatico
                ' "57", record 57 is used if it exists.
                If String.IsNullOrWhiteSpace(ActivityParamStr) Then
                    ActivityParamStr = objAtividade.LeConfiguracao(Of String)("RelatedCodigoAutomatico", String.Empty).ToString()
                    If Not String.IsNullOrWhiteSpace(ActivityParamStr) Then
                        If ActivityParamStr.Contains("%%") Then ActivityParamStr = Services.Tools.TrataCamposDinamicos(ActivityParamStr, ItemParams)
                        If IsNumeric(ActivityParamStr) Then
                            Dim relatedForm As KeyValuePair(Of Integer, String) = CheckFormExistence(CInt(ActivityParamStr), ApelidoForm, False)
                            If relatedForm.Key <> 0 Then intFormId = relatedForm
                        End If
                    End If
                End If

                'FORMS MESSAGE - CONFIG
                Dim _formMessageConfig As New FormMessage
                ' An empty FORMMESSAGE setting is passed to the deserializer as is; the tab strip
                ' is shown only when the result asks for a message.
                _formMessageConfig.DesserializeMessage(objAtividade.LeConfiguracao(Of String)("FORMMESSAGE", String.Empty))

                If _formMessageConfig.MustShowMessage Then
                    divTabs.Visible = True
                    ' The lookup prevents a second pair of tab buttons when InicializaForm runs
                    ' more than once on the same control tree.
                    If divTabs.FindControl("btnFormMessagePanel") Is Nothing Then

                        Dim formmainpanel As New System.Web.UI.WebControls.Button
                        Dim formmessagepanel As New System.Web.UI.WebControls.Button
                        formmainpanel.ID = "btnFormMainPanel"
                        ' The inline "return" lets the value of the client function ShowMessage
                        ' decide whether the click posts back; true shows the message panel and
                        ' false shows the form.
                        formmainpanel.Attributes.Add("OnClick", "return ShowMessage(false);")
                        formmessagepanel.ID = "btnFormMessagePanel"
                        formmessagepanel.Attributes.Add("OnClick", "return ShowMessage(true);")

                        If _formMessageConfig.UseDefaulTitleTabForm Then
                            formmainpanel.Text = MngGlossary.GetText("form")
                        Else
                            formmainpanel.Text = _formMessageConfig.TitleTabForm
                        End If

                        If _formMessageConfig.UseDefaulTitleTabMessage Then
                            formmessagepanel.Text = MngGlossary.GetText("message")
                        Else
                            formmessagepanel.Text = _formMessageConfig.TitleTabMessage
                        End If

                        ' A StartScreen of "1" opens on the message: a startup script shows it,
                        ' and its tab button is placed first. Any other value puts the form tab
                        ' first.
                        If _formMessageConfig.StartScreen.Equals("1") Then
                            Page.ClientScript.RegisterStartupScript(Me.GetType, "showmessage", "ShowMessage(true);", True)
                        End If

                        If _formMessageConfig.StartScreen.Equals("1") Then
                            divTabs.Controls.Add(formmessagepanel)
                            divTabs.Controls.Add(formmainpanel)
                        Else
                            divTabs.Controls.Add(formmainpanel)
                            divTabs.Controls.Add(formmessagepanel)
                        End If

                        ' The message text may contain %% variables, which are expanded against
                        ' the current item parameters.
                        lblFormMessage.Text = Services.Tools.TrataCamposDinamicos(_formMessageConfig.Message, ItemParams)

                    End If

                End If

            End If

            ' Clearing first keeps a rebuild from leaving a second copy of the form in the
            ' placeholder.
            plhForm.Controls.Clear()

            ' LoadControl instantiates the form's user control from the path built above, and the
            ' cast requires that control to implement IFormsModel.
            Dim ObjFC As IFormsModel = CType(MyBase.LoadControl(strFormToLoad), IFormsModel)

            ObjFC.ControlItemsClear()

            If ObjFC IsNot Nothing Then

                ' These flags tell the form that it runs inside a workflow rather than in the
                ' standalone forms context, and that no XML source has been checked yet.
                ' InicializaDados sets the last flag when it finds a matching attachment.
                ObjFC.IsFormsContext = False
                ObjFC.IsWorkFlowForm = True
                ObjFC.HasWorkflowCheckedXmlSource = False

                ' The session entry carries the item parameters to child forms; GravaAnexosForm
                ' removes it after saving.
                Session.Add("ItemParamsFormChild", ItemParams)

                Dim ObjControl As UserControl
                Dim formIsMultiply As Boolean = False

                ' The record given to the form is passed through Context.Items under "lngFormID_"
                ' plus the form id. A record configured on the activity comes first. For a
                ' single-instance form, an existing record for this item is searched; for a
                ' multiple form, the entry is set to 0.
                If intFormId.HasValue Then
                    Dim formGuid As String = intFormId.Value.Value

                    ObjFC.GUID = formGuid

                    Context.Items("lngFormID_" & CStr(objConfFormulario.Id)) = intFormId.Value.Key
                ElseIf Not CBool(objConfFormularioWorkFlow.Multiplo) Then

                    ' The sub-process id keeps records from different sub-processes of the same
                    ' item apart during the lookup.
                    Dim SubprocessId As Integer = Services.ItemProcesso.SubProcess.GetSubProcessId(ItemParams)

                    'Inicio
                    Dim _itm = RecuperaIDExistente(ItemParams.ItemProcesso.Item, ApelidoForm, SubprocessId, ItemParams.ItemProcesso.ProcessoId)

                    ' A CodigoAutomatico of 0 means no existing record was found, so no id entry
                    ' is set.
                    If _itm.CodigoAutomatico <> 0 Then
                        Context.Items("lngFormID_" & CStr(objConfFormulario.Id)) = _itm.CodigoAutomatico
                        ObjFC.GUID = _itm.GUID
                    End If
                    'Fim

                Else

                    ' Reached only when Multiplo converts to True. The entry becomes 0 when the
                    ' value is not a Boolean string or converts to True, so a multiple form is not
                    ' handed an existing record.
                    If Not Boolean.TryParse(objConfFormularioWorkFlow.Multiplo, formIsMultiply) OrElse Convert.ToBoolean(objConfFormularioWorkFlow.Multiplo) Then
                        Context.Items("lngFormID_" & CStr(objConfFormulario.Id)) = 0
                    End If
                End If

                ' The handlers are attached on every build; since the control is recreated on each
                ' request, every instance gets one pair.
                AddHandler ObjFC.OnAfterSave, AddressOf FormsModel_AfterSave
                AddHandler ObjFC.OnSaving, AddressOf FormsModel_OnSaving

                ObjControl = ObjFC
                ' The control ID is the form alias; FormsModel_AfterSave renames it to
                ' "FormsRender" before the HTML is rendered.
                ObjControl.ID = objConfFormulario.Apelido

                'INFORMAÇÕES IMPORTANTES - INICIAL: É SEMPRE CHAMADO INDEPENTE DO BANCO - preenche as DIV visiveis
                InicializaDivs(ObjFC, objConfFormularioWorkFlow, objConfFormulario)

                ' InicializaDivs, called just above, runs on every build. InicializaDados runs
                ' only on the first build, before Initialize sets Initialized, so data sources are
                ' loaded once per Initialize call.
                If Initialized = False Then
                    'CARREGA ANEXOS
                    'AQUI É CHAMADO APENAS PARA PREENCHER DIV EDIT
                    'SOMENTE SE NAO FOR POSTBACK
                    InicializaDados(ObjFC, objConfFormularioWorkFlow, objConfFormulario, ObjControl)
                End If

                plhForm.Controls.Add(ObjControl)

            End If

        Catch ex As Exception
            ' Logged as a recoverable fault, but the workflow is told the step failed fatally.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.Initialize", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)

            If Library.Context.GetContextValue("SelbeRaWorkflowLogInformation") IsNot Nothing Then
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.Initialize", Library.Context.GetContextValue("SelbeRaWorkflowLogInformation"), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)
            End If

            RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
        End Try

    End Sub

    ''' <summary>
    ''' Walks the whole control tree below the given collection. Text boxes, lists, labels, file
    ''' uploads, child forms, grids, the HTML control and the access list get Enabled False but stay
    ''' visible, so their values show read-only. Inside the HTML control, the before and after
    ''' labels stay enabled. Buttons are not disabled but get the command name NAVIGATE. A control
    ''' that throws is skipped, and its children are still visited.
    ''' </summary>
    Private Sub EnableAll(ControlList As ControlCollection)

        For i As Integer = 0 To ControlList.Count - 1
            Try

                If IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.TextBox)) OrElse IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.DropDownList)) OrElse IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.RadioButtonList)) OrElse IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.Label)) OrElse IsTyped(ControlList(i), GetType(FormsFileUpload)) OrElse IsTyped(ControlList(i), GetType(FormsChild)) OrElse IsTyped(ControlList(i), GetType(FormGrid)) OrElse IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.CheckBoxList)) Then
                    CObj(ControlList(i)).Enabled = False
                    CObj(ControlList(i)).Visible = True
                ElseIf ControlList(i).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX") Then
                    CType(ControlList(i), HTMLControl).Enabled = False
                    CType(ControlList(i), HTMLControl).Visible = True
                    CType(CType(ControlList(i), HTMLControl).FindControl("lblTextBefore"), System.Web.UI.WebControls.Label).Enabled = True
                    CType(CType(ControlList(i), HTMLControl).FindControl("lblTextAfter"), System.Web.UI.WebControls.Label).Enabled = True
                ElseIf ControlList(i).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX") Then
                    CType(ControlList(i), FormsAccessList).Enabled = False
                    CType(ControlList(i), FormsAccessList).Visible = True
                ElseIf IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.Button)) Then
                    CType(ControlList(i), System.Web.UI.WebControls.Button).CommandName = "NAVIGATE"
                End If


            Catch ex As Exception

            End Try

            If ControlList(i).Controls.Count > 0 Then
                EnableAll(ControlList(i).Controls)
            End If

        Next

    End Sub

    ''' <summary>
    ''' True for the exact type or any subclass; interfaces do not match, because IsSubclassOf
    ''' ignores them.
    ''' </summary>
    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean

        Return Instance.GetType Is InstanceType OrElse Instance.GetType.IsSubclassOf(InstanceType)

    End Function

    ''' <summary>
    ''' Applies the same div rules as InicializaDivs on the first build. It then turns each CAMINHO
    ''' entry of the workflow data configuration into an XML data source for the form. For each
    ''' entry, the next sibling element names an attachment of this item and sub-process. If that
    ''' attachment is found, its content is parsed and stored under the file name of the CAMINHO
    ''' path. When two entries share a name, the first one wins, and entries with no attachment are
    ''' skipped.
    ''' </summary>
    Private Sub InicializaDados(ByRef objFormControl As IFormsModel, ByRef objConfFormularioWorkFlow As confFormularioWorkFlow, ByRef objConfFormulario As confFormulario, ByRef uccFormulario As UserControl)

        If Not Initialized Then

            Dim divExibirArray As New List(Of String)
            Dim divExibirEditArray As New List(Of String)

            If Not String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.DIV) Then
                divExibirArray.AddRange(objConfFormularioWorkFlow.DIV.Split(";"c))
            End If

            If Not String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.DIVEdit) Then
                divExibirEditArray.AddRange(objConfFormularioWorkFlow.DIVEdit.Split(";"c))
            End If

            ' Dependent divs are skipped here and keep whatever visibility the form gives them.
            Dim divDependentList As List(Of String) = FormConfiguration.GetDependentDivs(objConfFormulario.Id)

            Dim objXML As New XmlDocument
            Dim objNodeList As XmlNodeList
            Dim objNode As XmlNode

            ' The form definition file is read from the form folder; when it is absent, no div
            ' rules are applied.
            Dim strFormPath As String = Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.xml)

            If File.Exists(strFormPath) Then

                objXML.Load(strFormPath)
                objNodeList = objXML.SelectNodes("*/Objetos")

                ' Only the first Objetos element under the root is read; its child elements whose
                ' names contain DIV are matched to DIV controls of the same id.
                For Each objNode In objNodeList(0).ChildNodes

                    If objNode.Name.ToUpper.Contains("DIV") AndAlso Not divDependentList.Contains(objNode.Name) Then

                        Dim objDivCntr As DIV = DrataVia.Library.Objects.FindChildObject(Of DIV)(objFormControl, objNode.Name)

                        If Not objDivCntr Is Nothing Then
                            ' A div is visible only when its Apelido is in the activity's DIV list
                            ' and the user passes the permission check; any other div found is
                            ' hidden. Example: a DIV value of "A;B" shows divs A and B and hides
                            ' C.
                            If divExibirArray.Contains(objNode("Apelido").InnerText) AndAlso ControlPermission.AccessVerify(objDivCntr) Then
                                objDivCntr.Visible = True
                            Else
                                objDivCntr.Visible = False
                            End If

                            ' Divs listed in DIVEdit go through EnableAll, which sets their input
                            ' controls to Enabled False while keeping them visible.
                            If divExibirEditArray.Contains(objNode("Apelido").InnerText) Then
                                EnableAll(objDivCntr.Controls)
                            End If

                        End If

                    End If

                Next

            End If

            If Not String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.Dados) Then

                objXML.LoadXml(objConfFormularioWorkFlow.Dados)
                objNodeList = objXML.GetElementsByTagName("CAMINHO")

                ' A new table replaces any sources the form already held before attachments are
                ' read.
                objFormControl.XmlDataSources = New Hashtable

                For Each objNode In objNodeList

                    '================================================================================================
                    Dim nomeArquivo As String = objNode.NextSibling.InnerText
                    ' The attachment name comes from the element after CAMINHO, so each DADO entry
                    ' must place CAMINHO before it. The lookup is scoped to this item process and
                    ' sub-process.
                    Dim objAnexo As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(ItemParams.ItemProcesso.Id, nomeArquivo, Services.ItemProcesso.SubProcess.GetSubProcessId(ItemParams), True)
                    Dim xmlSource As XmlDocument

                    If objAnexo IsNot Nothing Then

                        ' Tells the form that at least one workflow XML source was found.
                        objFormControl.HasWorkflowCheckedXmlSource = True

                        xmlSource = New XmlDocument
                        xmlSource.LoadXml(objAnexo.Content)

                        Dim chaveWorkFlow As String = Path.GetFileName(objNode.InnerText)

                        If Not objFormControl.XmlDataSources.ContainsKey(chaveWorkFlow) Then
                            objFormControl.XmlDataSources.Add(chaveWorkFlow, xmlSource)
                        End If
                    End If

                    '================================================================================================
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows or hides each top-level div of the form definition according to the activity's DIV
    ''' list and the user's permission, and passes divs on the DIVEdit list to EnableAll. Divs
    ''' listed as dependent are left alone. This runs on the first build and on every later one.
    ''' </summary>
    Private Sub InicializaDivs(ByRef objFormControl As IFormsModel, ByRef objConfFormularioWorkFlow As confFormularioWorkFlow, ByRef objConfFormulario As confFormulario)

        Dim divExibirArray As New List(Of String)
        Dim divExibirEditArray As New List(Of String)

        If Not String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.DIV) Then
            divExibirArray.AddRange(objConfFormularioWorkFlow.DIV.Split(";"c))
        End If

        If Not String.IsNullOrWhiteSpace(objConfFormularioWorkFlow.DIVEdit) Then
            divExibirEditArray.AddRange(objConfFormularioWorkFlow.DIVEdit.Split(";"c))
        End If

        Dim divDependentList As List(Of String) = FormConfiguration.GetDependentDivs(objConfFormulario.Id)

        Dim objXML As New XmlDocument
        Dim objNodeList As XmlNodeList
        Dim objNode As XmlNode

        Dim strFormPath As String = Ferramentas.Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.xml)

        If File.Exists(strFormPath) Then

            objXML.Load(strFormPath)
            objNodeList = objXML.SelectNodes("*/Objetos")

            For Each objNode In objNodeList(0).ChildNodes

                If objNode.Name.ToUpper.Contains("DIV") AndAlso Not divDependentList.Contains(objNode.Name) Then

                    Dim objDivCntr As DIV = DrataVia.Library.Objects.FindChildObject(Of DIV)(objFormControl, objNode.Name)

                    If Not objDivCntr Is Nothing Then
                        If divExibirArray.Contains(objNode("Apelido").InnerText) AndAlso ControlPermission.AccessVerify(objDivCntr) Then
                            objDivCntr.Visible = True
                        Else
                            objDivCntr.Visible = False
                        End If

                        If divExibirEditArray.Contains(objNode("Apelido").InnerText) Then
                            EnableAll(objDivCntr.Controls)
                        End If

                    End If

                End If

            Next

        End If

    End Sub

#End Region

#Region "AfterSave handler"

    ''' <summary>
    ''' Runs after the form has saved. The late-bound container leaves the forms context and is
    ''' serialized to XML for its alias and saved CodigoAutomatico. It is then made read-only and
    ''' refreshed so the rendered HTML shows the saved values. The record is linked to the workflow
    ''' item and sub-process, and the owning module writes the attachments, named from the automatic
    ''' code and GUID. Errors are logged and reported as ErroFatal.
    ''' </summary>
    Private Sub FormsModel_AfterSave(Container As Object, e As SubjectVOEventArgs)
        Try

            Container.IsFormsContext = False

            Dim objFC As IFormsModel = TryCast(Container, IFormsModel)
            ' The XML is taken before the read-only refresh and passed to GravaAnexosForm, which
            ' rewrites its file links.
            Dim xmlContent As String = objFC.GetToXml(ApelidoForm.ToString.ToUpper, ApelidoForm, e.ValueObject.GetProperty("CodigoAutomatico"))

            Container.IsReadOnly = True

            Container.Refresh()

            Dim objINFO As DLFormularioItemProcesso = New DLFormularioItemProcesso()

            objINFO.Add(ItemParams.ItemProcesso.Item.Id, Integer.Parse(e.ValueObject.GetProperty("CodigoAutomatico")), ApelidoForm.ToString.ToUpper, e.ValueObject.GetProperty("GUID"), DataTools.CurrentUserId, ItemParams.ItemProperties.SubProcessId)

            If objFC IsNot Nothing Then

                ' The module is reached through the control tree rather than Me; with the form
                ' placed in plhForm, the grandparent has to be this module or the cast throws.
                Dim ucc As SelbeRaModule = CType(CType(objFC, UserControl).Parent.Parent, SelbeRaModule)
                CType(objFC, UserControl).ID = "FormsRender"
                ' The file name passed on is "CodigoAutomatico_GUID", for example "42_abc";
                ' GravaArquivoFormulario reads the code back from the part before the first
                ' underscore.
                ucc.GravaAnexosForm(xmlContent, CStr(e.ValueObject.GetProperty("CodigoAutomatico") & "_" & e.ValueObject.GetProperty("GUID")), Container)

            End If

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.AfterSave", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
        End Try

    End Sub

#End Region

#Region "On Saving handler"

    Private Sub FormsModel_OnSaving(Container As Object, e As SubjectVOEventArgs)
        Try
            'knowlodge deleta o cod automatico para workflow, ou seja entra aqui sempre como nova inserção
            Dim objINFO As DLFormularioItemProcesso = New DLFormularioItemProcesso()
            ' Links the workflow item, the record's automatic code, the upper-case alias, its GUID
            ' and the sub-process before the save completes. Failures are logged as a partial save
            ' and reported as ErroFatal.
            objINFO.Add(ItemParams.ItemProcesso.Item.Id, Integer.Parse(e.ValueObject.GetProperty("CodigoAutomatico")), ApelidoForm.ToString.ToUpper, e.ValueObject.GetProperty("GUID"), DataTools.CurrentUserId, ItemParams.ItemProperties.SubProcessId)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.PartialSave", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)
            RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
        End Try
    End Sub

#End Region


#Region "Workflow save methods"

    '''<summary>Responsável por salvar os anexos gerados em html</summary>
    Public Sub GravaAnexosForm(pstrXML As String, pstrFileName As String, Container As Object)
        ' Writes all attachments for a saved form. GravaArquivosForm first copies uploaded files
        ' and rewrites their links in the HTML and XML, which it receives ByRef, so the XML
        ' attachment later points at the item folder. Each attachment configured on the activity
        ' is then created: XML ones from the form XML or a subform listing, and FORM ones as an
        ' HTML or PDF rendering. A failed insert shows an alert and returns without raising an
        ' event; otherwise a history entry is added and Sucesso is raised.
        Dim confFormulario = New DLFormulario().GetInfo_Apelido(ApelidoForm, DataTools.CurrentUserId)

        Dim objDLConfigForm As DLFormularioWorkFlow = New DLFormularioWorkFlow
        Dim config As confFormularioWorkFlow = New confFormularioWorkFlow
        config = objDLConfigForm.GetInfo(ItemParams.AtividadeId, DataTools.CurrentUserId)

        Dim aliasMultiploCA As String = String.Empty
        ' For single forms, the alias prefixes the names of copied uploads. For multiple forms,
        ' the prefix stays empty, giving names such as "_55_photo.jpg".
        If Not config.Multiplo Then
            aliasMultiploCA = ApelidoForm
        End If

        Dim fullPath As String
        ' The True form of the item path is used directly with the file system, here and in
        ' GetExistingItemFromFile, whereas GravaArquivosForm maps the False form through
        ' Server.MapPath.
        fullPath = Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item, True)
        Library.Folders.Create(fullPath, Nothing)

        Dim moduloConfig = Services.Configuration.Modulo.GetInfo(ModuleGuid)
        ' The form is rendered once, and the same HTML is written for every FORM attachment below.
        Dim formHTML As String = GetFormHTML(Container)

        Dim subProcessId = Services.ItemProcesso.SubProcess.GetSubProcessId(ItemParams)
        GravaArquivosForm(formHTML, pstrXML, aliasMultiploCA, fullPath, moduloConfig.Titulo, config.ListaAcessoAnexo, subProcessId)

        Dim dataInclusao = DateTime.Now

        Dim atividadeConfig = Services.Processo.Configuration.Atividade.GetInfo(ItemParams.AtividadeId)
        Dim Anexos = atividadeConfig.Anexos

        Dim xmlDoc = New XmlDocument()
        xmlDoc.LoadXml(pstrXML)
        Dim itemGuid As String = String.Empty
        ' The parent GUID is the first Item/GUID found under a top-level node. It stays empty when
        ' there is none, and GetContentSubForm then lists no child rows.
        For Each Item As XmlNode In xmlDoc.ChildNodes
            If Item.SelectSingleNode("Item/GUID") IsNot Nothing Then
                itemGuid = Item.SelectSingleNode("Item/GUID").InnerText
                Exit For
            End If
        Next

        If atividadeConfig.Anexos IsNot Nothing AndAlso atividadeConfig.Anexos.Count > 0 Then

            For nIndex As Integer = 0 To atividadeConfig.Anexos.Count - 1

                If atividadeConfig.Anexos.ElementAt(nIndex).TipoAnexo = TipoAnexo.XML Then

                    Try
                        ' New File
                        Dim confAnexoNovo As New AnexoItem

                        With confAnexoNovo
                            ' Position decides the content. The first configured attachment
                            ' receives the HTML-decoded form XML, and every later XML attachment
                            ' receives a subform listing built from its format. Blank content
                            ' skips the attachment without creating a record.
                            If nIndex = 0 Then
                                .Content = HttpUtility.HtmlDecode(pstrXML)
                            Else
                                .Content = GetContentSubForm(ItemParams, atividadeConfig.Anexos.ElementAt(nIndex), itemGuid, config.ListaAcessoAnexo)
                            End If

                            If String.IsNullOrWhiteSpace(.Content) Then
                                Continue For
                            End If

                            .AliasAtiv = atividadeConfig.Anexos.ElementAt(nIndex).AliasAnexo
                            .AtividadeId = ItemParams.AtividadeId
                            .Ativo = True
                            .Descricao = String.Format(MngGlossary.GetText("forminfo"), atividadeConfig.Anexos.ElementAt(nIndex).Nome, ValdaRex.Management.Settings.CurrentUser.FullName)
                            .Inclusao = dataInclusao
                            .Item = ItemParams.ItemProcesso.Item
                            .ListaAcesso = config.ListaAcessoAnexo
                            .Modulo = moduloConfig.Titulo
                            .Nome = atividadeConfig.Anexos.ElementAt(nIndex).Nome
                            .NomeArquivo = ""
                            .ProcessoId = ItemParams.Processo.Id
                            .TipoAnexo = TipoAnexo.XML
                            .UserId = DataTools.CurrentUserId
                            .SubProcessId = subProcessId
                            .EtapaId = ItemParams.Etapa.Id
                        End With

                        confAnexoNovo.Id = Services.ItemWorkflow.Anexo.Create(confAnexoNovo)
                        ' An id below 1 means the insert failed; the alert text comes from the
                        ' glossary entry E2, and the whole method ends here.
                        If confAnexoNovo.Id < 1 Then
                            Page.ClientScript.RegisterStartupScript(Page.GetType, "Mensagem", "alert('" & MngGlossary.GetText("E2") & "');", True)
                            Exit Sub
                        End If

                        ' Grava o Arquivo
                        If String.IsNullOrWhiteSpace(atividadeConfig.Anexos.ElementAt(nIndex).AliasAnexo) OrElse atividadeConfig.Anexos.ElementAt(nIndex).AliasAnexo = ApelidoForm Then
                            ' A form file is also written for an XML attachment whose alias is
                            ' blank or equals the form alias, which is the attachment of the form
                            ' itself; subform attachments get no file.
                            GravaArquivoFormulario(atividadeConfig, nIndex, dataInclusao, config, moduloConfig, pstrFileName, subProcessId, fullPath, formHTML)
                        End If
                    Catch ex As Exception
                        ' The child-form session entry is dropped on failure too, and the loop
                        ' goes on with the next attachment.
                        Session.Remove("ItemParamsFormChild")
                        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.GravaAnexosForm", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)

                        If Library.Context.GetContextValue("SelbeRaWorkflowLogInformation") IsNot Nothing Then
                            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.GravaAnexosForm", Library.Context.GetContextValue("SelbeRaWorkflowLogInformation"), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)
                        End If

                        RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
                    End Try

                ElseIf atividadeConfig.Anexos.ElementAt(nIndex).TipoAnexo = TipoAnexo.FORM Then
                    ' FORM attachments go to GravaArquivoFormulario whatever their alias.
                    GravaArquivoFormulario(atividadeConfig, nIndex, dataInclusao, config, moduloConfig, pstrFileName, subProcessId, fullPath, formHTML)
                End If

            Next

        End If

        Try
            Session.Remove("ItemParamsFormChild")
            ' The history text is the glossary "fillform" entry formatted with the form title in
            ' lower case.
            Services.ItemWorkflow.Historico.Create(ItemParams, String.Format(MngGlossary.GetText("fillform"), confFormulario.Titulo.ToLower), HistoryLogLevel.Information, 0, ValdaRex.Management.Settings.CurrentUser.Id)
            RaiseEvent ReturnItem(RetornoAtividade.Sucesso, New List(Of Integer))
        Catch ex As Exception
            Session.Remove("ItemParamsFormChild")
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.GravaAnexosForm", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)

            If Library.Context.GetContextValue("SelbeRaWorkflowLogInformation") IsNot Nothing Then
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "SelbeRaWorkflow.GravaAnexosForm", Library.Context.GetContextValue("SelbeRaWorkflowLogInformation"), DrataVia.Monitoring.EventCodes.WFLFormsFaultRecoverableError, Nothing)
            End If

            RaiseEvent ReturnItem(RetornoAtividade.ErroFatal, New List(Of Integer))
        End Try

    End Sub

    ''' <summary>
    ''' Creates a FORM attachment record, then names its file from the alias, the "code_GUID" name
    ''' and the new id padded to three digits. Example: alias PEDIDO, name "42_abc" and id 7 give
    ''' "PEDIDO_42_abc_007". When the PDF setting is on and generation succeeds, the record points
    ''' at the .pdf file. Otherwise it points at the .htm file, and the rendered HTML is written
    ''' there. Errors are only logged.
    ''' </summary>
    Private Sub GravaArquivoFormulario(atividadeConfig As Atividade, anexoIndex As Integer, insertDate As Date, formWorkflowConfig As confFormularioWorkFlow, moduloInfo As Modulo, pstrFileName As String, subProcessId As Integer, itemPath As String, formHTML As String)
        Try
            Dim confAnexoNovo As New AnexoItem
            With confAnexoNovo
                .AliasAtiv = atividadeConfig.Anexos.ElementAt(anexoIndex).AliasAnexo
                .AtividadeId = ItemParams.AtividadeId
                .Ativo = True
                .Content = ""
                .Descricao = String.Format(MngGlossary.GetText("forminfo"), atividadeConfig.Anexos.ElementAt(anexoIndex).Nome, ValdaRex.Management.Settings.CurrentUser.FullName)
                .Inclusao = insertDate
                .Item = ItemParams.ItemProcesso.Item
                .ListaAcesso = formWorkflowConfig.ListaAcessoAnexo
                .Modulo = moduloInfo.Titulo
                .Nome = atividadeConfig.Anexos.ElementAt(anexoIndex).Nome
                .NomeArquivo = String.Empty
                .ProcessoId = ItemParams.Processo.Id
                .TipoAnexo = TipoAnexo.FORM
                .UserId = DataTools.CurrentUserId
                .SubProcessId = subProcessId
                .EtapaId = ItemParams.Etapa.Id
            End With

            confAnexoNovo.Id = Services.ItemWorkflow.Anexo.Create(confAnexoNovo)
            If confAnexoNovo.Id < 1 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Mensagem", "alert('" & MngGlossary.GetText("E2") & "');", True)
                Exit Sub
            End If


            Dim PdfFileName As String
            Dim NomeArquivo As String = String.Format("{0}_{1}_{2}", ApelidoForm, pstrFileName, confAnexoNovo.Id.ToString("000"))
            PdfFileName = NomeArquivo & ".pdf"

            Dim codigoAutomatico As Integer = 0
            ' The automatic code is the part before the first underscore, 42 in the example; if it
            ' does not parse, the code stays 0.
            Int32.TryParse(pstrFileName.Split("_"c)(0), codigoAutomatico)

            ' The PDF setting defaults to False, and a PDF is attempted only after the record
            ' exists, because its id is part of the viewer address.
            If Library.Settings.GetSetting(Of Boolean)("Lorvavex.SalvarAnexoPDF", False) AndAlso TryGravaPdfArquivoFormulario(PdfFileName, itemPath, confAnexoNovo.Id, codigoAutomatico) Then

                confAnexoNovo.NomeArquivo = PdfFileName
                Services.ItemWorkflow.Anexo.Update(confAnexoNovo)
            Else
                confAnexoNovo.NomeArquivo = NomeArquivo & ".htm"
                Services.ItemWorkflow.Anexo.Update(confAnexoNovo)

                ' The .htm file goes into the item folder under the name just stored on the
                ' record.
                Toolbox.File.Write(itemPath & confAnexoNovo.NomeArquivo, formHTML, DataTools.CurrentUserId)
            End If

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "GravaFormHTML", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsModuleError, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the forms viewer address from the activity, item, record, item process and
    ''' attachment, and has the helper write the PDF into the item folder. The helper's Boolean
    ''' result decides between PDF and HTML.
    ''' </summary>
    Private Function TryGravaPdfArquivoFormulario(pdfFileName As String, itemPath As String, anexoId As Integer, codigoAutomatico As Integer) As Boolean

        Return FormsPdfHelper.GerarPdf(FormsPdfHelper.MontarUrlFormsViewer(ItemParams.AtividadeId, ItemParams.ItemProcesso.Item.Id, codigoAutomatico, ItemParams.ItemProcesso.Id, anexoId), Path.Combine(itemPath, pdfFileName))

    End Function

    ''' <summary>
    ''' Builds the XML of a subform attachment. The child alias is derived from the attachment alias
    ''' and name, and that form's rows for the parent GUID are listed. The first element of
    ''' FormatoAnexo lists the fields, and each row becomes an Item with one CDATA element per
    ''' field. Without a parent GUID or rows, the result is empty, and GravaAnexosForm skips the
    ''' attachment.
    ''' </summary>
    Private Function GetContentSubForm(itemParameters As ItemParametro, attachConfig As AtividadeAnexo, parentGuid As String, listaAcesso As String) As String
        Dim xmlSubForm As String
        Dim subFormItems As DataTable = Nothing
        Dim childAlias = GetChildFormAlias(attachConfig.AliasAnexo, attachConfig.Nome)

        If Not String.IsNullOrWhiteSpace(parentGuid) Then
            subFormItems = FormChildWorkflow.ListChildItems(childAlias, parentGuid)
        End If

        Dim doc As New XmlDocument
        doc.LoadXml(attachConfig.FormatoAnexo)

        If subFormItems IsNot Nothing AndAlso subFormItems.Rows.Count > 0 Then
            xmlSubForm = $"<{attachConfig.AliasAnexo}>"

            For Each row As DataRow In subFormItems.Rows
                xmlSubForm &= "<Item>"

                ' Example: the format "<LINHAS><Nome/><Qtd/></LINHAS>" with one row, Nome "A" and
                ' Qtd 2, under alias LINHAS yields
                ' "<LINHAS><Item><Nome><![CDATA[A]]></Nome><Qtd><![CDATA[2]]></Qtd></Item></LINHAS>".
                ' Every field name must be a column of the listed rows.
                For Each campo As XmlNode In doc.FirstChild.ChildNodes
                    Dim fieldVal = row(campo.Name).ToString
                    If campo.Attributes("controltype") IsNot Nothing AndAlso campo.Attributes("controltype").Value = "FILEUPLOAD" Then
                        ' FILEUPLOAD fields are copied into the item folder and replaced by the
                        ' new file name. The attachment alias joins the attachment alias, the
                        ' field name and the row code, for example "LINHAS.Foto.12". When the copy
                        ' yields nothing, the stored value is kept.
                        fieldVal = CreateFileAttach(itemParameters.ItemProcesso.Item,
                                                    itemParameters.Processo.Id,
                                                    attachConfig.Atividade.Id,
                                                    $"{attachConfig.AliasAnexo}.{campo.Name}.{row("CodigoAutomatico")}",
                                                    childAlias,
                                                    If(row(campo.Name).GetType() Is GetType(DBNull), "", row(campo.Name).ToString),
                                                    attachConfig.Atividade.Nome,
                                                    CInt(row("CodigoAutomatico")),
                                                    campo.Name,
                                                    listaAcesso)

                        If String.IsNullOrWhiteSpace(fieldVal) Then
                            fieldVal = If(row(campo.Name).GetType() Is GetType(DBNull), "", row(campo.Name).ToString)
                        End If
                    End If

                    xmlSubForm &= $"<{campo.Name}><![CDATA[{fieldVal}]]></{campo.Name}>"
                Next
                xmlSubForm &= "</Item>"
            Next
            xmlSubForm &= $"</{attachConfig.AliasAnexo}>"
            ' The XML declaration is added only when rows exist; otherwise the empty string below
            ' is returned.
            Return "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & xmlSubForm
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes every occurrence of the attachment's name, in alias form with a trailing underscore,
    ''' from its alias to get the child form alias. A name like "[n]Main-Sub" is first rewritten to
    ''' "Main_n_Sub" from the bracketed text. Example: name "Main-Sub" with alias "Main_Sub_Items"
    ''' gives "Items". With name "[2]Main-Sub", alias "Main_2_Sub_Items" and 2 read from the
    ''' brackets, the result is also "Items". If the text is not found, the alias comes back
    ''' unchanged.
    ''' </summary>
    Private Function GetChildFormAlias(attAlias As String, attName As String) As String
        If attName.StartsWith("[") AndAlso attName.Contains("-") AndAlso attName.Contains("]") Then
            Dim attNumber As String = Library.Text.GetEnclosedContent(attName, "[", "]", 0, False)
            attName = attName.Replace($"[{attNumber}]", String.Empty)
            attName = attName.Replace("-", $"_{attNumber}_").Trim
        End If

        Return attAlias.Replace($"{attName.Replace("-", "_")}_", String.Empty)
    End Function

    ''' <summary>
    ''' Copies one uploaded subform file into the item folder as a disk attachment. The record is
    ''' created with the placeholder name "formAlias_[ID]_file", renamed with the new id and
    ''' updated, and the file is copied under that name. Example: "/up/Foto.JPG" with alias ITENS
    ''' and id 91 becomes "ITENS_91_foto.jpg". An empty path returns Nothing; a missing source or
    ''' any error is logged and also returns Nothing.
    ''' </summary>
    Private Function CreateFileAttach(workflowItem As ItemWorkflow, ProcessId As Integer, activityId As Integer, attachAlias As String, formAlias As String, originalPath As String, activityName As String, formRowId As Integer, fieldname As String, listaAcesso As String) As String
        If String.IsNullOrWhiteSpace(originalPath) Then
            Return Nothing
        End If

        Try
            If Not Library.Files.FileExists(Server.MapPath(originalPath)) Then
                Throw New Exception(String.Format("Cannot add file {0} to the item. Original file not found.", originalPath))
            End If

            ' get the file name
            Dim fileName As String = originalPath.Substring(originalPath.LastIndexOf("/") + 1).ToLower

            ' set file alias
            Dim fileAlias As String = $"{formAlias}_[ID]_{fileName}"

            ' create the new attach in db
            Dim confAnexoNovo As New AnexoItem
            With confAnexoNovo
                .AliasAtiv = attachAlias
                .AtividadeId = activityId
                .Ativo = True
                .Content = String.Empty
                .Descricao = String.Format(MngGlossary.GetText("fileloaded"), fieldname, activityName, formRowId)
                .Inclusao = Date.Now
                .Item = workflowItem
                .ListaAcesso = listaAcesso
                .Modulo = "Anexa SubFormulario"
                .Nome = fileName
                .NomeArquivo = fileAlias
                .ProcessoId = ProcessId
                .TipoAnexo = TipoAnexo.ARQUIVO_DISCO
                .TipoAnexoInt = 1
                .UserId = ValdaRex.Management.Settings.CurrentUser.Id
            End With
            ' The second argument comes from the append setting, which defaults to False, and is
            ' passed to the attachment service unchanged.
            Dim novoAnexoId As Integer = Services.ItemWorkflow.Anexo.Create(confAnexoNovo, Library.Settings.GetSetting(Of Boolean)("Lorvavex.AppendFormAttachments", False))
            confAnexoNovo.NomeArquivo = confAnexoNovo.NomeArquivo.Replace("_[ID]_", $"_{novoAnexoId}_")

            ' update new attach, set new file name with id
            Services.ItemWorkflow.Anexo.Update(confAnexoNovo)

            ' define the destination path
            fileName = Path.Combine(Services.ItemWorkflow.GetItemPath(workflowItem.Id, True), confAnexoNovo.NomeArquivo)

            ' copy the file to item folder
            File.Copy(Server.MapPath(originalPath), fileName)

            ' GetContentSubForm writes this name into the subform XML in place of the original
            ' path.
            Return confAnexoNovo.NomeArquivo

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Lorvavex.Form.FileAttach", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsModuleError, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Renders the late-bound container to a string and cuts out every block from "&lt;!--NOPRINT"
    ''' to "&lt;!--/NOPRINT--&gt;"; the 15 added characters skip the closing marker. The rest is
    ''' wrapped in an HTML document. When a "&lt;link" tag is present, the first tag found by
    ''' GetEnclosedContent is moved into HEAD. Errors are logged and rethrown to GravaAnexosForm.
    ''' </summary>
    Private Function GetFormHTML(Container As Object) As String

        Try
            Dim builder As New StringBuilder()
            Dim writer As New StringWriter(builder)
            Dim render As New HtmlTextWriter(writer)
            Container.RenderControl(render)

            Dim formHTML As String = builder.ToString()
            Dim startPosition As Integer = 0

            While formHTML.IndexOf("<!--NOPRINT") <> -1
                ' startPosition is the marker index plus 1, so the Substring before it keeps
                ' exactly the text ahead of the marker.
                startPosition = formHTML.IndexOf("<!--NOPRINT") + 1
                formHTML = formHTML.Substring(0, startPosition - 1) & formHTML.Substring(formHTML.IndexOf("<!--/NOPRINT-->", startPosition) + 15)
            End While

            If formHTML.ToLower.IndexOf("<link") <> -1 Then
                Dim Link As String = Library.Text.GetEnclosedContent(formHTML, "<link", "/>", 0, True)
                formHTML = "<HTML><HEAD>" & Link & "</HEAD><BODY>" & formHTML.Replace(Link, "") & "</BODY></HTML>"
            Else
                formHTML = "<HTML><BODY>" & formHTML & "</BODY></HTML>"
            End If

            Return formHTML
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Failure, "GetFormHTML", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsModuleError, Nothing)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Finds each uploaded-file link in the rendered HTML and copies the file into the item folder
    ''' as a disk attachment, unless AnexoExistente finds an up-to-date copy. The link is then
    ''' rewritten in both the XML, as a relative path, and the HTML, as the site URL plus that path.
    ''' Both strings are ByRef, so GravaAnexosForm continues with the rewritten text. An error is
    ''' logged and stops the scan, leaving the links rewritten so far.
    ''' </summary>
    Private Sub GravaArquivosForm(ByRef HTMLContent As String, ByRef XMLContent As String, aliasAnexo As String, itemPath As String, nomeModulo As String, listaAcesso As String, subProcessId As Integer)

        Try
            Dim auxFilePath As String
            Dim auxFileName As String
            Dim startPosition As Integer = 0
            Dim arquivoDestino As String
            Dim confAnexoNovo As AnexoItem
            Dim aliasArq As String

            ' Get Attachs Path
            Dim DestPath As String = Services.ItemWorkflow.GetItemPath(ItemParams.ItemProcesso.Item, False)

            ' Loads the form configuration for the alias; the returned value is not used here.
            FormConfiguration.GetXmlConfig(ApelidoForm)

            ' Each link has the shape <span><a href="...">. After the address is read, the search
            ' moves 15 characters, the length of that opening text, past the match.
            While HTMLContent.IndexOf("<span><a href=""", startPosition) <> -1
                auxFilePath = Library.Text.GetEnclosedContent(HTMLContent, "<span><a href=""", """", startPosition, False)
                startPosition = HTMLContent.IndexOf("<span><a href=""", startPosition) + 15

                auxFilePath = ValdaRex.Management.Settings.ClearSiteUrl(auxFilePath, ValdaRex.Management.Settings.Request.SiteURL)

                ' Only addresses containing "wfcontent", in any letter case, are treated as
                ' uploads; other links stay as they are.
                If Not String.IsNullOrWhiteSpace(auxFilePath) AndAlso auxFilePath.ToLower.Contains("wfcontent") Then

                    auxFileName = auxFilePath.Substring(auxFilePath.LastIndexOf("/") + 1)

                    ' get the attach file name
                    Dim titulo As String = String.Empty
                    ' The title is the element name that holds the path in the XML. Example:
                    ' "...<Foto><![CDATA[/wfcontent/x/a.jpg" becomes "...<Foto" once "><![CDATA["
                    ' is removed, and the text after the last "<" is "Foto". If the path is not in
                    ' the XML, the file name without its extension is used.
                    Dim indx As Integer = XMLContent.IndexOf(auxFilePath)

                    If indx > -1 Then
                        titulo = XMLContent.Substring(0, indx).Replace("><![CDATA[", "")
                        indx = titulo.LastIndexOf("<")
                        If indx > -1 Then
                            titulo = titulo.Substring(indx + 1)
                        End If
                    End If

                    If String.IsNullOrWhiteSpace(titulo) Then
                        titulo = auxFileName.Substring(0, auxFileName.LastIndexOf("."))
                    End If
                    aliasArq = $"{aliasAnexo}_{titulo}"
                    ' The alias is cut to 50 characters, and AnexoExistente matches on the cut
                    ' value.
                    If aliasArq.Length > 50 Then aliasArq = aliasArq.Substring(0, 50)

                    ' Search the attach in Workflow
                    arquivoDestino = AnexoExistente(aliasArq, auxFilePath, itemPath, subProcessId)

                    ' Create new attach
                    If String.IsNullOrWhiteSpace(arquivoDestino) Then

                        ' The id is unknown before the insert, so "[ID]" is a placeholder replaced
                        ' after Create: "PEDIDO_[ID]_a.jpg" with id 55 becomes "PEDIDO_55_a.jpg".
                        Dim newName As String = String.Format("{0}_[ID]_{1}", aliasAnexo, auxFileName)

                        ' Cria uma entrada no banco com o histórico das gravações
                        confAnexoNovo = New AnexoItem
                        With confAnexoNovo
                            .AliasAtiv = aliasArq
                            .AtividadeId = ItemParams.AtividadeId
                            .Ativo = True
                            .Content = String.Empty
                            .Descricao = String.Format(MngGlossary.GetText("uploadedfile"), titulo, ApelidoForm)
                            .Inclusao = Now()
                            .Item = ItemParams.ItemProcesso.Item
                            .ListaAcesso = listaAcesso
                            .Modulo = nomeModulo
                            .Nome = auxFileName
                            .NomeArquivo = newName
                            .ProcessoId = ItemParams.Processo.Id
                            .TipoAnexo = TipoAnexo.ARQUIVO_DISCO
                            .UserId = DataTools.CurrentUserId
                            .SubProcessId = subProcessId
                        End With
                        confAnexoNovo.Id = Services.ItemWorkflow.Anexo.Create(confAnexoNovo, Library.Settings.GetSetting(Of Boolean)("Lorvavex.AppendFormAttachments", False))
                        confAnexoNovo.NomeArquivo = confAnexoNovo.NomeArquivo.Replace("_[ID]_", $"_{confAnexoNovo.Id}_")

                        Services.ItemWorkflow.Anexo.Update(confAnexoNovo)

                        ' newPath 
                        arquivoDestino = DestPath & confAnexoNovo.NomeArquivo

                        ' Both paths are virtual and mapped to disk. File.Copy throws if the
                        ' target already exists, which ends the scan in the catch block.
                        File.Copy(Server.MapPath(auxFilePath), Server.MapPath(arquivoDestino))

                    Else
                        arquivoDestino = DestPath & arquivoDestino
                    End If

                    XMLContent = XMLContent.Replace(auxFilePath, arquivoDestino)

                    ' The HTML holds absolute addresses, so both paths drop their first character
                    ' and get the site URL in front before the replacement.
                    auxFilePath = ValdaRex.Management.Settings.Request.SiteURL & auxFilePath.Substring(1)
                    arquivoDestino = ValdaRex.Management.Settings.Request.SiteURL & arquivoDestino.Substring(1)

                    HTMLContent = HTMLContent.Replace(auxFilePath, arquivoDestino)

                End If

            End While

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "WFWorkflow.Forms.Attachments", ex.ToString(), DrataVia.Monitoring.EventCodes.WFLFormsModuleError, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the stored file name of the newest active attachment with this alias in the
    ''' sub-process, so it can be reused instead of copied again. Nothing is returned when there is
    ''' no such attachment or the service returns no list. Nothing is also returned when the source
    ''' or stored file is missing, or when the source was last written after the stored copy was
    ''' created, so a changed upload gets a new attachment.
    ''' </summary>
    Private Function AnexoExistente(aliasAnexo As String, auxFilePath As String, itemPath As String, subprocessId As Integer) As String

        Dim listAnexos = Services.ItemWorkflow.Anexo.List(ItemParams.ItemProcesso.Item)
        If listAnexos Is Nothing Then Return Nothing

        Dim ultimoAnexo = listAnexos.Where(Function(a) a.SubProcessId = subprocessId AndAlso
                                                        a.AliasAtiv = aliasAnexo AndAlso
                                                        a.Ativo).OrderByDescending(Function(a) a.Inclusao).FirstOrDefault

        If ultimoAnexo IsNot Nothing Then
            If Not Library.Files.FileExists(Server.MapPath(auxFilePath)) OrElse Not Library.Files.FileExists(itemPath & ultimoAnexo.NomeArquivo) Then Return Nothing
            'Ultimo anexo já encontra-se na pasta do item. Neste caso, vamos verificar se já não foi substituído por alguém.
            Dim dataArquivoNovo As DateTime = File.GetLastWriteTime(Server.MapPath(auxFilePath))
            Dim dataArquivoGravado As DateTime = File.GetCreationTime(itemPath & ultimoAnexo.NomeArquivo)
            ' Example: a stored copy created after the upload's last write time is reused.
            If dataArquivoGravado >= dataArquivoNovo Then
                Return ultimoAnexo.NomeArquivo
            End If
        End If

        Return Nothing

    End Function

#End Region


#Region "Form Prefill"

    ''' <summary>
    ''' Finds the record that a single-instance form should reopen. It tries workflow variables for
    ''' the alias first, then the link-table row for this sub-process. Next come link-table rows
    ''' whose GUID appears in a file name among the item's attachments, inactive ones included, and
    ''' last the .htm files in the item folder. Each step returns at its first match, and processId
    ''' is not used.
    ''' </summary>
    Private Function RecuperaIDExistente(ByVal ItemWorkflow As ItemWorkflow, ByVal ApelidoForm As String, ByVal subProcessId As Integer, ByVal processId As Integer) As ExistingFormInfo

        Dim result As ExistingFormInfo
        result.CodigoAutomatico = 0
        result.GUID = Nothing

        'Tenta recuperar carregamento via params
        'Carrega instancia via Variaveis
        Dim variableFormId As String
        ' For alias "Pedido", the variable reads "%%[pedido]PEDIDO/Item/@CodigoAutomatico%%", and
        ' the GUID is read the same way.
        variableFormId = Services.Tools.TrataCamposDinamicos(String.Format("%%[{0}]{1}/Item/@CodigoAutomatico%%", ApelidoForm.ToLower.Trim, ApelidoForm.ToUpper.Trim), ItemParams)

        If Not String.IsNullOrWhiteSpace(variableFormId) AndAlso IsNumeric(variableFormId) Then
            result.CodigoAutomatico = CInt(variableFormId)
            'Recupera GUID da isntancia 
            result.GUID = Services.Tools.TrataCamposDinamicos(String.Format("%%[{0}]{1}/Item/@GUID%%", ApelidoForm.ToLower.Trim, ApelidoForm.ToUpper.Trim), ItemParams)
        End If

        ' A numeric code without a GUID is not enough, and the search falls through to the link
        ' table.
        If result.CodigoAutomatico <> 0 AndAlso Not String.IsNullOrWhiteSpace(result.GUID) Then
            'retorna resultado do mapeamento
            Return result
        End If

        Dim objDLConfigItemForm As New DLFormularioItemProcesso
        ' The rows cover every record of this alias linked to the item; the sub-process filter is
        ' applied below, and only the first matching row is used.
        Dim dtItemForm As DataTable = objDLConfigItemForm.List(ItemWorkflow.Id, 0, ApelidoForm, "", 0)

        'Se o banco de registros possui instancias do item
        If dtItemForm.Rows.Count > 0 Then

            'Se existe instancia para o sub process corrente
            Dim rowFi As DataRow = (From r As DataRow In dtItemForm.Rows Where r("FXI_ISP_N_ID") = subProcessId).FirstOrDefault

            'Identifica preenchimento automatico e recupera codigo automatico da instancia
            If rowFi IsNot Nothing Then

                result.CodigoAutomatico = CInt(rowFi("FXI_N_FOR_N_CODAUTOMATICO"))
                result.GUID = CStr(rowFi("FXI_C_FOR_C_GUID"))
                Return result

            End If

        End If

        'Recupera via Anexos
        'Esta lista somente considera o ultimo anexo salvo para a instancia do workflow
        'Leva em conta anexos INATIVOS
        Dim listAnexo As IEnumerable(Of IWAnexo) = Services.ItemWorkflow.Anexo.List(ItemWorkflow.Id, -1, subProcessId, True, True)
        If listAnexo IsNot Nothing AndAlso listAnexo.Any Then

            ' Rows are tried in table view order. The first row whose GUID occurs in any
            ' attachment file name wins, which matches names such as "ALIAS_code_GUID_007.htm".
            For idxi As Integer = 0 To dtItemForm.DefaultView.Count - 1

                Dim ItemAnexo = From Anexo As IWAnexo In listAnexo
                                Where Anexo.NomeArquivo.Contains(dtItemForm.DefaultView(idxi)("FXI_C_FOR_C_GUID").ToString)
                                Select Anexo

                If ItemAnexo.Any Then

                    result.CodigoAutomatico = CInt(dtItemForm.DefaultView(idxi)("FXI_N_FOR_N_CODAUTOMATICO"))
                    result.GUID = dtItemForm.DefaultView(idxi)("FXI_C_FOR_C_GUID").ToString
                    Return result

                End If

            Next

        End If

        ' The file scan does not filter by sub-process.
        Return GetExistingItemFromFile(ItemWorkflow)

    End Function

    ''' <summary>
    ''' Scans the item folder for .htm files whose name contains the alias followed by an
    ''' underscore, and reads the code and GUID from the rest of the path. Example:
    ''' ".../pedido_42_abc_007.htm" becomes "42_abc_007.htm" once folder and alias are removed,
    ''' giving code 42 and GUID "abc"; "42_abc.htm" gives the same. Files whose code does not parse
    ''' are skipped. With no match, the code is 0 and the GUID empty.
    ''' </summary>
    Private Function GetExistingItemFromFile(ByVal ItemWorkflow As ItemWorkflow) As ExistingFormInfo
        Dim result As ExistingFormInfo
        result.CodigoAutomatico = 0
        result.GUID = String.Empty

        Dim strPath As String = Services.ItemWorkflow.GetItemPath(ItemWorkflow, True)

        If Directory.Exists(strPath) Then
            Dim strFilePath As String
            '================================================================================================
            ' OBSERVACAO PARA MUDANCA DE REGRA - PEGA PRIMEIRO ENCONTRADO
            For i As Integer = 0 To Directory.GetFiles(strPath, "*.htm").Length - 1
                strFilePath = Directory.GetFiles(strPath, "*.htm")(i).ToString()
                If New IO.FileInfo(strFilePath).Name.ToLower.IndexOf(ApelidoForm.ToLower() & "_") > -1 Then
                    Dim arquivoMatch As String = strFilePath.ToString.ToLower.Replace(strPath.ToString.ToLower & ApelidoForm.ToString.ToLower & "_", "")
                    If Not Integer.TryParse(Split(arquivoMatch, "_")(0), result.CodigoAutomatico) Then Continue For
                    result.GUID = Split(Split(arquivoMatch, "_")(1), ".htm")(0)
                    Return result
                End If
            Next
            '================================================================================================
        End If

        ' Retorna vazio
        Return result

    End Function

    ''' <summary>
    ''' The default overload treats the number as a workflow item id.
    ''' </summary>
    Private Function CheckFormExistence(ByVal relatedItemId As Integer, ByVal aliasForm As String) As KeyValuePair(Of Integer, String)
        Return CheckFormExistence(relatedItemId, aliasForm, True)
    End Function

    ''' <summary>
    ''' When isItemWorkflowId is True, the number is a workflow item id, and the first link-table
    ''' row for the alias supplies the code and GUID. Otherwise the number is the record's automatic
    ''' code, looked up in the table named by the alias. A value of 0, a blank alias or an alias
    ''' with characters other than letters, digits and underscores returns early. Returning Nothing
    ''' gives the default pair with Key 0, which the caller reads as not found.
    ''' </summary>
    Private Function CheckFormExistence(ByVal relatedItemId As Integer, ByVal aliasForm As String, isItemWorkflowId As Boolean) As KeyValuePair(Of Integer, String)

        If isItemWorkflowId Then
            Dim dtItemFormProcesso As DataTable = New DLFormularioItemProcesso().List(relatedItemId, 0, aliasForm, "", 0)
            If dtItemFormProcesso Is Nothing OrElse dtItemFormProcesso.Rows.Count < 1 Then
                Return Nothing
            End If

            Return New KeyValuePair(Of Integer, String)(CInt(dtItemFormProcesso.Rows.Item(0).Item("FXI_N_FOR_N_CODAUTOMATICO")), CStr(dtItemFormProcesso.Rows.Item(0).Item("FXI_C_FOR_C_GUID")))

        End If

        If relatedItemId = 0 OrElse String.IsNullOrWhiteSpace(aliasForm) Then
            Return Nothing
        End If

        If Not aliasForm.All(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then
            Return Nothing
        End If

        ' The alias becomes the table name, and the id is formatted from an Integer.
        Dim strSql As String = String.Format("SELECT CODIGOAUTOMATICO, GUID FROM {0} WHERE CODIGOAUTOMATICO = {1}", aliasForm, relatedItemId)

        Dim command As New DACommand(strSql)
        command.CommandType = CommandType.Text
        Dim dtItemForm As System.Data.DataTable = DAContext.ExecuteDataTable("SELBERA", command, "")

        If dtItemForm Is Nothing OrElse dtItemForm.Rows.Count < 1 Then
            Return Nothing
        End If

        Return New KeyValuePair(Of Integer, String)(CInt(dtItemForm.Rows.Item(0).Item("CODIGOAUTOMATICO")), CStr(dtItemForm.Rows.Item(0).Item("GUID")))

    End Function

    ''' <summary>
    ''' Being a value type, each local starts zeroed; the functions still set both fields, so an
    ''' empty result is explicit.
    ''' </summary>
    Private Structure ExistingFormInfo
        Public CodigoAutomatico As Integer
        Public GUID As String
    End Structure

#End Region

End Class
