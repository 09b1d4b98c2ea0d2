' Renders a stored workflow form as a read-only message inside this control. ShowMessage reads the
' aliases and visible DIV list from the message configuration, finds the matching attachment for
' the current process item, and takes the form's automatic code and GUID from it. InicializaForm
' loads the form's .ascx by alias, flags it as a read-only step message, disables its inputs and
' places it in plhForm. InicializaDados then shows DIVs and fills the form's XML data sources from
' attachments. At PreRender, InicializaDIVs hides DIVs not listed in the configuration. Item
' parameters and a load-once flag survive postbacks through ViewState.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml

Imports DrataVia.Objects
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.SelbeRa.UI
Imports DrataVia.Monitoring

Public Class SelbeRaMSG1
    Inherits MessageModule

    ''' <summary>
    ''' The loaded form, seen through IFormsModel; InicializaForm sets it and InicializaDados and
    ''' InicializaDIVs read it.
    ''' </summary>
    Private objFormControl As IFormsModel
    ''' <summary>
    ''' Set by InicializaForm; PreRender uses a non-null value to decide whether a form was set up
    ''' in this request.
    ''' </summary>
    Private objConfFormulario As confFormulario
    Private uccFormulario As UserControl
    ''' <summary>
    ''' Semicolon-separated DIV aliases from the &lt;DIVS&gt; tag, read at PreRender by
    ''' InicializaDIVs.
    ''' </summary>
    Private formsVisibleDivs As String
    Private _MessageConfig As String

    ''' <summary>
    ''' Per instance, so this value starts at zero for every request.
    ''' The context keys are only rewritten when the attachment id differs from the last one this
    ''' instance stored.
    ''' </summary>
    Private loadAttachmentId As Integer = 0

    ''' <summary>
    ''' Only stores the value; ShowMessage takes its configuration as a parameter and does not read
    ''' this property.
    ''' </summary>
    Public Overrides Property MessageConfig As String
        Get
            Return _MessageConfig
        End Get
        Set(ByVal value As String)
            _MessageConfig = value
        End Set
    End Property

    ''' <summary>
    ''' A missing ViewState entry reads as False. It turns True after the data sources and default
    ''' values are loaded, so later postbacks skip that load.
    ''' </summary>
    Public Property isFormsPostBack() As Boolean
        Get
            If ViewState("isFormsPostBack") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("isFormsPostBack"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState.Add("isFormsPostBack", value)
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState so InicializaDados can reach the parameters; the stored object must be
    ''' serializable.
    ''' </summary>
    Private Property SelbeRaMSGItemParams() As Execucao.ItemParametro
        Get
            Return DirectCast(ViewState("SelbeRaMSGItemParams"), Execucao.ItemParametro)
        End Get
        Set(ByVal value As Execucao.ItemParametro)
            ViewState.Add("SelbeRaMSGItemParams", value)
        End Set
    End Property

    ''' <summary>
    ''' The assigned value is discarded.
    ''' </summary>
    Public Overrides WriteOnly Property ProcessId() As Integer
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Overrides Sub ShowMessage(ByVal messageConfig As String, ByVal itemParams As Execucao.ItemParametro)

        ' With "<ALIAS>F1</ALIAS>" and no <ATTALIAS>, both the form and the attachment are looked
        ' up by F1; an <ATTALIAS> tag overrides only the attachment alias.
        Dim apelido As String = Library.Text.GetEnclosedContent(messageConfig, "<ALIAS>", "</ALIAS>", 0, False)

        Dim aliasAnexo As String = apelido

        If messageConfig.Contains("<ATTALIAS>") Then
            aliasAnexo = Library.Text.GetEnclosedContent(messageConfig, "<ATTALIAS>", "</ATTALIAS>", 0, False)
        End If

        formsVisibleDivs = Library.Text.GetEnclosedContent(messageConfig, "<DIVS>", "</DIVS>", 0, False)

        ' The attachment is found by process item id, alias and sub-process id; a null result
        ' leaves the control empty.
        Dim aValue As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(itemParams.ItemProcesso.Id, aliasAnexo, Services.ItemProcesso.SubProcess.GetSubProcessId(itemParams), True)

        If aValue IsNot Nothing Then

            If loadAttachmentId <> aValue.Id Then

                ' HttpContext.Items.Add throws on a key that already exists, so both keys are
                ' removed before being added again with encrypted values.
                HttpContext.Current.Items.Remove("Lorvavex.Forms.LoadAttachmentId")
                HttpContext.Current.Items.Remove("Lorvavex.Forms.LoadItemId")

                HttpContext.Current.Items.Add("Lorvavex.Forms.LoadAttachmentId", Encryption.EncNumber(aValue.Id))
                HttpContext.Current.Items.Add("Lorvavex.Forms.LoadItemId", Encryption.EncNumber(aValue.ItemWorkflowId))

                loadAttachmentId = aValue.Id

            End If

            ' The markers must match exactly, CDATA wrapper included. The automatic code must be
            ' numeric; otherwise the error is reported and the form is not loaded.
            Dim codAuto As String = Library.Text.GetEnclosedContent(aValue.Content, "<CodigoAutomatico><![CDATA[", "]]></CodigoAutomatico>", 0, False)
            Dim formGuid As String = Library.Text.GetEnclosedContent(aValue.Content, "<GUID><![CDATA[", "]]></GUID>", 0, False)

            Dim codigo As Integer
            Try
                ' "42" converts to 42, while text such as "abc" throws; the error is reported and
                ' the form is never loaded.
                codigo = CType(codAuto, Integer)
            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.Error, "SelbeRaWorkflow.Initialize", ex.ToString, EventCodes.SelbeRaWF_MSGFIL001, Nothing)
                Return
            End Try

            ' The form is chosen by the message alias, not by the attachment alias.
            InicializaForm(apelido, codigo, formGuid, itemParams)
        Else
            ' No Data to Load

        End If

    End Sub

    Private Sub InicializaForm(ByVal apelidoForm As String, ByVal codigoAutomatico As Integer, ByVal formGuid As String, ByVal itemParams As Execucao.ItemParametro)

        Try

            If HttpContext.Current IsNot Nothing Then

                ' Add is used only when the key is absent, because Add throws on a duplicate key.
                If HttpContext.Current.Items("LoadDataBaseOnly") Is Nothing Then
                    HttpContext.Current.Items.Add("LoadDataBaseOnly", "True")
                Else
                    HttpContext.Current.Items("LoadDataBaseOnly") = "True"
                End If

            End If

            ' Prepara Workflow
            Dim dlForm As New DLFormulario()

            ' Le as configurações para criar o User Control
            objConfFormulario = dlForm.GetInfo_Apelido(apelidoForm, DataTools.CurrentUserId())

            ' Recupera o Path do User Control
            Dim formPathName As String = Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId(), False)

            ' The control path is the form directory followed by "<alias>.ascx".
            formPathName &= objConfFormulario.Apelido & ".ascx"

            ' Exposes the automatic code under a key tied to the form id, e.g. id 7 gives
            ' "lngFormID_7".
            Context.Items("lngFormID_" & objConfFormulario.Id) = codigoAutomatico

            ' A control that does not implement IFormsModel makes DirectCast throw; the outer
            ' Catch reports it.
            objFormControl = DirectCast(LoadControl(formPathName), IFormsModel)

            If objFormControl IsNot Nothing Then
                objFormControl.IsFormsContext = False
                objFormControl.IsWorkFlowForm = True
                objFormControl.IsReadOnly = True
                objFormControl.IsStepMessage = True

                ' Session.Add replaces any earlier value under this key.
                Me.Session.Add("ItemParamsFormChild", itemParams)

                Context.Items("lngFormID_" & objConfFormulario.Id) = codigoAutomatico

                objFormControl.GUID = formGuid

                ' The attachment keys are removed once the form control has been created.
                Context.Items.Remove("Lorvavex.Forms.LoadAttachmentId")
                Context.Items.Remove("Lorvavex.Forms.LoadItemId")

                ' If the placeholder already holds a control with this alias, that control is
                ' reused and the newly loaded one is dropped; otherwise the placeholder is cleared
                ' and the new control is added. Setting its ID to the alias lets a later call find
                ' it.
                Dim c As Control = plhForm.FindControl(objConfFormulario.Apelido)
                If c Is Nothing Then

                    plhForm.Controls.Clear()

                    uccFormulario = DirectCast(objFormControl, UserControl)

                    uccFormulario.ID = objConfFormulario.Apelido
                    EnableAll(uccFormulario.Controls)

                    plhForm.Controls.Add(uccFormulario)
                Else
                    uccFormulario = DirectCast(c, UserControl)
                    objFormControl = DirectCast(c, IFormsModel)
                End If

                SelbeRaMSGItemParams = itemParams
                InicializaDados()

                ' Every save attempt on the displayed form is cancelled by FormsModel_BeforeSave.
                AddHandler objFormControl.OnBeforeSave, AddressOf FormsModel_BeforeSave

            End If

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Error, "SelbeRaWorkflow.Initialize", ex.ToString, EventCodes.SelbeRaWF_MSGFIL001, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Cancelling here keeps the message view from persisting any data.
    ''' </summary>
    Private Sub FormsModel_BeforeSave(ByVal Container As Object, ByVal e As SubjectVOEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Walks the whole control tree: input and label controls are disabled but kept visible, and
    ''' buttons are given the "NAVIGATE" command name. Errors from one control are swallowed, and
    ''' recursion into its children still runs because it sits outside the Try.
    ''' </summary>
    Private Sub EnableAll(ByVal ControlList As ControlCollection)
        For x = 0 To ControlList.Count - 1
            Try

                ' Web Controls
                If IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.TextBox)) OrElse
                    IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.DropDownList)) OrElse
                    IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.RadioButtonList)) OrElse
                    IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.Label)) OrElse
                    IsTyped(ControlList(x), GetType(FormsFileUpload)) OrElse
                    IsTyped(ControlList(x), GetType(FormsChild)) OrElse
                    IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.CheckBoxList)) Then
                    ' Late-bound calls through CObj, so any matched type that exposes Enabled and
                    ' Visible works.
                    CObj(ControlList(x)).Enabled = False
                    CObj(ControlList(x)).Visible = True

                ElseIf ControlList(x).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_HTMLCONTROL_ASCX") Then

                    DirectCast(ControlList(x), HTMLControl).Enabled = False
                    DirectCast(ControlList(x), Control).Visible = True

                    ' The surrounding labels are enabled again after the control is disabled. If
                    ' either label is missing, the resulting exception is caught and the walk
                    ' continues.
                    DirectCast(DirectCast(ControlList(x), Control).FindControl("lblTextBefore"), System.Web.UI.WebControls.Label).Enabled = True
                    DirectCast(DirectCast(ControlList(x), Control).FindControl("lblTextAfter"), System.Web.UI.WebControls.Label).Enabled = True

                ElseIf ControlList(x).GetType.FullName.ToUpper.Equals("ASP.WFCONTROLS_SELBERA_FORMSACCESSLIST_ASCX") Then
                    DirectCast(ControlList(x), FormsAccessList).Enabled = False
                    DirectCast(ControlList(x), Control).Visible = True

                ElseIf IsTyped(ControlList(x), GetType(System.Web.UI.WebControls.Button)) Then
                    ' Buttons stay enabled; only their command name changes.
                    DirectCast(ControlList(x), System.Web.UI.WebControls.Button).CommandName = "NAVIGATE"

                End If

            Catch ex As Exception

            End Try

            If ControlList(x).Controls.Count > 0 Then
                EnableAll(ControlList(x).Controls)
            End If
        Next
    End Sub

    Private Function IsTyped(ByVal Instance As Object, ByVal InstanceType As Type) As Boolean
        ' True for the exact type or a derived class, so a control that inherits from TextBox also
        ' matches.
        Return Instance.GetType Is InstanceType OrElse Instance.GetType.IsSubclassOf(InstanceType)
    End Function

    ''' <summary>
    ''' First makes every non-dependent DIV named in the form's config file visible. Then, for the
    ''' current activity, each CAMINHO entry whose file name matches a key of the form's
    ''' XmlDataSources loads attachment XML into that data source. If the config file has no Objetos
    ''' element, nodeList(0) throws and InicializaForm's handler reports it.
    ''' </summary>
    Private Sub InicializaDados()

        'Inicializada as Objetos (DIVS)
        Dim dependentDIVs As List(Of String) = Management.Tools.FormConfiguration.GetDependentDivs(objConfFormulario.Id)

        Dim pathName As String = Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId(), Diretorios.TipoArquivo.Config)
        Dim nodeList As XmlNodeList
        Dim objectNode As XmlNode
        Dim X As New XmlDocument()
        If File.Exists(pathName) Then

            X.Load(pathName)

            nodeList = X.SelectNodes("*/Objetos")

            ' Only the children of the first Objetos element are read; names containing "DIV" in
            ' any case qualify.
            For Each objectNode In nodeList(0).ChildNodes
                If objectNode.Name.ToUpper.Contains("DIV") Then
                    If Not dependentDIVs.Contains(objectNode.Name) Then
                        Dim c As DIV = Library.Objects.FindChildObject(Of DIV)(objFormControl, objectNode.Name)
                        If c IsNot Nothing Then
                            c.Visible = True
                        End If
                    End If
                End If
            Next

        End If

        Dim dlFormWF As New DLFormularioWorkFlow()

        ' destaca as abas que foram passadas para visivel ou invisivel
        ' Recupera a atividade sendo executada.
        If Me.SelbeRaMSGItemParams IsNot Nothing Then

            If dlFormWF IsNot Nothing Then

                ' The activity's configuration is looked up by AtividadeId; its Dados field holds
                ' the XML that lists the attachment paths.
                Dim fwf As confFormularioWorkFlow = dlFormWF.GetInfo(Me.SelbeRaMSGItemParams.AtividadeId, DataTools.CurrentUserId)
                'Vefifica se possui dados necessários a serem carregados
                If Not String.IsNullOrWhiteSpace(fwf.Dados) Then
                    DrataVia.Library.Trace.Write($"Dados Necessarios : {fwf.Dados.Length}")
                    Dim DataCarregado As Boolean = False
                    'Carrega a lista de Caminhos de Anexos que serão utilizados 
                    X.LoadXml(fwf.Dados)
                    nodeList = X.GetElementsByTagName("CAMINHO")
                    'Faz o loop para carregar os Anexos e os DataSources de cada Anexo
                    For Each objectNode In nodeList
                        ' Loops over a shallow copy of the table; its values are the same
                        ' XmlDocument instances the form uses, so loading into them updates the
                        ' form.
                        For Each de As Object In CType(objFormControl.XmlDataSources.Clone(), Hashtable)
                            ' Only the file name is compared: CAMINHO "dir/dados.xml" matches the
                            ' key "dados.xml".
                            If de.Key = System.IO.Path.GetFileName(objectNode.InnerText) Then
                                ' The element right after CAMINHO holds the alias passed to the
                                ' attachment lookup.
                                Dim idAtividade As String = objectNode.NextSibling.InnerText
                                DrataVia.Library.Trace.Write($"ID Atividade:{idAtividade} Item{Me.SelbeRaMSGItemParams.ItemProcesso.Id}")
                                Dim aValue As IWAnexo = Services.ItemWorkflow.Anexo.GetInfo(Me.SelbeRaMSGItemParams.ItemProcesso.Id, idAtividade, Services.ItemProcesso.SubProcess.GetSubProcessId(Me.SelbeRaMSGItemParams), True)
                                If aValue IsNot Nothing Then
                                    DrataVia.Library.Trace.Write($"Anexo Encontrado {aValue.Id}")
                                    DrataVia.Library.Trace.Write($"Conteudo Anexo {Library.Text.ClearString(aValue.Content)}")
                                    CType(objFormControl.XmlDataSources(System.IO.Path.GetFileName(objectNode.InnerText)), XmlDocument).LoadXml(aValue.Content)
                                End If
                                ' Set on any key match, even when no attachment was found.
                                DataCarregado = True
                            End If
                        Next
                    Next

                    ' The data sources and default values are loaded only on the first pass; the
                    ' flag stored in ViewState blocks later loads.
                    If Not isFormsPostBack Then
                        If DataCarregado Then
                            ' The child FormsControl is looked up under the fixed id
                            ' "FormsControl1"; without it, nothing is loaded and the flag stays
                            ' False.
                            Dim formsObject As FormsControl = Library.Objects.FindChildObject(Of FormsControl)(uccFormulario, "FormsControl1")
                            If formsObject IsNot Nothing Then
                                DrataVia.Library.Trace.Write($"FormControl - {uccFormulario}")
                                formsObject.LoadDataSources(True)
                                formsObject.LoadDefaultValues()
                                isFormsPostBack = True
                            End If
                        End If
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Hides each non-dependent DIV whose Apelido child text is not in formsVisibleDivs; e.g. with
    ''' "A;B", a DIV with Apelido C is hidden. It runs after InicializaDados has made them visible,
    ''' so the configured list sets the final visibility. Dependent DIVs are left untouched by both
    ''' methods.
    ''' </summary>
    Private Sub InicializaDIVs()
        Dim divs_Visiveis As New List(Of String)
        divs_Visiveis.AddRange(formsVisibleDivs.Split(CType(";", Char)))

        'Inicializada as Objetos (DIVS)
        Dim dependentDIVs As List(Of String) = Management.Tools.FormConfiguration.GetDependentDivs(objConfFormulario.Id)

        Dim pathName As String = Diretorios.GetPathName(objConfFormulario.PortalID, objConfFormulario.AreaID, objConfFormulario.Id, DataTools.CurrentUserId(), Diretorios.TipoArquivo.Config)
        Dim nodeList As XmlNodeList
        Dim objectNode As XmlNode
        Dim X As New XmlDocument()
        If File.Exists(pathName) Then

            X.Load(pathName)

            nodeList = X.SelectNodes("*/Objetos")

            For Each objectNode In nodeList(0).ChildNodes
                If objectNode.Name.ToUpper.Contains("DIV") Then
                    If Not dependentDIVs.Contains(objectNode.Name) Then
                        Dim c As DIV = Library.Objects.FindChildObject(Of DIV)(objFormControl, objectNode.Name)
                        If c IsNot Nothing Then
                            If Not divs_Visiveis.Contains(objectNode("Apelido").InnerText) Then
                                c.Visible = False
                            End If
                        End If
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Runs only when InicializaForm assigned a form configuration during this request.
    ''' </summary>
    Private Sub SelbeRaMSG1_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If objConfFormulario IsNot Nothing Then
            InicializaDIVs()
        End If
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' On first load, the boolean setting (default False) is written into the hidden field
            ' as "True" or "False".
            breaklineinputhidden.Text = CStr(Settings.GetSetting(Of Boolean)("SelbeRa.BreakLines", False))
        End If
    End Sub
End Class
