' Hosts a dynamically loaded form user control inside a portal module and turns each save of that
' form into a workflow item. On the first request, Inicializar resolves the form from the
' configured activity and stores its id, alias and control path in ViewState. On every request,
' LoadAscx rebuilds the control from those values and subscribes to its OnAfterSave event. A save
' either finds an existing item or creates a new one, records the link and attachments, then runs
' the item at the configured entry point. When the workflow finishes, RedirectForm either leaves
' the page or swaps the form for a closing panel.
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.Library
Imports DrataVia.Monitoring

Imports System.Text.RegularExpressions
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox

Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Execucao
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects.Interfaces

Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.ValdaRex.Management
Imports DrataVia.SelbeRa.Structs

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.SelbeRa.UI

Partial Public Class LorvavexFormContainer
    Inherits ModulesFactory
    Implements ILicensedModule


#Region "Module Configuration"
    ''' <summary>
    ''' Fixed registration values returned as constants; the GUID strings are passed through
    ''' unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property Interactive() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "EE0CECF3-7546-4337-A891-554B84632517"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "LORVAVEX-Form"
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As String
        Get
            Return "SelbeRa"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleOwner() As String
        Get
            Return "F45E434C-7D25-4b32-99FC-78B03B05D8CF"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "zuriformcontainer.aspx"
        End Get
    End Property

    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState because Inicializar runs only on the first request, while the save handler
    ''' reads the alias on a postback; the getter returns Nothing until Inicializar has set it.
    ''' </summary>
    Private Property ApelidoForm As String
        Get
            Return Me.ViewState("ApelidoForm")
        End Get
        Set(value As String)
            Me.ViewState.Add("ApelidoForm", value)
        End Set
    End Property
    ''' <summary>
    ''' The six metadata keys are read back through GetMetaValue: activityid in Inicializar,
    ''' processid and entrypointid when the item is created and run, processuserid as the fallback
    ''' user, and the two textbox values in RedirectForm.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As List(Of Metadata)
        Get
            Dim myList As New List(Of Metadata)

            AddMetaData(myList, Metadata.InputTypes.BindControl, "activityid", "activityid", 0)
            AddMetaData(myList, Metadata.InputTypes.BindControl, "processid", "processid", 0)
            AddMetaData(myList, Metadata.InputTypes.BindControl, "entrypointid", "entrypointid", 0)
            AddMetaData(myList, Metadata.InputTypes.BindControl, "processuserid", "processuserid", 0)

            AddMetaData(myList, Metadata.InputTypes.Textbox, "urlredirectfield", "urlredirectfield", "")
            AddMetaData(myList, Metadata.InputTypes.Textbox, "endingtextfield", "endingtextfield", "")

            Return myList
        End Get
    End Property

    Public Overrides Function GetText(ByVal NameKey As String) As String
        ' Falls back to the key itself, so an unknown key such as "Save" is shown as "Save" rather
        ' than as an empty string.
        Return IIf(Not (String.IsNullOrEmpty(MngGlossary.GetText(NameKey))), MngGlossary.GetText(NameKey), NameKey)
    End Function

    ''' <summary>
    ''' When the Lorvavex.Forms.UseLorvavexForms setting is on, the module reports itself unlicensed
    ''' whatever the feature license says. A missing setting counts as off.
    ''' </summary>
    Public Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        If Library.Settings.GetSetting("Lorvavex.Forms.UseLorvavexForms", False) Then
            Return False
        End If
        ' Page_Load checks the same feature id again, so an unlicensed feature stops the page even
        ' when this method is never called.
        Return SELVILOR.License.Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96")
    End Function
#End Region

#Region "ViewState"
    ''' <summary>
    ''' Each ViewState-backed property returns 0, "" or False when its key is absent; StateBag.Add
    ''' replaces an existing value, so a setter can be called more than once.
    ''' </summary>
    Public Property ActivityId() As Integer
        Get
            If Me.ViewState("ActivityId") Is Nothing Then
                Return 0
            Else
                Return Me.ViewState("ActivityId")
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("ActivityId", Value)
        End Set
    End Property

    Public Property FormId() As Integer
        Get
            If Me.ViewState("FormId") Is Nothing Then
                Return 0
            Else
                Return Me.ViewState("FormId")
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("FormId", Value)
        End Set
    End Property

    Public Property FormRegID() As Integer
        Get
            If Me.ViewState("FormRegID") Is Nothing Then
                Return 0
            Else
                Return Me.ViewState("FormRegID")
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("FormRegID", Value)
        End Set
    End Property

    Public Property OutputType() As Integer
        Get
            If Me.ViewState("OutputType") Is Nothing Then
                Return 0
            Else
                Return Me.ViewState("OutputType")
            End If
        End Get
        Set(ByVal value As Integer)
            Me.ViewState.Add("OutputType", Value)
        End Set
    End Property

    Public Property LoadReturnASCX() As String
        Get
            If Me.ViewState("LoadReturnASCX") Is Nothing Then
                Return ""
            Else
                Return Me.ViewState("LoadReturnASCX")
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("LoadReturnASCX", Value)
        End Set
    End Property

    Public Property FlagRedirect() As Boolean
        Get
            If Me.ViewState("FlagRedirect") Is Nothing Then
                Return False
            Else
                Return Me.ViewState("FlagRedirect")
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("FlagRedirect", value)
        End Set
    End Property

    Private Property FullPathModuleLoad() As String
        Get
            If Me.ViewState("FullPathModuleLoad") Is Nothing Then
                Return ""
            Else
                Return Me.ViewState("FullPathModuleLoad")
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FullPathModuleLoad", value)
        End Set
    End Property

    Private Property FileNameModule() As String
        Get
            If Me.ViewState("FileNameModule") Is Nothing Then
                Return ""
            Else
                Return Me.ViewState("FileNameModule")
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FileNameModule", value)
        End Set
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' An Integer initialised to Nothing starts at 0, which the getter treats as "not resolved
    ''' yet".
    ''' </summary>
    Private _ExecUserId As Integer = Nothing
    Private ReadOnly Property ExecUserId As Integer
        Get
            Dim retValue As Integer
            ' Any nonzero id counts as True here, so a resolved id is cached; a result of 0 is
            ' looked up again on every call.
            If _ExecUserId Then
                retValue = _ExecUserId
            Else
                _ExecUserId = DataTools.CurrentUserId()
                ' With no signed-in user, the processuserid metadata value supplies the executing
                ' user.
                If _ExecUserId = 0 Then _ExecUserId = Me.GetMetaValue("processuserid")
                retValue = _ExecUserId
            End If
            Return retValue
        End Get
    End Property

    Private _ExecUserName As String = Nothing
    Private ReadOnly Property ExecUserName As String
        Get
            ' A cached "N/A" is also non-blank, so the NotFound event below is raised only on the
            ' first call that fails to resolve a name.
            If Not String.IsNullOrWhiteSpace(_ExecUserName) Then Return _ExecUserName
            ' Reuses the signed-in user's name when it matches the resolved id, avoiding a user
            ' lookup.
            If (Not UserInfoManager.CurrentUser Is Nothing AndAlso UserInfoManager.CurrentUser.Id = ExecUserId) Then
                _ExecUserName = UserInfoManager.CurrentUser.FullName
            Else
                If ExecUserId = 0 Then
                    _ExecUserName = "N/A"
                Else
                    Dim ExecUser As IUserInfo = UserInfoManager.GetUser(ExecUserId)
                    If (Not ExecUser Is Nothing) Then
                        _ExecUserName = ExecUser.FullName
                    Else
                        _ExecUserName = "N/A"
                    End If
                End If
            End If
            If _ExecUserName = "N/A" Then
                Dim TextMessage As String = "Lorvavex User could Not be defined for exec on page" & DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Title & String.Format("[{0}]", DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Id)
                DrataVia.Monitoring.Events.Raise(EventTypes.NotFound, "LORVAVEX FORMS START", TextMessage)
            End If
            Return _ExecUserName
        End Get
    End Property

#End Region

#Region "Page Events"
    ''' <summary>
    ''' Ordering matters: Inicializar fills ViewState only on the first request, and LoadAscx must
    ''' then run on every request because dynamically added controls are not recreated by ASP.NET;
    ''' without it, postback data and the OnAfterSave event would be lost.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not SELVILOR.License.Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96") Then
            Monitoring.Events.Raise(EventTypes.Attention, "SelbeRa Container", "Client license not found for SelbeRa module")
            Exit Sub
        End If

        If Not Page.IsPostBack Then
            Inicializar()
        End If

        LoadAscx()

    End Sub

    Private Sub Inicializar()
        'Carrega as informações do formulário
        Dim FormularioBO As New DrataVia.SelbeRa.Management.DLFormulario
        Dim OFormulario As New confFormulario
        Dim strPath As String = ""


        'Get ID from MetaData codeblock.
        ActivityId = Me.GetMetaValue("activityid")

        Dim AtividadeInfo As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ActivityId)
        ' An activity that is not found or has id 0 leaves FormId at 0, so LoadAscx loads nothing.
        If AtividadeInfo IsNot Nothing AndAlso AtividadeInfo.Id <> 0 Then 'formulario sem atividade, não preenche
            Dim bO As New DrataVia.SelbeRa.Management.DLFormularioWorkFlow()
            Dim ActivityFormInfo As confFormularioWorkFlow = bO.GetInfo(ActivityId, ExecUserId)

            OFormulario = FormularioBO.GetInfo_Apelido(ActivityFormInfo.Apelido, ExecUserId)
            If OFormulario IsNot Nothing AndAlso OFormulario.Id <> 0 Then
                FormId = OFormulario.Id
                ' gera o objeto de callBack laço de interceptação
                Me.ViewState.Remove("CodigoAut")

                ' Errors while reading the item's code are only logged, so the form still loads
                ' without it.
                Try
                    Dim SolId = IdItemWorkflow
                    Dim SolGuid = ItemFormGuid

                    ' Both FrmItemId and FrmGUID must be present in the query string; the stored
                    ' code is later put in Context.Items by LoadAscx.
                    If SolId.HasValue AndAlso Not String.IsNullOrWhiteSpace(SolGuid) Then
                        Dim TheCod As Integer
                        TheCod = New DLFormularioItemProcesso().GetCodigoAutomaticoByGUID(SolId.Value, SolGuid)

                        If TheCod > 0 Then Me.ViewState.Item("CodigoAut") = TheCod
                    End If

                Catch ex As Exception
                    Monitoring.Events.Raise(EventTypes.MustBeCorrected, "SelbeRa.UI.FormContainer.Inicializar", ex.ToString, EventCodes.ControlSubTypeInitializationError)
                End Try


                ApelidoForm = OFormulario.Apelido

                'Retorna o path do arquivo online ou temporário
                strPath = Ferramentas.Diretorios.GetPathName(OFormulario.PortalID, OFormulario.AreaID, OFormulario.Id, ExecUserId)

                ''Nome do arquivo a ser carregado
                FileNameModule = OFormulario.Apelido + ".ascx"

                ''Carrega o User Control
                FullPathModuleLoad = strPath + FileNameModule
            End If
        End If
    End Sub

    Private ReadOnly Property IdItemWorkflow() As Integer?
        Get
            Dim qryStr As String
            qryStr = HttpContext.Current.Request.QueryString("FrmItemId")

            If Not String.IsNullOrWhiteSpace(qryStr) Then
                ' FrmItemId carries an encrypted number; DecNumber turns it into the workflow item
                ' id.
                Return Encryption.DecNumber(qryStr)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Private ReadOnly Property ItemFormGuid() As String
        Get
            Return HttpContext.Current.Request.QueryString("FrmGUID")
        End Get
    End Property

    Private Sub LoadAscx()
        '===================================================================
        ' Carrega o Formulario
        '-------------------------------------------------------------------
        Try

            ' FormId is 0 when Inicializar found no form, so the placeholder stays empty.
            If Not (FormId = 0) Then
                'Carrega os dados do usercontrol
                wucFormulario = CType(CType(LoadControl(FullPathModuleLoad), UserControl), IFormsModel)
                ' The handler must be attached on each request because the control instance is new
                ' each time.
                AddHandler wucFormulario.OnAfterSave, AddressOf Me.FormsModel_AfterSave

                ' evento de Save do Form

                ' adiciona código de autorização no Context.Items
                If Not (Me.ViewState("CodigoAut") Is Nothing) Then
                    ' Context.Items lasts for one request only, so the code is copied from
                    ' ViewState every time; FormId 12 gives the key "lngFormID_12".
                    Me.Context.Items(String.Format("lngFormID_{0}", Me.FormId)) = Me.ViewState("CodigoAut")
                End If
                wucFormulario.IsFormsContext = True
                plhForms.Controls.Add(wucFormulario)
            End If

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.MustBeCorrected, "SelbeRa.UI.FormContainer.LoadAscx", ex.ToString, EventCodes.ControlSubTypeInitializationError)
        End Try
    End Sub

#End Region

#Region "Event Form Save"

    ''' <summary>
    ''' The steps run in order: find or create the item, link it to the saved record, store
    ''' attachments, then start the workflow. Any failure, including a non-numeric CodigoAutomatico
    ''' in Int32.Parse, is logged and stops the rest.
    ''' </summary>
    Private Sub FormsModel_AfterSave(ByVal Container As Object, ByVal e As SubjectVOEventArgs)
        Try
            Dim formInfo As SelbeRa.UI.FormsBase = CType(Container, SelbeRa.UI.FormsBase)
            Dim itemValues As IValueObject = e.ValueObject

            ' cria o item
            Dim SolItem As IWItemProcesso
            SolItem = CreateLorvavexItem(formInfo, itemValues)
            ' Nothing means no item was found or creation failed; in the creation case an alert
            ' has already been registered.
            If SolItem Is Nothing Then
                Exit Sub
            End If


            ' inclui no DLFormularioItemProcessos
            Dim bO As New DrataVia.SelbeRa.Management.DLFormularioItemProcesso()
            ' The alias is stored in upper case alongside the item id, the saved record's code and
            ' GUID, and the user.
            bO.Add(SolItem.Item.Id, Int32.Parse(e.ValueObject.GetProperty("CodigoAutomatico")), ApelidoForm.ToString.ToUpper, e.ValueObject.GetProperty("GUID"), ExecUserId)

            'Grava os anexos e imagens
            Dim CamposfileBO As New FormsTools(ApelidoForm, ActivityId, SolItem, ExecUserName, ExecUserId, 0)
            CamposfileBO.GravaAnexosForm(Container, e)


            ExecEntryPoint(SolItem)

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.MustBeCorrected, "SelbeRa.UI.FormContainer.SendEmailAfterSave", ex.ToString, EventCodes.ControlSubTypeInitializationError)

        End Try
    End Sub

    ''' <summary>
    ''' A FrmItemId in the query string selects an existing item, filtered by the configured
    ''' process. Without it, a new item is created through a Manager.
    ''' </summary>
    Private Function CreateLorvavexItem(ByVal formInfo As SelbeRa.UI.FormsBase, ByVal itemValues As IValueObject) As IWItemProcesso
        Dim processId As Integer = Me.GetMetaValue("processid")
        ' item enviado do formulário?
        If IdItemWorkflow.HasValue Then
            ' item do formulário cadastrado no workflow
            Dim pSOL As IWItemProcesso = DrataVia.WFWorkflow.Services.ItemProcesso.List(IdItemWorkflow.Value, processId)?.FirstOrDefault
            Return pSOL
        Else
            ' novo item
            MyManager = New Manager(ExecUserId, CType(3, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType)) ' client_tech = workflow online
            MyManager.CreateItem(ExecUserId, processId, 1, 1, "")

            'verificando o retorno da criação
            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Page.ClientScript.RegisterStartupScript(GetType(String), "ErrorExec", "alert('Ocorreu um erro na geração da solicitação. Tente novamente mais tarde.');", True)
                Return Nothing
            End If

            ' workflow object from manager
            Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso
        End If
    End Function

    Private Sub ExecEntryPoint(ByVal itemProcessInfo As IWItemProcesso)
        Dim processId As Integer = Me.GetMetaValue("processid")
        Dim entryPointId As Integer = Me.GetMetaValue("entrypointid")

        ' A new Manager replaces the one used by CreateLorvavexItem. This one only adds the item at
        ' the configured entry point.
        MyManager = New Manager(ExecUserId, CType(3, DrataVia.WFWorkflow.Objects.Constantes.InterfaceType))    ' client_tech = workflow online
        ' Adds the item at the entry point taken from metadata; the check below mirrors the one in
        ' CreateLorvavexItem.
        MyManager.AddItem(itemProcessInfo, entryPointId)

        'verificando o retorno da criação
        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            ' The same "ErrorExec" key is used for every alert, and ClientScript registers a given
            ' type and key only once per request, so only the first alert in a request is sent.
            Page.ClientScript.RegisterStartupScript(GetType(String), "ErrorExec", "alert('Ocorreu um erro no processamento da solicitação. Tente novamente mais tarde.');", True)
            Exit Sub
        End If

        ' Subscribed only after AddItem succeeds and before ExecWorkflow, so completion is
        ' reported only for an item that was actually added.
        AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado

        MyManager.ExecWorkflow()

    End Sub

    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)
        ' ReturnMessage is a serialized RetornoProcessamento.
        Dim MyResult As RetornoProcessamento = Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage)

        ' Only a count of exactly 1 stops here; e.g. InterfaceErrorItemCount 0 and ErrorItemCount
        ' 1 shows the second alert, while both at 0 lead to RedirectForm.
        If MyResult.InterfaceErrorItemCount = 1 Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ErrorExec", "alert('A solicitação nao pode ser concretizada. Entre em contato com o responsável.');", True)
            Exit Sub
        End If
        If MyResult.ErrorItemCount = 1 Then
            Page.ClientScript.RegisterStartupScript(GetType(String), "ErrorExec", "alert('Ocorreu um erro no processamento da solicitação. Entre em contato com o responsável.');", True)
            Exit Sub
        End If

        RedirectForm()

    End Sub

    Private Sub GravaAnexosForm(ByVal formInfo As SelbeRa.UI.FormsBase, ByVal itemValues As IValueObject)
        Dim FormularioBO As New DrataVia.SelbeRa.Management.DLFormulario
        ' Reloads the form definition by FormId so its alias can be passed to GetToXml together
        ' with the form's own CodigoAutomatico.
        Dim OFormulario = FormularioBO.GetInfo_FormID(FormId, ExecUserId)

        formInfo.GetToXml("TESTE", OFormulario.Apelido, formInfo.CodigoAutomatico)

    End Sub

