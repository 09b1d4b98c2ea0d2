' Shows a workflow form read-only. It decodes encrypted request parameters, works out which form
' to show from the activity's form configuration or from the attachment, loads that form's user
' control into PlhForms, and fills the control's XML data sources from stored attachments. During
' Load, LoadAscx builds and fills the control, and EnableAll then walks the whole control tree to
' disable inputs. At PreRender the control is found again by the ID that LoadAscx gave it, and
' CheckVisibleDivs hides the DIVs that are not configured as visible. Decoded ids and derived
' paths are cached in ViewState for postbacks, and loaded configuration objects are cached in
' fields for the current request only.
Imports System
Imports System.Linq
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports DrataVia.SelbeRa.UI
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.Execucao

Public Partial Class FormsViewer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Resolved once through GetFormId and then kept in ViewState. A failed resolution stores 0,
    ''' and because the key is then no longer Nothing, that 0 is kept on later postbacks too.
    ''' </summary>
    Public Property FormId As Integer
        Get
            If ViewState("FormId") Is Nothing Then
                ViewState.Add("FormId", GetFormId())
            End If
            Return ViewState("FormId")
        End Get
        Set(value As Integer)
            ' ViewState.Add replaces any value already stored under the key, so the setter
            ' overwrites the cached id.
            ViewState.Add("FormId", value)
        End Set
    End Property

    ''' <summary>
    ''' The activity, item, item-process, automatic-code and attachment ids all follow one pattern.
    ''' Each is decoded from its named request parameter on first access and then held in ViewState,
    ''' so postbacks reuse the values decoded on the first request.
    ''' </summary>
    Private ReadOnly Property ActivityId As Integer
        Get
            If ViewState("ActivityId") Is Nothing Then
                ViewState.Add("ActivityId", GetParamValue("ATIVIDADEID"))
            End If
            Return ViewState("ActivityId")
        End Get
    End Property

    Private ReadOnly Property ItemWorkflowId As Integer
        Get
            If ViewState("ItemId") Is Nothing Then
                ViewState.Add("ItemId", GetParamValue("ITEMID"))
            End If
            Return ViewState("ItemId")
        End Get
    End Property

    Private ReadOnly Property ItemProcessId As Integer
        Get
            If ViewState("ItemProcessId") Is Nothing Then
                ViewState.Add("ItemProcessId", GetParamValue("ITEMPROCESSID"))
            End If
            Return ViewState("ItemProcessId")
        End Get
    End Property

    Private ReadOnly Property CodigoAutomatico As Integer
        Get
            If ViewState("CodigoAutomatico") Is Nothing Then
                ViewState.Add("CodigoAutomatico", GetParamValue("CODIGOID"))
            End If
            Return ViewState("CodigoAutomatico")
        End Get
    End Property

    Private ReadOnly Property AttachmentId As Integer
        Get
            If ViewState("AttachmentId") Is Nothing Then
                ViewState.Add("AttachmentId", GetParamValue("ANEXOID"))
            End If
            Return ViewState("AttachmentId")
        End Get
    End Property

    ''' <summary>
    ''' Cached in a field for this request only and filled from the decoded item-process id on first
    ''' use. ItemAttachment and LoadAscx both depend on it.
    ''' </summary>
    Private _CurrentItemProcess As IWItemProcesso = Nothing
    Private ReadOnly Property CurrentItemProcess As IWItemProcesso
        Get
            If _CurrentItemProcess Is Nothing Then
                _CurrentItemProcess = DrataVia.WFWorkflow.Services.ItemProcesso.GetInfo(ItemProcessId)
            End If
            Return _CurrentItemProcess
        End Get
    End Property

    ''' <summary>
    ''' Decrypts a numeric request parameter. A missing or undecodable value is logged as a warning
    ''' and yields 0, which GetFormId and LoadAscx test for.
    ''' </summary>
    Private Function GetParamValue(paramName As String) As Integer
        Try
            Return Library.Encryption.DecNumber(Request(paramName))
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning_, "FormsViewer", String.Format("Cannot retrieve parameter {0}", paramName), Monitoring.EventCodes.UnSpecified, Nothing)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Defaults to "LAST" when no DIVMODE parameter is sent. CheckVisibleDivs only branches on the
    ''' value "HISTORY".
    ''' </summary>
    Private ReadOnly Property DivMode As String
        Get
            If ViewState("DivMode") Is Nothing Then
                If String.IsNullOrWhiteSpace(Request("DIVMODE")) Then
                    ViewState.Add("DivMode", "LAST")
                Else
                    ViewState.Add("DivMode", Request("DIVMODE"))
                End If

            End If
            Return ViewState("DivMode")
        End Get
    End Property

    Private _FormWorkflowConfig As confFormularioWorkFlow = Nothing
    Private ReadOnly Property FormWorkflowConfig As confFormularioWorkFlow
        Get
            ' Reloaded while it is missing or has AtividadeId 0, so an activity without a form
            ' configuration is queried again on every access rather than cached.
            If _FormWorkflowConfig Is Nothing OrElse _FormWorkflowConfig.AtividadeId = 0 Then
                Dim dlConfFormWorkflow As New DLFormularioWorkFlow
                _FormWorkflowConfig = dlConfFormWorkflow.GetInfo(ActivityId, DataTools.CurrentUserId)
            End If
            Return _FormWorkflowConfig
        End Get
    End Property

    Private _ItemAttachment As IWAnexo = Nothing
    Private ReadOnly Property ItemAttachment As IWAnexo
        Get
            ' Uses the same reload rule. The lookup also passes whether the item process is
            ' finished, so CurrentItemProcess must resolve before the attachment can be read.
            If _ItemAttachment Is Nothing OrElse _ItemAttachment.AtividadeId = 0 Then
                _ItemAttachment = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(AttachmentId, CurrentItemProcess.Finalizado)
            End If
            Return _ItemAttachment
        End Get
    End Property

    Private _FormConfig As confFormulario = Nothing
    Private Property FormConfig As confFormulario
        Get
            ' A missing or Id-0 value is reloaded by FormId. The setter lets GetFormId store a
            ' configuration it found by alias.
            If _FormConfig Is Nothing OrElse _FormConfig.Id = 0 Then
                Dim dlForm As New DLFormulario
                _FormConfig = dlForm.GetInfo_FormID(FormId, DataTools.CurrentUserId)
            End If
            Return _FormConfig
        End Get
        Set(value As confFormulario)
            _FormConfig = value
        End Set
    End Property

    ''' <summary>
    ''' The alias comes first from the activity's workflow configuration, then from the attachment's
    ''' activity alias, and otherwise from the attachment file name. The alias is then turned into a
    ''' form id. Every failure is logged and returns 0.
    ''' </summary>
    Private Function GetFormId() As Integer
        Try
            ' All three ids must decode to nonzero. The exception is caught below, so the form id
            ' simply becomes 0.
            If ActivityId = 0 OrElse ItemWorkflowId = 0 OrElse CodigoAutomatico = 0 Then
                Throw New Exception("Cannot retrieve item id to fetch data!")
            End If
            Dim formAlias As String = String.Empty
            If FormWorkflowConfig Is Nothing OrElse FormWorkflowConfig.AtividadeId = 0 Then
                If ItemAttachment IsNot Nothing Then
                    formAlias = ItemAttachment.AliasAtiv
                    If String.IsNullOrWhiteSpace(formAlias) AndAlso Not String.IsNullOrWhiteSpace(ItemAttachment.NomeArquivo) Then
                        formAlias = ItemAttachment.NomeArquivo
                        ' Cuts up to three trailing "_" segments from the file name, e.g.
                        ' "Pedido_12_3_7.xml" becomes "Pedido_12_3", then "Pedido_12", then
                        ' "Pedido". A name with fewer underscores stops shrinking once none
                        ' remain.
                        For i As Integer = 0 To 2
                            Dim pos As Integer = formAlias.LastIndexOf("_")
                            If pos > -1 Then
                                formAlias = formAlias.Substring(0, pos)
                            End If
                        Next
                    End If
                End If
            Else
                formAlias = FormWorkflowConfig.Apelido
            End If
            ' No alias means no form can be looked up, so this is treated like the missing-id
            ' case.
            If String.IsNullOrWhiteSpace(formAlias) Then
                Throw New Exception("Cannot recover form alias !")
            End If
            Dim dlForm As New DLFormulario
            ' This also fills FormConfig, so the FormConfig getter does not load it again by id. The
            ' field is read back, not the getter: for an alias of no form (Id 0) the getter would
            ' reload by FormId, which is still being resolved here, and call this again.
            FormConfig = dlForm.GetInfo_Apelido(formAlias, DataTools.CurrentUserId())
            Return _FormConfig.Id
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning_, "FormsViewer", ex.ToString(), Monitoring.EventCodes.UnSpecified, Nothing)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The user control file is named after the form alias: alias "Pedido" gives "Pedido.ascx", and
    ''' LoadAscx turns that into the control ID "Pedido_ascx".
    ''' </summary>
    Private ReadOnly Property FileNameModule As String
        Get
            Return String.Format("{0}.ascx", FormConfig.Apelido)
        End Get
    End Property

    ''' <summary>
    ''' The directory for the form's portal, area and id, followed by the ascx file name. It is
    ''' built once and cached in ViewState.
    ''' </summary>
    Private ReadOnly Property FullPathModuleLoad As String
        Get
            If ViewState("FullPathModuleLoad") Is Nothing Then
                Dim strDirPath As String = Ferramentas.Diretorios.GetPathName(FormConfig.PortalID, FormConfig.AreaID, FormConfig.Id, DataTools.CurrentUserId(), False)
                ViewState.Add("FullPathModuleLoad", strDirPath & FileNameModule)
            End If
            Return ViewState("FullPathModuleLoad")
        End Get
    End Property

    ''' <summary>
    ''' The stored XML ("Dados") of the activity's workflow configuration, or empty when the
    ''' activity has none. An empty value makes LoadAscx skip attachment loading and treat the data
    ''' as already loaded.
    ''' </summary>
    Private ReadOnly Property DadosAnexo As String
        Get
            If ViewState("DadosAnexo") Is Nothing Then
                If FormWorkflowConfig Is Nothing OrElse FormWorkflowConfig.AtividadeId = 0 Then
                    ViewState.Add("DadosAnexo", String.Empty)
                Else
                    ViewState.Add("DadosAnexo", FormWorkflowConfig.Dados)
                End If

            End If
            Return ViewState("DadosAnexo")
        End Get
    End Property

    ''' <summary>
    ''' The form control must be in the tree before EnableAll walks it, so LoadAscx has to run
    ''' first.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadAscx()
        EnableAll(Me.Controls)
    End Sub

    Private Sub LoadAscx()
        ' Marks the current request with "LoadDataBaseOnly" = "True" before the form control is
        ' loaded, so code running later in this request can read the flag.
        If (HttpContext.Current IsNot Nothing) Then
            If HttpContext.Current.Items("LoadDataBaseOnly") Is Nothing Then
                HttpContext.Current.Items.Add("LoadDataBaseOnly", "True")
            Else
                HttpContext.Current.Items("LoadDataBaseOnly") = "True"
            End If
        End If

        Dim objWAtividade As Atividade = Nothing
        Dim objWProcesso As Global.DrataVia.WFWorkflow.Objects.Processo = Nothing
        Dim etapaAtual As New EtapaItem
        Dim etapaProcessoAtual As New EtapaProcesso
        Dim etapaItemAtual As IEnumerable(Of EtapaItem)
        Try
            ' With no form id nothing can be loaded. The throw jumps to the catch below, which
            ' logs it, and the placeholder stays empty.
            If FormId = 0 Then
                Throw New Exception("Form Id could not be recovered!")
            End If

            Dim objFormControl As FormsBase = Nothing
            ' LoadControl compiles the ascx at the configured path. A file that is not a FormsBase
            ' makes the DirectCast throw, which is handled by the same catch.
            objFormControl = DirectCast(LoadControl(FullPathModuleLoad), FormsBase)
            ' The ID must match the one FormsViewer_PreRender searches for, since both derive it
            ' from FileNameModule the same way.
            objFormControl.ID = FileNameModule.Replace(".", "_")

            ' Only when an automatic code was supplied: the code is published in Context.Items
            ' under "lngFormID_" plus the form id (e.g. "lngFormID_12"), and the control gets the
            ' item's GUID for this form alias.
            If (CodigoAutomatico > 0) Then
                Context.Items(String.Concat("lngFormID_", FormId)) = CodigoAutomatico
                Dim dlItemProcess As New DLFormularioItemProcesso
                objFormControl.GUID = dlItemProcess.GetItemGuid(ItemWorkflowId, CodigoAutomatico, FormConfig.Apelido, 0)
            End If


            ' Adding the control to the placeholder runs its lifecycle up to the page's current
            ' stage, before the data sources are filled below.
            PlhForms.Controls.Add(objFormControl)

            objWAtividade = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ActivityId)
            Dim processId As Integer = 0
            ' A missing activity does not stop loading; the process id is taken from the
            ' attachment instead.
            If objWAtividade Is Nothing Then
                'This occurs when attachments are recovered, since then we do not deliver the activity id as parameter
                processId = ItemAttachment.ProcessoId
            Else
                processId = objWAtividade.ProcessoId
            End If

            objWProcesso = Global.DrataVia.WFWorkflow.Services.Processo.GetInfo(processId)
            ' The first step returned for the item process is taken as the current step. If none
            ' is returned, the fresh EtapaItem and EtapaProcesso created above are used as they
            ' are.
            etapaItemAtual = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.List(CurrentItemProcess.Id, -1, False, 0, Nothing).OfType(Of EtapaItem)()
            If etapaItemAtual.Count > 0 Then
                etapaAtual = etapaItemAtual(0)
                etapaProcessoAtual = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(etapaAtual.EtapaId)
                ' The step is refreshed from its process configuration, and its item-process id,
                ' creator and managers are overwritten from the loaded item and step
                ' configuration.
                etapaAtual.EtapaId = etapaProcessoAtual.Id
                etapaAtual.ItemProcessoId = CurrentItemProcess.Item.Id
                etapaAtual.ListaEdicao = String.Empty
                etapaAtual.UserPriority = 0
                etapaAtual.Gestores = etapaProcessoAtual.Gestores
                etapaAtual.UsuCriador = CurrentItemProcess.Item.UsuOwner
                etapaAtual.UsuVinculado = 0
            End If

            ' The item, step and process are published as request context value "WFLParams", and
            ' the subprocess lookup below reads them through ItemParam.
            Dim ItemParam As New ItemParametro(CurrentItemProcess, etapaAtual, objWProcesso, etapaProcessoAtual)
            Library.Context.SetContextValue("WFLParams", ItemParam)

            Dim DadosCarregados As Boolean = False
            Dim CarregouDatasource As Boolean = False
            Dim CarregouHasWFCheck As Boolean = False
            ' Each CAMINHO element holds a path whose file name must equal a key of the control's
            ' XmlDataSources, e.g. "C:\dados\cliente.xml" matches key "cliente.xml".
            If Not String.IsNullOrEmpty(DadosAnexo) Then
                Dim xdoc As New XmlDocument
                xdoc.LoadXml(DadosAnexo)
                Dim DataSources As XmlNodeList = xdoc.GetElementsByTagName("CAMINHO")
                For Each node As XmlNode In DataSources
                    ' The loop enumerates a clone of the data-source table, while the XmlDocument
                    ' it fills is taken from the live table by key.
                    For Each Ds As Object In CType(objFormControl.XmlDataSources.Clone(), Hashtable)
                        If Ds.Key = System.IO.Path.GetFileName(node.InnerText) Then
                            ' The element that follows CAMINHO carries the value used to find the
                            ' stored attachment for this item process and subprocess.
                            Dim AnexoValue As String = node.NextSibling.InnerText
                            Dim objAnexo As IWAnexo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(CurrentItemProcess.Id, AnexoValue, DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(ItemParam), True)
                            If objAnexo IsNot Nothing Then
                                ' The matching data-source document is replaced with the
                                ' attachment's content. The flags are only set when at least one
                                ' attachment was found.
                                CType(objFormControl.XmlDataSources(System.IO.Path.GetFileName(node.InnerText)), XmlDocument).LoadXml(objAnexo.Content)
                                DadosCarregados = True
                                CarregouDatasource = True
                                CarregouHasWFCheck = True
                            End If
                        End If
                    Next
                Next
            Else
                ' PARA OS ANEXOS CRIADOS INICIALMENTE SEM USAR O IWFORM
                DadosCarregados = True
                CarregouDatasource = True
                CarregouHasWFCheck = True
            End If

            ' Data sources and default values are only pushed into the form on the first request,
            ' not on postbacks.
            If Not Page.IsPostBack Then
                If DadosCarregados Then
                    Dim frm As DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl = Library.Objects.FindChildObject(Of DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl)(objFormControl, "FormsControl1")
                    If frm IsNot Nothing Then
                        If CarregouHasWFCheck Then
                            ' Late-bound property sets on the control that contains
                            ' "FormsControl1".
                            CObj(frm.Parent).HasWorkflowCheckedXmlSource = True
                        End If
                        If CarregouDatasource Then
                            CObj(frm.Parent).IsWorkFlowForm = True
                        End If
                        frm.LoadDataSources(True)
                        frm.LoadDefaultValues()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure while building the form is logged and swallowed, so the page still
            ' renders whatever was added so far.
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning_, "SelbeRa.Workflow.FormsViewer", ex.ToString(), Monitoring.EventCodes.CXXXXXX_WFWorkflow, Nothing)
        Finally
            ' The Finally only clears local references. The control already added to PlhForms
            ' stays in the page.
            objWAtividade = Nothing
            objWProcesso = Nothing
            etapaAtual = Nothing
            etapaProcessoAtual = Nothing
            etapaItemAtual = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Hides every DIV of the form whose alias is not configured as visible. DIVs are matched by
    ''' alias through GetFormDivs, and the matching control names are then hidden.
    ''' </summary>
    Private Sub CheckVisibleDivs(objFormControl As FormsBase)
        Dim divDictionary As Dictionary(Of String, String) = GetFormDivs()
        If divDictionary.Count = 0 Then
            Return
        End If
        Dim visibleDIVs As New List(Of String)
        Dim invisibleDIVs As New List(Of String)
        Dim confFormWorkFlow As New DLFormularioWorkFlow

        ' History view of an inactive attachment shows only the DIVs configured for the activity
        ' that produced that attachment.
        If DivMode = "HISTORY" AndAlso Not ItemAttachment.Ativo Then
            Dim itemFormWorkflowConfig As confFormularioWorkFlow

            itemFormWorkflowConfig = confFormWorkFlow.GetInfo(ItemAttachment.AtividadeId, DataTools.CurrentUserId)
            If itemFormWorkflowConfig Is Nothing OrElse itemFormWorkflowConfig.AtividadeId = 0 Then
                Return
            End If
            AddDIVsToCollection(visibleDIVs, itemFormWorkflowConfig.DIV)
        Else
            ' A multiple-entry configuration shows only the current activity's DIVs.
            If FormWorkflowConfig.Multiplo Then
                AddDIVsToCollection(visibleDIVs, FormWorkflowConfig.DIV)
            Else
                'list all anexos of this itemprocesso
                If Not String.IsNullOrWhiteSpace(FormWorkflowConfig.DIV) Then
                    ' Otherwise the current DIVs are shown plus those configured on other
                    ' activities' attachments that share the same activity alias.
                    Dim anexos As IEnumerable(Of IWAnexo) = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(ItemWorkflowId, ItemAttachment.ProcessoId, False, True)
                    'For each anexo, show the div filled, or the first div of origin
                    AddDIVsToCollection(visibleDIVs, FormWorkflowConfig.DIV)

                    Dim anexosFiltered As New List(Of IWAnexo)
                    If anexos IsNot Nothing Then
                        anexosFiltered.AddRange(From anexo In anexos Where anexo.AtividadeId <> FormWorkflowConfig.AtividadeId AndAlso anexo.AliasAtiv = ItemAttachment.AliasAtiv)
                    End If
                    For Each anexo As IWAnexo In anexosFiltered
                        Dim configAnexo As confFormularioWorkFlow
                        configAnexo = confFormWorkFlow.GetInfo(anexo.AtividadeId, DataTools.CurrentUserId)
                        ' A missing configuration for any such attachment returns early, leaving
                        ' every DIV visible.
                        If configAnexo Is Nothing OrElse configAnexo.AtividadeId = 0 Then
                            Return
                        End If
                        AddDIVsToCollection(visibleDIVs, configAnexo.DIV)
                    Next
                End If
            End If
        End If

        ' Entries whose alias is not in the visible list are collected by control name, e.g. with
        ' {"A"->"DIV1", "B"->"DIV2"} and visible "A", only DIV2 is hidden.
        invisibleDIVs.AddRange((From d In divDictionary Where Not visibleDIVs.Contains(d.Key)).Select(Function(d) d.Value))
        If invisibleDIVs.Any() Then
            For Each dv As String In invisibleDIVs
                Dim invisibleDiv As DIV = Library.Objects.FindChildObject(Of DrataVia.SelbeRa.Toolbox.Web.UI.DIV)(objFormControl, dv)
                If invisibleDiv IsNot Nothing Then
                    invisibleDiv.Visible = False
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Splits a ";"-separated list of DIV aliases and appends those not already present, e.g.
    ''' "A;B;A" adds A and B once.
    ''' </summary>
    Private Sub AddDIVsToCollection(ByRef visibleDIVs As List(Of String), strDIVs As String)
        If Not String.IsNullOrWhiteSpace(strDIVs) Then
            Dim arrConfDivs() As String = strDIVs.Split(";"c)
            For Each divName As String In arrConfDivs
                If Not visibleDIVs.Contains(divName) Then
                    visibleDIVs.Add(divName)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps DIV alias to control name for each DIV in the form's structure XML, skipping dependent
    ''' DIVs. A missing structure file gives an empty map, and CheckVisibleDivs then changes
    ''' nothing.
    ''' </summary>
    Private Function GetFormDivs() As Dictionary(Of String, String)
        Dim divDictionary As New Dictionary(Of String, String)
        Dim dependentDivs As List(Of String) = Management.Tools.FormConfiguration.GetDependentDivs(FormConfig.Id)
        Dim divs As XmlNodeList
        Dim nodeDiv As XmlNode
        Dim xmldoc As New XmlDocument
        Dim strPathXml As String = Ferramentas.Diretorios.GetPathName(FormConfig.PortalID, FormConfig.AreaID, FormConfig.Id, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.Estrutura)
        If IO.File.Exists(strPathXml) Then
            xmldoc.Load(strPathXml)
            divs = xmldoc.SelectNodes("*/Objetos")
            ' Only the children of the first "Objetos" element under the root are examined.
            For Each nodeDiv In divs(0).ChildNodes
                ' A node counts as a DIV when its name contains "DIV" in any letter case.
                ' Dependent DIVs are compared by exact name.
                If nodeDiv.Name.ToUpper.Contains("DIV") AndAlso Not dependentDivs.Contains(nodeDiv.Name) Then
                    Dim alias_obj As String = Library.Text.GetEnclosedContent(nodeDiv.InnerXml, "<Apelido>", "</Apelido>", 0, False)
                    ' The alias is the text between <Apelido> tags in the node's inner XML. A
                    ' duplicate alias makes Add throw, and nothing here catches it.
                    divDictionary.Add(alias_obj, nodeDiv.Name)
                End If
            Next
        End If
        Return divDictionary
    End Function

    ''' <summary>
    ''' Recursively makes input and display controls disabled but visible, and turns every button
    ''' into a "NAVIGATE" command. An exception on one control is ignored and the walk goes on.
    ''' </summary>
    Private Sub EnableAll(ControlList As ControlCollection)
        Dim i As Integer
        For i = 0 To ControlList.Count - 1 Step 1
            Try
                If IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.TextBox)) OrElse _
                    IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.DropDownList)) OrElse _
                    IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.RadioButtonList)) OrElse _
                    IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.Label)) OrElse _
                    IsTyped(ControlList(i), GetType(FormsFileUpload)) OrElse _
                    IsTyped(ControlList(i), GetType(FormsChild)) OrElse _
                    IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.CheckBoxList)) Then

                    ' Late-bound calls, so each matched type only needs public Enabled and Visible
                    ' members.
                    CType(ControlList(i), Object).Enabled = False
                    CType(ControlList(i), Object).Visible = True
                ElseIf ControlList(i).GetType().FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX") Then
                    Dim htmlc As SelbeRa.UI.HTMLControl = CType(ControlList(i), SelbeRa.UI.HTMLControl)
                    htmlc.Enabled = False
                    htmlc.Visible = True
                    CType(htmlc.FindControl("lblTextBefore"), System.Web.UI.WebControls.Label).Enabled = True
                    CType(htmlc.FindControl("lblTextAfter"), System.Web.UI.WebControls.Label).Enabled = True
                    ' Leaves this level's loop entirely, so the HTML control's own children and
                    ' any later siblings at this level are not processed.
                    Exit For
                ElseIf ControlList(i).GetType().FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX") Then
                    Dim AccessList As SelbeRa.UI.FormsAccessList = CType(ControlList(i), SelbeRa.UI.FormsAccessList)
                    AccessList.Enabled = False
                    AccessList.Visible = True
                ElseIf IsTyped(ControlList(i), GetType(System.Web.UI.WebControls.Button)) Then
                    DirectCast(ControlList(i), System.Web.UI.WebControls.Button).CommandName = "NAVIGATE"
                End If
            Catch ex As Exception
            End Try
            ' The recursion runs even when handling of the control itself threw.
            If ControlList(i).Controls.Count > 0 Then
                EnableAll(ControlList(i).Controls)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches the exact type or any subclass of it. Interfaces are not matched.
    ''' </summary>
    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean
        Return Instance.GetType() Is InstanceType OrElse Instance.GetType().IsSubclassOf(InstanceType)
    End Function

    ''' <summary>
    ''' Runs after Load, so the form control added by LoadAscx can be found by the ID derived from
    ''' FileNameModule.
    ''' </summary>
    Private Sub FormsViewer_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Dim objFormControl As FormsBase = Nothing
        objFormControl = DirectCast(PlhForms.FindControl(FileNameModule.Replace(".", "_")), FormsBase)
        CheckVisibleDivs(objFormControl)
    End Sub

End Class
