' Page code-behind that configures a workflow activity to attach a form. It chooses the form, maps
' the form's XML data sources to other activities, picks which DIV sections are shown and
' editable, and sets up the form message tab. On first load, Page_Load fills the captions, then
' RecuperaItem reads the saved configuration and drives PopulaComboFormulario, LoadXML, LoadDIV,
' LoadDados and LoadMessages to restore the controls. The ListAtividade dictionary is rebuilt on
' every request and feeds each repeater row's activity dropdown. On OK, btnok_Click saves the form
' record, AtualizaAtividade rewrites the activity's attachments and copies attachment formats to
' other activities, and SaveMessage stores the message settings.
Imports DrataVia.WFWorkflow.Services
Imports System.Data.SqlClient
Imports System.Xml
Imports DrataVia.SelbeRa.Management
Imports System.IO
Imports System.Web.UI
Imports DrataVia.SelbeRa.Structs
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services.UI
Imports System.Text

Public Class SelbeRaWorkflow
    Inherits ComponentEditorFactory

    ''' <summary>
    ''' Defines the ID of current module
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "3AAA48DC-9426-4270-9B3B-407C8C094769"
        End Get
    End Property

#Region " Private Members "
    ''' <summary>
    ''' Maps a display name to the value stored for a data-source mapping: the attachment alias when
    ''' the activity has one, otherwise the activity Id. As an instance field it starts empty on
    ''' each request, so MontaListaAtividades rebuilds it every time.
    ''' </summary>
    Dim ListAtividade As Dictionary(Of String, String)

#End Region

#Region " Methods "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The glossary "edition" text serves as a format template, and the lower-cased "T92" text
        ' fills its {0} placeholder.
        Page.Title = String.Format(Globalization.Glossary.GetText("edition", Nothing), MngGlossary.GetText("T92").ToLower())

        If Not IsPostBack Then
            ' Runs before RecuperaItem so both context dropdowns already carry the ProcessId when
            ' RecuperaItem selects their saved values.
            TrataRegionalization()
            RecuperaItem()
            Dim process As Global.DrataVia.WFWorkflow.Objects.Processo = Global.DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)
            ' The area Id of the workflow's process goes through EncNumber before it is placed in
            ' the query string of the new-form link.
            lnkNewForm.NavigateUrl = String.Format("/WFAdmin/SelbeRa/FormEdit.aspx?AreaId={0}", DrataVia.Library.Encryption.EncNumber(process.AreaId))
        End If
        ' Sits outside the IsPostBack check so the activity list also exists on postbacks, when
        ' the repeater may be rebound. If LoadXML already built it during the first load, the
        ' Count check turns this call into a no-op.
        MontaListaAtividades()
    End Sub


    ''' <summary>
    ''' Fills ListAtividade once per request from the process's activities, skipping the activity
    ''' being edited and any activity with a blank FormatoAnexo. Example of the duplicate rule:
    ''' activities 5 and 7, both named Aprovacao with no alias, give Aprovacao -&gt; 5 and
    ''' Aprovacao[7] -&gt; 7. Two activities sharing alias PED give a single PED -&gt; PED entry,
    ''' because the stored value already matches.
    ''' </summary>
    Private Sub MontaListaAtividades()
        If ListAtividade Is Nothing OrElse ListAtividade.Count <= 0 Then
            ListAtividade = New Dictionary(Of String, String)
            Dim activities = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, "", "", Nothing)
            For i = 0 To activities.Count - 1
                ' não pode pegar a própria atividade do workflow inicial
                ' se tiver um nome ou apelido específico então não precisa pegar o nome da atividade
                ' apelido repetido então tem que ter no final de nome da atividade o Id da mesma para diferenciar do apelido que está anexo na mesma atividade
                If activities(i).Id <> ItemId AndAlso Not String.IsNullOrWhiteSpace(activities(i).FormatoAnexo) Then
                    Dim activityDisplayName As String
                    Dim activityId As String
                    ' An alias wins over the name and doubles as the stored value, so all
                    ' activities with the same alias collapse into one entry.
                    If Not String.IsNullOrWhiteSpace(activities(i).AliasAnexo) Then
                        activityDisplayName = activities(i).AliasAnexo
                        activityId = activityDisplayName
                    Else
                        activityDisplayName = activities(i).Nome
                        activityId = activities(i).Id
                    End If
                    If Not ListAtividade.ContainsKey(activityDisplayName) Then
                        ListAtividade.Add(activityDisplayName, activityId)
                    ElseIf ListAtividade(activityDisplayName) <> activityId Then
                        ' The key collides but points to a different value, so the activity Id is
                        ' appended to keep the key unique.
                        activityDisplayName = activityDisplayName & "[" & activities(i).Id & "]"
                        ListAtividade.Add(activityDisplayName, activityId)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads every label, button and tab caption from the glossaries and wires the client-side
    ''' CancelEdit handler to the cancel button.
    ''' </summary>
    Private Sub TrataRegionalization()
        lblseldiv.Text = MngGlossary.GetText("seldiv")
        lblseldisdiv.Text = MngGlossary.GetText("seldisdiv")
        lblformname.Text = MngGlossary.GetText("T92")
        lblacesso.Text = MngGlossary.GetText("T126")
        chkmultiplo.Text = MngGlossary.GetText("T104")
        lblDescricao.Text = MngGlossary.GetText("T125")
        lblacesso.Text = Globalization.Glossary.GetText("accesslist", Nothing)
        lblItemId.Text = MngGlossary.GetText("setitemid")
        btnOK.Text = Globalization.Glossary.GetText("ok", Nothing)
        btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        '*********************** Form Messages Section *********************************
        chkShowMsg.Text = MngGlossary.GetText("enableformmessage")
        chkUseDefaulTitleTabForm.Text = MngGlossary.GetText("usedefaulttitle")

        chkUseDefaulTitleTabMsg.Text = MngGlossary.GetText("usedefaulttitle")
        lblTitleTabForm.Text = MngGlossary.GetText("tabtitleform")
        lblTitleTabMsg.Text = MngGlossary.GetText("tabtitlemessage")
        ' Items 0 and 1 of both radio lists are the form and message choices. Their texts are set
        ' by position, so the item order of these lists must not change.
        rdbStartScreen.Items(0).Text = MngGlossary.GetText("form")
        rdbStartScreen.Items(1).Text = MngGlossary.GetText("message")
        rdbFirstTab.Items(0).Text = MngGlossary.GetText("form")
        rdbFirstTab.Items(1).Text = MngGlossary.GetText("message")
        lblStartScreen.Text = MngGlossary.GetText("startscreen")
        lblFirstTab.Text = MngGlossary.GetText("firsttab")

        tbConfig.Tabs(0).Text = MngGlossary.GetText("T1")
        tbConfig.Tabs(1).Text = MngGlossary.GetText("message")

        ddlContextValue.ProcessId = ProcessId
        ddlContextValue.Text = MngGlossary.GetText("selitemid")

        ddlContextCodigoAutomatico.ProcessId = ProcessId
        ddlContextCodigoAutomatico.Text = MngGlossary.GetText("selcodigoautomatico")
    End Sub

    ''' <summary>
    ''' Restores the saved configuration for ItemId. With no saved record, or one whose AtividadeId
    ''' is 0, only the form list is filled. Otherwise the form is preselected by its alias, which
    ''' binds the data-source repeater, and only after that can LoadDados set each row's dropdown
    ''' from the stored DADOS XML.
    ''' </summary>
    Private Sub RecuperaItem()
        Dim dllFormWorkflow As New DLFormularioWorkFlow
        Dim dstrFormWorkflow As New confFormularioWorkFlow
        dstrFormWorkflow = dllFormWorkflow.GetInfo(ItemId, DataTools.CurrentUserId)

        If dstrFormWorkflow Is Nothing OrElse dstrFormWorkflow.AtividadeId = 0 Then
            PopulaComboFormulario()

        Else
            PopulaComboFormulario(dstrFormWorkflow.Apelido)
            ' Carrega Campos configuráveis
            If Not String.IsNullOrEmpty(dstrFormWorkflow.Dados) Then
                Dim xmlDocument As New XmlDocument

                xmlDocument.LoadXml(dstrFormWorkflow.Dados)

                LoadDados(xmlDocument)
            Else
                ' Overrides any visibility LoadXML set, so a form that has data sources but no
                ' saved mappings shows no mapping panel.
                pnlDataSource.Visible = False
            End If

            chkmultiplo.Checked = dstrFormWorkflow.Multiplo
            listaacesso.SelectedValues = dstrFormWorkflow.ListaAcessoAnexo

            Dim activity = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
            If activity IsNot Nothing Then
                ' RelatedItemId and RelatedCodigoAutomatico are read from the activity
                ' configuration, defaulting to empty. The dropdown text is replaced only when a
                ' matching item was selected; otherwise the prompt text stays.
                ddlContextValue.SetSelectedValue(activity.LeConfiguracao("RelatedItemId", String.Empty))
                If ddlContextValue.SelectedItem IsNot Nothing Then
                    ddlContextValue.Text = ddlContextValue.SelectedItem.Text
                End If
                ddlContextCodigoAutomatico.SetSelectedValue(activity.LeConfiguracao("RelatedCodigoAutomatico", String.Empty))
                If ddlContextCodigoAutomatico.SelectedItem IsNot Nothing Then
                    ddlContextCodigoAutomatico.Text = ddlContextCodigoAutomatico.SelectedItem.Text
                End If
                ' Message settings are restored only when the activity exists; otherwise the
                ' message controls keep their initial values.
                LoadMessages(activity)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches stored mappings to repeater rows by substring: a DADO applies to a row when its
    ''' CAMINHO contains the row's data-source name, since PegaDados saved CAMINHO as the form path
    ''' followed by that name. When several DADO entries match one row, the last one read sets the
    ''' dropdown.
    ''' </summary>
    Private Sub LoadDados(objDados As XmlDocument)

        For i As Integer = 0 To Me.rptContent.Items.Count - 1
            Dim cboAtividade As DropDownList = CType(rptContent.Items(i).FindControl("cboAtividade"), DropDownList)
            Dim lblXml As Label = CType(rptContent.Items(i).FindControl("lblXml"), Label)

            Dim DadoXml As XmlNodeList = objDados.GetElementsByTagName("DADO")
            For Each objDado As XmlNode In DadoXml
                If InStr(1, objDado.Item("CAMINHO").InnerText, lblXml.Text) > 0 Then
                    cboAtividade.SelectedValue = objDado.Item("ATIVIDADE").InnerText
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills ddlForm with the forms listed for the current user. If the process area's portal Id is
    ''' -1, every form is bound; otherwise only forms whose portal column is -1 or equals that
    ''' portal are added. The -9999 prompt is inserted at index 0 after binding, so it is always
    ''' first. An alias preselects that form and loads its data sources and DIVs, but only if it
    ''' resolves to Id &gt; 0 and is in the list.
    ''' </summary>
    Private Sub PopulaComboFormulario(Optional ByVal pstrApelido As String = Nothing)
        Dim dllForm As New DLFormulario
        Dim dstrForm As New confFormulario
        Dim process As Global.DrataVia.WFWorkflow.Objects.Processo = Global.DrataVia.WFWorkflow.Services.Processo.GetInfo(ProcessId)

        Dim dttFormLista As DataTable = dllForm.List(DataTools.CurrentUserId, -1, False, True, True)
        Dim Area = ValdaRex.Management.Area.GetInfo(process.AreaId)
        ' Monta DropList
        If Area.Portal.Id = -1 Then
            ddlForm.DataSource = dttFormLista
            ddlForm.DataTextField = "FOR_C_TITULO"
            ddlForm.DataValueField = "FOR_N_CODIGO"
            ddlForm.DataBind()
        Else
            For Each row As DataRow In dttFormLista.Rows
                If CInt(row.Item("FOR_N_POR_N_CODIGO")) = -1 OrElse CInt(row.Item("FOR_N_POR_N_CODIGO")) = Area.Portal.Id Then
                    ddlForm.Items.Add(New ListItem(CStr(row.Item("FOR_C_TITULO")), CStr(row.Item("FOR_N_CODIGO"))))
                End If
            Next
        End If

        ddlForm.Items.Insert(0, New ListItem(MngGlossary.GetText("T58"), "-9999"))
        If Not pstrApelido Is Nothing Then
            dstrForm = dllForm.GetInfo_Apelido(pstrApelido, DataTools.CurrentUserId)
            If dstrForm.Id > 0 Then
                ' A DropDownList rejects more than one selected item, so the selection is cleared
                ' before the matching item is marked.
                ddlForm.ClearSelection()
                If ddlForm.Items.FindByValue(CStr(dstrForm.Id)) IsNot Nothing Then
                    ddlForm.Items.FindByValue(CStr(dstrForm.Id)).Selected = True
                    CheckMultiplo()
                    LoadXML(dstrForm.Id)
                    LoadDIV(dstrForm.Id)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Locates the form's XML definition file from its portal, area and Id. The data-source panel
    ''' is hidden first and shown only when the file exists, the root element has DATASOURCE
    ''' children with TYPE='XML', and at least one activity is available to map them to. Each such
    ''' node becomes one repeater row.
    ''' </summary>
    Sub LoadXML(ByVal FormID As Integer)
        Dim dllForm As New DLFormulario
        Dim dstrForm As New confFormulario
        dstrForm = dllForm.GetInfo_FormID(FormID, DataTools.CurrentUserId)
        Dim strFileName As String
        Dim xmlReader As XmlNodeList
        strFileName = Ferramentas.Diretorios.GetPathName(dstrForm.PortalID, dstrForm.AreaID, FormID, DataTools.CurrentUserId, Ferramentas.Diretorios.TipoArquivo.Xml)
        pnlDataSource.Visible = False
        If File.Exists(strFileName) Then
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(strFileName)
            ' Pega dos dispositivos que usam abertura XML externo
            xmlReader = xmlDoc.SelectNodes("*/DATASOURCE[@TYPE='XML']")

            If xmlReader.Count > 0 Then
                ' The list must exist before DataBind, because rptContent_ItemDataBound fills each
                ' row's dropdown from it.
                MontaListaAtividades()
                If ListAtividade.Count > 0 Then

                    rptContent.DataSource = xmlReader
                    rptContent.DataBind()
                    pnlDataSource.Visible = True
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Leaves the multiple checkbox enabled for the newly selected form.
    ''' </summary>
    Private Sub CheckMultiplo()
        Dim dllForm As New DLFormulario
        Dim dstrForm As New confFormulario
        dstrForm = dllForm.GetInfo_FormID(ddlForm.SelectedValue, DataTools.CurrentUserId)
        chkmultiplo.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds the two DIV checklists for the form: cblDIV for sections to show and cblDIVEdit for
    ''' editable ones. Saved choices are semicolon-separated strings on the workflow record. For a
    ''' new record (AtividadeId 0), every DIV starts checked for viewing and unchecked for editing.
    ''' Example: a saved DIV of "dvA;dvB" with form DIVs dvA, dvB and dvC checks dvA and dvB in
    ''' cblDIV.
    ''' </summary>
    Sub LoadDIV(ByVal FormID As Integer)

        Dim divs As List(Of String) = Management.Tools.FormConfiguration.GetFormDIVs(FormID, True)
        Dim DLFormularioWorkFlow As New DLFormularioWorkFlow
        Dim Info = DLFormularioWorkFlow.GetInfo(ItemId, DataTools.CurrentUserId)

        Dim selecteddivs As New List(Of String)
        Dim selecteddivsedit As New List(Of String)

        If Not String.IsNullOrWhiteSpace(Info.DIV) Then
            selecteddivs.AddRange(Info.DIV.Split(";"c))
        End If

        If Not String.IsNullOrWhiteSpace(Info.DIVEdit) Then
            selecteddivsedit.AddRange(Info.DIVEdit.Split(";"c))
        End If

        cblDIV.Items.Clear()
        cblDIVEdit.Items.Clear()

        ' With no DIVs both panels are hidden and the method stops early, so btnok_Click, which
        ' reads the lists only while pnlDIV is visible, saves no DIV selections.
        If divs.Count > 0 Then
            pnlDIV.Visible = True
            pnlDIVEdit.Visible = True
        Else
            pnlDIV.Visible = False
            pnlDIVEdit.Visible = False
            Exit Sub
        End If

        Dim li As ListItem
        Dim liedit As ListItem

        For Each div As String In divs

            li = New ListItem(div, div)
            liedit = New ListItem(div, div)
            If Info.AtividadeId = 0 Then
                'Novo
                li.Selected = True
                liedit.Selected = False
            Else
                If selecteddivs.Contains(div) Then
                    li.Selected = True
                Else
                    li.Selected = False
                End If

                If selecteddivsedit.Contains(div) Then
                    liedit.Selected = True
                Else
                    liedit.Selected = False
                End If
            End If

            cblDIV.Items.Add(li)
            cblDIVEdit.Items.Add(liedit)
        Next

    End Sub

    ''' <summary>
    ''' The prompt value -9999 fails the &gt; 0 test, so choosing it only re-enables the checkbox
    ''' and loads nothing.
    ''' </summary>
    Private Sub ddlForm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForm.SelectedIndexChanged
        If ddlForm.SelectedValue > 0 Then
            CheckMultiplo()
            LoadXML(ddlForm.SelectedValue)
            LoadDIV(ddlForm.SelectedValue)
        Else
            chkmultiplo.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Header rows get their column captions. Data rows show the DATASOURCE node's NAME attribute
    ''' and get one dropdown entry per ListAtividade key, with the key as text and the stored alias
    ''' or Id as value.
    ''' </summary>
    Private Sub rptContent_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptContent.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                CType(e.Item.FindControl("lblXmlTitle"), Label).Text = MngGlossary.GetText("T121")
                CType(e.Item.FindControl("lblatividades"), Label).Text = MngGlossary.GetText("T122")
        End Select

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim dropAtividade As DropDownList = CType(e.Item.FindControl("cboAtividade"), DropDownList)
            Dim lblXml As Label = CType(e.Item.FindControl("lblXml"), Label)
            If e.Item.DataItem IsNot Nothing AndAlso dropAtividade IsNot Nothing AndAlso lblXml IsNot Nothing Then
                lblXml.Text = CType(e.Item.DataItem, XmlNode).Attributes.Item("NAME").Value
                For Each strAtividade As String In ListAtividade.Keys
                    dropAtividade.Items.Add(New ListItem(strAtividade, ListAtividade(strAtividade)))
                Next
                ' The prompt inserted at index 0 uses the same string as text and value. PegaDados
                ' ignores rows whose SelectedIndex is 0, so leaving the prompt selected stores no
                ' mapping for that data source.
                dropAtividade.Items.Insert(0, MngGlossary.GetText("T120"))
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Validates that a real form was chosen, then saves in a fixed order: the workflow form
    ''' record, the activity attachments, the message settings, and finally closes the editor. Any
    ''' exception is logged through the monitoring events and reported with a glossary-based alert
    ''' instead of propagating.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The -9999 prompt value is below 1, so submitting without a form shows the E36 alert and
        ' saves nothing.
        If ddlForm.SelectedValue < 1 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0} !');", MngGlossary.GetText("E36")), True)
            Exit Sub
        End If

        Try
            ' Grava o formulário
            Dim DLFormularioWorkFlow As New DLFormularioWorkFlow
            Dim FormWorkflowConfig As New confFormularioWorkFlow
            Dim dllForm As New DLFormulario
            Dim dstrForm As New confFormulario
            dstrForm = dllForm.GetInfo_FormID(ddlForm.SelectedValue, DataTools.CurrentUserId)
            FormWorkflowConfig.AtividadeId = ItemId
            FormWorkflowConfig.Apelido = dstrForm.Apelido
            FormWorkflowConfig.ListaAcessoAnexo = listaacesso.SelectedValues
            ' CInt(True) is -1 in Visual Basic, so a checked box stores -1 and an unchecked one 0.
            ' Later tests of Multiplo treat any nonzero value as true.
            FormWorkflowConfig.Multiplo = CInt(chkmultiplo.Checked)
            FormWorkflowConfig.Dados = PegaDados()
            ' Selected DIV texts are joined with semicolons, the format LoadDIV splits back; for
            ' example, dvA and dvC checked give "dvA;dvC". When the panel is hidden, no DIV list
            ' is built.
            If pnlDIV.Visible Then
                For i As Integer = 0 To cblDIV.Items.Count - 1
                    If cblDIV.Items(i).Selected Then
                        If FormWorkflowConfig.DIV <> "" Then FormWorkflowConfig.DIV += ";"
                        FormWorkflowConfig.DIV += cblDIV.Items(i).Text
                    End If
                Next

                For i As Integer = 0 To cblDIVEdit.Items.Count - 1
                    If cblDIVEdit.Items(i).Selected Then
                        If FormWorkflowConfig.DIVEdit <> "" Then FormWorkflowConfig.DIVEdit += ";"
                        FormWorkflowConfig.DIVEdit += cblDIVEdit.Items(i).Text
                    End If
                Next
            End If
            ' The form record is saved first. AtualizaAtividade then reads the alias and the
            ' Multiplo flag from formWorkflowConfig, and SaveMessage re-reads the activity after
            ' that update.
            DLFormularioWorkFlow.Add(FormWorkflowConfig, DataTools.CurrentUserId)

            ' Atulaliza configurações da atividade para pegar anexo
            AtualizaAtividade(FormWorkflowConfig)
            ' Atualiza as mensagens
            SaveMessage()

            CloseAndRefresh()

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "SelbeRa.aspx.btnok_Click()", ex.ToString, DrataVia.Monitoring.EventCodes.SelbeRaProcessError, Nothing)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", String.Format("alert('{0}');", String.Format(DrataVia.Globalization.Glossary.GetText("errupdatem", Nothing), MngGlossary.GetText("T92"))), True)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the activity's attachment list for the selected form. Index 0 is always the main
    ''' form attachment, reused when attachments exist and created otherwise. Child and grid objects
    ''' in the form's XML configuration that name a Facade form each get an attachment whose alias
    ''' derives from the main alias. Saved attachments that are not kept are dropped, the activity
    ''' is updated, and for a single-instance form the new formats are copied to same-alias
    ''' attachments of other activities.
    ''' </summary>
    Private Sub AtualizaAtividade(formWorkflowConfig As confFormularioWorkFlow)

        Dim activity = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        If activity Is Nothing OrElse activity.Id < 1 Then
            CancelWindow()
        End If


        Dim dllForm As New DLFormulario
        Dim dstrForm As New confFormulario
        dstrForm = dllForm.GetInfo_FormID(ddlForm.SelectedValue, DataTools.CurrentUserId)

        Dim relatedItemId = ddlContextValue.GetSelectedValue()
        ' When GetSelectedValue returns the prompt text, compared case-insensitively, an empty
        ' string is stored instead.
        If relatedItemId.Equals(MngGlossary.GetText("selitemid"), StringComparison.InvariantCultureIgnoreCase) Then
            relatedItemId = String.Empty
        End If

        activity.GravaConfiguracao("RelatedItemId", relatedItemId)

        Dim relatedCodigoAutomatico = ddlContextCodigoAutomatico.GetSelectedValue()
        If relatedCodigoAutomatico.Equals(MngGlossary.GetText("selcodigoautomatico"), StringComparison.InvariantCultureIgnoreCase) Then
            relatedCodigoAutomatico = String.Empty
        End If

        activity.GravaConfiguracao("RelatedCodigoAutomatico", relatedCodigoAutomatico)

        activity.FormatoAnexo = Tools.GetFormatoAnexo(Page, dstrForm)

        Dim listaAnexos As List(Of AtividadeAnexo) = Nothing
        If activity.Anexos IsNot Nothing AndAlso activity.Anexos.Any Then
            listaAnexos = activity.Anexos.ToList()
        Else
            listaAnexos = New List(Of AtividadeAnexo)()
            Dim anexo As New AtividadeAnexo()
            listaAnexos.Add(anexo)
        End If

        ' Only the first attachment is set up as the form's own. TipoAnexoNum gets the same value
        ' used for the child attachments below.
        listaAnexos.ElementAt(0).Atividade = activity
        listaAnexos.ElementAt(0).FormatoAnexo = activity.FormatoAnexo
        listaAnexos.ElementAt(0).TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
        listaAnexos.ElementAt(0).TipoAnexoNum = 3

        Dim aliasAlternativo As String = Nothing

        ' Multiple mode prefixes the name with the activity Id and clears the alias; for example,
        ' activity 42 and form Pedido give "[42] Pedido". Single mode uses the form's alias, which
        ' also triggers the propagation step at the end.
        If chkmultiplo.Checked Then
            listaAnexos.ElementAt(0).Nome = String.Format("[{1}] {0}", ddlForm.SelectedItem.Text, activity.Id)
            listaAnexos.ElementAt(0).AliasAnexo = String.Empty
        Else
            aliasAlternativo = dstrForm.Apelido
            listaAnexos.ElementAt(0).Nome = ddlForm.SelectedItem.Text
            listaAnexos.ElementAt(0).AliasAnexo = dstrForm.Apelido
        End If

        Dim listaCheck As New List(Of Integer)()
        ' listaCheck holds the indexes of attachments to keep, and index 0 is always among them.
        listaCheck.Add(0) ' Para manter o primeiro

        Dim formApelido = formWorkflowConfig.Apelido

        ' Recupara os anexos dos objetos do formulário

        ' Inclusão ou ajuste do anexo do forms
        Dim anexoForms As String

        ' In multiple mode the base alias for child attachments gets the activity Id appended, so
        ' each activity owns distinct aliases: alias ped and activity 42 give ped_42, while single
        ' mode gives ped.
        If formWorkflowConfig.Multiplo Then
            anexoForms = $"{formApelido}_{formWorkflowConfig.AtividadeId}"
        Else
            anexoForms = $"{formApelido}"
        End If

        If Not String.IsNullOrWhiteSpace(anexoForms) Then
            ' Recuperar Anexo Formulário Interno
            Dim xml = Management.Tools.FormConfiguration.GetXmlConfig(formApelido)
            If xml IsNot Nothing Then
                Dim objetos = xml.SelectNodes("*/Objetos")
                If objetos IsNot Nothing AndAlso objetos.Count > 0 Then
                    For Each objeto As XmlNode In objetos(0).ChildNodes
                        ' Only objects whose upper-cased element name contains CHILD or FORMGRID,
                        ' and that name a non-blank Facade form, get attachments.
                        If objeto.Name.ToUpper.Contains("CHILD") OrElse objeto.Name.ToUpper.Contains("FORMGRID") Then
                            If objeto("Facade") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(objeto("Facade").InnerText) Then

                                ' Example: base ped_42, object alias itens and facade frmItens
                                ' give ped_42_itens_frmItens.
                                Dim anexoInternoForms As String = $"{anexoForms}_{objeto("Apelido").InnerText}_{objeto("Facade").InnerText}"
                                Dim anexoAchado As Boolean = False

                                Dim objForm As Structs.ValueObjects.Formulario = Nothing

                                For index = 0 To listaAnexos.Count - 1
                                    ' Every existing attachment with this alias, compared
                                    ' case-insensitively, is kept. Its format is refreshed only
                                    ' when the facade form resolves to Id > 0.
                                    If listaAnexos.ElementAt(index).AliasAnexo.Equals(anexoInternoForms, StringComparison.InvariantCultureIgnoreCase) Then
                                        objForm = ORMForm.GetInfobyAlias(objeto("Facade").InnerText)
                                        If objForm IsNot Nothing AndAlso objForm.Id > 0 Then
                                            listaAnexos.ElementAt(index).FormatoAnexo = Tools.GetFormatoAnexo(Page, objForm, listaAnexos.ElementAt(index).AliasAnexo)
                                        End If
                                        listaCheck.Add(index)
                                        anexoAchado = True
                                    End If
                                Next

                                If Not anexoAchado Then
                                    ' Busca informações do forms para anexo
                                    Dim newAnexo As New AtividadeAnexo()
                                    newAnexo.AliasAnexo = anexoInternoForms
                                    newAnexo.Atividade = activity
                                    newAnexo.Nome = $"{formWorkflowConfig.Apelido}-{objeto("Apelido").InnerText}"
                                    newAnexo.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
                                    newAnexo.TipoAnexoNum = 3
                                    objForm = ORMForm.GetInfobyAlias(objeto("Facade").InnerText)
                                    ' A new attachment is added only when the facade form
                                    ' resolves; otherwise the object gets no attachment.
                                    If objForm IsNot Nothing AndAlso objForm.Id > 0 Then
                                        newAnexo.FormatoAnexo = Tools.GetFormatoAnexo(Page, objForm, newAnexo.AliasAnexo)
                                        listaAnexos.Add(newAnexo)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Apagar os demais anexos que não são manter, menos o primeiro que foi definido como anexo de ser associado ao menus do portal
        For index As Integer = listaAnexos.Count - 1 To 1 Step -1
            ' Walking backwards means RemoveAt only shifts items already visited, so the indexes
            ' stored in listaCheck stay valid. Attachments with Id 0 are new and always kept;
            ' saved ones are dropped unless their index was recorded.
            If listaAnexos.ElementAt(index).Id <> 0 AndAlso Not listaCheck.Contains(index) Then
                listaAnexos.RemoveAt(index)
            ElseIf formWorkflowConfig.Multiplo Then
                ' In multiple mode each kept attachment carries the [AtividadeId] prefix. The
                ' StartsWith check stops repeated saves from stacking it, so "[42] ped-itens"
                ' stays as it is.
                If listaAnexos(index).Nome.StartsWith($"[{formWorkflowConfig.AtividadeId}]") Then
                    ' ok - não altera o valor do nome, senão fica multiplicando o prefixo
                Else
                    ' Adicionar prefixo da atividade no nome
                    listaAnexos(index).Nome = $"[{formWorkflowConfig.AtividadeId}] {listaAnexos(index).Nome}"
                End If
            End If
        Next

        activity.Anexos = listaAnexos.ToArray()
        ' The activity takes its name from the main attachment, so in multiple mode it also
        ' carries the [Id] prefix.
        activity.Nome = listaAnexos.ElementAt(0).Nome
        Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activity)

        ' Checações para atualizar os dispositavos se necessário
        If Not String.IsNullOrWhiteSpace(aliasAlternativo) Then

            ' Pegar todos processos ativos do mesmo modulo do workflow
            Dim atividades = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(ProcessId, String.Empty, "3AAA48DC-9426-4270-9B3B-407C8C094769", Nothing)

            ' Zerar atividade que está configurando por isso não está incluida e se existir já está zerado.
            Dim lista = From a In atividades Where a.Id <> ItemId Select a

            ' The activity list is requested with the same identifier ModuloGuid returns, and it
            ' excludes the activity being edited. Each other activity is updated only when at
            ' least one of its aliased attachments matched an alias in this activity's new list.
            If lista IsNot Nothing AndAlso lista.Any Then
                For Each atividade In lista
                    If atividade IsNot Nothing AndAlso atividade.Anexos IsNot Nothing AndAlso atividade.Anexos.Count <> 0 Then

                        Dim modified As Boolean = False
                        For Each anexo In atividade.Anexos
                            If Not String.IsNullOrWhiteSpace(anexo.AliasAnexo) Then
                                Dim atividadeAnexo = (From a In activity.Anexos Where a.AliasAnexo = anexo.AliasAnexo).FirstOrDefault
                                If atividadeAnexo IsNot Nothing Then
                                    anexo.FormatoAnexo = atividadeAnexo.FormatoAnexo
                                    modified = True
                                End If
                            End If
                        Next
                        If modified Then
                            Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atividade)
                        End If

                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Serializes the repeater's mappings as DADOS containing one DADO per mapped row, each holding
    ''' CAMINHO and ATIVIDADE, which is the shape LoadDados reads back. CAMINHO is the form path
    ''' from GetPathName followed by the data-source name. With no mapped rows the result is an
    ''' empty DADOS element, which still parses and restores nothing.
    ''' </summary>
    Private Function PegaDados() As String
        Dim vblXML As New StringBuilder
        Dim dllFormulario As New DLFormulario
        Dim dstrFormulario As New confFormulario
        dstrFormulario = dllFormulario.GetInfo_FormID(ddlForm.SelectedValue, DataTools.CurrentUserId)
        Dim strPathName As String = Ferramentas.Diretorios.GetPathName(dstrFormulario.PortalID, dstrFormulario.AreaID, CInt(ddlForm.SelectedValue), DataTools.CurrentUserId, True)
        vblXML.Append("<DADOS>")
        For i As Integer = 0 To Me.rptContent.Items.Count - 1
            Dim lblXml As Label = CType(rptContent.Items(i).FindControl("lblXml"), Label)
            Dim cboAtividade As DropDownList = CType(rptContent.Items(i).FindControl("cboAtividade"), DropDownList)
            ' só grava os anexos não nulos
            If cboAtividade IsNot Nothing AndAlso lblXml IsNot Nothing AndAlso cboAtividade.SelectedIndex > 0 Then
                vblXML.Append("<DADO>")
                ' SecurityElement.Escape turns characters such as < and & into XML entities, so
                ' the stored text stays parseable by LoadXml in RecuperaItem.
                vblXML.Append("<CAMINHO>" & Global.System.Security.SecurityElement.Escape(strPathName & lblXml.Text) & "</CAMINHO>")
                vblXML.Append("<ATIVIDADE>" & Global.System.Security.SecurityElement.Escape(cboAtividade.SelectedValue) & "</ATIVIDADE>")
                vblXML.Append("</DADO>")
            End If
        Next
        vblXML.Append("</DADOS>")
        Return vblXML.ToString
    End Function

#Region "Workflow Form Messages"
    ''' <summary>
    ''' A simple text and value pair; the Serializable attribute lets the runtime's serializers
    ''' accept it.
    ''' </summary>
    <Serializable>
    Private Class ChildItem
        Public Property Text As String
        Public Property Value As String
        Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Holds the message settings for the current request only, since SaveMessage and LoadMessages
    ''' each create a fresh instance.
    ''' </summary>
    Private Property MessageConfig As FormMessage

    ''' <summary>
    ''' Copies the message tab's controls into a FormMessage, stores its serialized form under the
    ''' FORMMESSAGE key of the activity configuration, and updates the activity. It re-reads the
    ''' activity with GetInfo, so it runs after AtualizaAtividade has saved the attachments.
    ''' </summary>
    Private Sub SaveMessage()
        MessageConfig = New FormMessage()
        MessageConfig.Message = HTMLContent.Content
        MessageConfig.MustShowMessage = chkShowMsg.Checked
        MessageConfig.TitleTabForm = txtTitleTabForm.Text
        MessageConfig.TitleTabMessage = txtTitleTabMsg.Text
        MessageConfig.UseDefaulTitleTabForm = chkUseDefaulTitleTabForm.Checked
        MessageConfig.UseDefaulTitleTabMessage = chkUseDefaulTitleTabMsg.Checked
        MessageConfig.StartScreen = rdbStartScreen.SelectedValue
        MessageConfig.FirstTab = rdbFirstTab.SelectedValue

        Dim act = Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ItemId)
        act.GravaConfiguracao("FORMMESSAGE", MessageConfig.SerializeMessage)
        Global.DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(act)
    End Sub

    ''' <summary>
    ''' The reverse of SaveMessage: the FORMMESSAGE value, empty when missing, is deserialized and
    ''' pushed into the controls.
    ''' </summary>
    Private Sub LoadMessages(activity As Atividade)
        MessageConfig = New FormMessage()
        MessageConfig.DesserializeMessage(activity.LeConfiguracao("FORMMESSAGE", String.Empty))

        HTMLContent.Content = MessageConfig.Message
        chkShowMsg.Checked = MessageConfig.MustShowMessage
        txtTitleTabForm.Text = MessageConfig.TitleTabForm
        txtTitleTabMsg.Text = MessageConfig.TitleTabMessage
        chkUseDefaulTitleTabForm.Checked = MessageConfig.UseDefaulTitleTabForm
        chkUseDefaulTitleTabMsg.Checked = MessageConfig.UseDefaulTitleTabMessage
        ' Each radio list is cleared before its value is set, so the earlier choice does not stay
        ' selected.
        rdbStartScreen.ClearSelection()
        rdbStartScreen.SelectedValue = MessageConfig.StartScreen
        rdbFirstTab.ClearSelection()
        rdbFirstTab.SelectedValue = MessageConfig.FirstTab
    End Sub

#End Region

End Class