#End Region

#Region "Form Redirect Function"

    Private Sub RedirectForm()
        Dim redirectUrl As String = Me.GetMetaValue("urlredirectfield")

        ' With a redirect URL set, Response.Redirect(url, True) ends the response, so the form in
        ' the placeholder is never replaced.
        If Not String.IsNullOrWhiteSpace(redirectUrl) Then
            ' se hover redirect, faz e nem muda o form do portal
            Response.Redirect(redirectUrl, True)
            Exit Sub
        End If

        ' limpa o form e chama
        plhForms.Controls.Clear()

        Dim return_ As FormsReturn = LoadControl(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "WFControls/SelbeRa/FormsReturn.ascx")
        Dim FormularioBO As New DrataVia.SelbeRa.Management.DLFormulario
        Dim OFormulario = FormularioBO.GetInfo_FormID(FormId, ExecUserId)
        ' The closing text always comes from the module's endingtextfield metadata, even when
        ' empty, and overrides the stored form value.
        OFormulario.TextoFechamento = Me.GetMetaValue("endingtextfield")
        return_.Formulario = OFormulario

        plhForms.Controls.Add(return_)
    End Sub
#End Region

#Region "Campos Formulario"
    ' funções para configuração e montagem de string de acordo com os parametros
    ' responsavel pela seleção dos arquivos a serem enviados por e-mail
    Private Function GetParameter(ByVal QueryString As String) As Hashtable
        Dim QueryDictionary As New Hashtable
        ' Captures only the five named keys, case-sensitively and without anchoring, e.g.
        ' "PortalId=3&TabId=7" gives PortalId "3" and TabId "7"; Hashtable.Add throws if a key
        ' appears twice.
        Dim RegExp As New Regex("(?<ID>PortalId|TabId|MenuId|pagId|AreaId)=(?<Value>[^&]+)")

        Dim Matches As MatchCollection = RegExp.Matches(QueryString)

        Dim i As Integer
        For i = 0 To (Matches.Count - 1)
            QueryDictionary.Add(Matches(i).Groups("ID").Value, Matches(i).Groups("Value").Value)
        Next

        Return QueryDictionary
    End Function

    Private Function SubstituiConteudoForm(ByVal original As String) As String
        Dim replaced As String = original
        ' A Nothing input is treated as an empty string, so the result is "".
        If original Is Nothing Then
            replaced = String.Empty
        End If
        ' The lazy (.*?) stops at the nearest closing "%%", so "%%Nome%% e %%Cidade%%" gives two
        ' tokens, not one.
        Dim pattern As String = "%%(.*?)%%"
        Return Regex.Replace(replaced, pattern, New MatchEvaluator(AddressOf RetornaConteudoApelido))
    End Function

    Private Function RetornaConteudoApelido(ByVal match As Match) As String
        Dim valor As String = String.Empty
        If (match IsNot Nothing) AndAlso match.Success AndAlso (Not String.IsNullOrEmpty(match.Value)) Then
            ' Group 1 holds the name between the markers, e.g. "%%Nome%%" gives "Nome".
            valor = RetornaConteudoApelido(match.Groups(1).Value.Replace("%%", String.Empty))
        End If
        Return valor
    End Function

    ''' <summary>
    ''' Resolves a field name to the current value of the matching control in the loaded form. A
    ''' control type not handled here, a missing control or an error returns the token unchanged,
    ''' e.g. "%%Nome%%", so unresolved placeholders stay visible.
    ''' </summary>
    Private Function RetornaConteudoApelido(ByVal strApelido As String) As String
        Try
            Dim formControl As UserControl
            formControl = CType(Me.wucFormulario, UserControl)

            Dim obj As Control = FindControlByName(strApelido, formControl)
            If (TypeOf obj Is System.Web.UI.WebControls.TextBox) Then
                Return CType(obj, System.Web.UI.WebControls.TextBox).Text
            ElseIf (TypeOf obj Is System.Web.UI.WebControls.RadioButtonList) Then
                Return CType(obj, System.Web.UI.WebControls.RadioButtonList).SelectedValue
            ElseIf (TypeOf obj Is System.Web.UI.WebControls.DropDownList) Then
                Return CType(obj, System.Web.UI.WebControls.DropDownList).SelectedValue
            ElseIf (TypeOf obj Is System.Web.UI.WebControls.CheckBoxList) Then
                ' Selected values are joined with ";", e.g. items A, B and C with A and C selected
                ' give "A;C"; with none selected the result is "".
                Dim valorCheckList As String = String.Empty
                Dim x As Integer
                For x = 0 To CType(obj, System.Web.UI.WebControls.CheckBoxList).Items.Count - 1
                    If CType(obj, System.Web.UI.WebControls.CheckBoxList).Items(x).Selected Then
                        If (Not String.IsNullOrEmpty(valorCheckList)) Then
                            valorCheckList = valorCheckList & ";"
                        End If
                        valorCheckList &= CType(obj, System.Web.UI.WebControls.CheckBoxList).Items(x).Value
                    End If
                Next

                Return valorCheckList
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Attention, "SelbeRa.UI.FormContainer.RetornaConteudoApelido", String.Format("RetornaConteudoApelido(""{0}"") : {1}", If(strApelido, "{NOTHING}"), ex.ToString))
        End Try

        Return String.Format("%%{0}%%", strApelido)
    End Function

    ''' <summary>
    ''' Tries FindControl on the given control first, then searches its children depth-first; the
    ''' first match wins. An empty name or a Nothing control returns Nothing.
    ''' </summary>
    Private Function FindControlByName(ByVal strName As String, ByVal objControl As Control) As Control
        Dim objChildControl As Control = Nothing
        Dim objReturnControl As Control = Nothing

        If Not String.IsNullOrEmpty(strName) AndAlso (objControl IsNot Nothing) Then
            objReturnControl = objControl.FindControl(strName)

            If (objReturnControl Is Nothing) AndAlso (objControl.HasControls()) Then
                'controle nao encontrado a raíz, procura nos filhos
                For Each objChildControl In objControl.Controls
                    objReturnControl = FindControlByName(strName, objChildControl)

                    If (objReturnControl IsNot Nothing) Then
                        Exit For
                    End If
                Next
            End If
        End If

        Return objReturnControl
    End Function
#End Region

#Region "Page Field"
    ''' <summary>
    ''' Set by LoadAscx on each request; RetornaConteudoApelido reads field values through it.
    ''' </summary>
    Private wucFormulario As IFormsModel
#End Region

    ''' <summary>
    ''' Replaced by CreateLorvavexItem and again by ExecEntryPoint, so it refers to the most recent
    ''' Manager.
    ''' </summary>
    Private MyManager As Manager
End Class
