' Edits the settings of a workflow activity that starts another process through one of that
' process's entry points. On the first request, labels get glossary text, LoadCombos fills the
' process, entry-point, type, propagation and attachment lists, and RecuperaItem then selects the
' saved values. That order matters because restoring selects items by value in lists that must
' already be filled. InicializaCombos selects the three type lists and shows or hides the
' dependent panels, and each list-change handler calls it to redraw. btnok_Click validates the
' form, saves the activity with its configuration, creates or updates the external-flow record,
' and then adds or removes outputs according to the synchronous flag.
Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Modules.Domain
Imports DrataVia.WFWorkflow.Modules.Objects.FluxoExterno

Namespace WFWorkflow.Modules.UI
''' <summary>
''' Page editor for one activity, identified by the inherited ItemId inside the inherited ProcessId;
''' the form's state lives in its server controls between postbacks.
''' </summary>
Public Class FluxoExterno
    Inherits DrataVia.WFWorkflow.Services.UI.ComponentEditorFactory

#Region "Declarações"

    ''' <summary>
    ''' Overrides the base editor's module identifier with a fixed GUID string.
    ''' </summary>
    Public Overrides ReadOnly Property ModuloGuid As String
        Get
            Return "BCB9E9AF-B503-4B01-A152-0CB32AB670C0"
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Builds the form only on the first request. On postbacks the controls keep their values and
    ''' the change handlers below redraw the dependent panels.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Labels come first so that later steps only touch list contents and selections.
            Me.TrataRegionalization()
            ' Must run before RecuperaItem, which selects saved values by looking them up in the
            ' lists filled here.
            Me.LoadCombos()
            Me.RecuperaItem()
        End If
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills every caption from glossary lookups. The ten parameter labels share the "itemparam"
    ''' key, with the parameter number passed as an extra argument.
    ''' </summary>
    Private Sub TrataRegionalization()
        Me.lblprocesso.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("process")
        Me.lblentrada.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("entrypnt")
        Me.lblpropagaanexos.Text = String.Format("{0}:", DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("attprop"))
        Me.lblanexos.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("attachments")
        Me.chksincrono.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("synchronous")
        Me.lblnome.Text = Globalization.Glossary.GetText("name", Nothing)
        Me.btnok.Text = Globalization.Glossary.GetText("ok", Nothing)
        Me.btncancel.Value = Globalization.Glossary.GetText("cancel", Nothing)
        ' The cancel control only runs the client-side CancelEdit script, so it never reaches a
        ' server handler.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.chkshowparent.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("showparentatt")
        Me.lblTipoExec.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("msgexec")
        Me.lblTipoItem.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("itemtype")
        Me.lblSelItem.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("itemid")
        Me.lblParam1.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "1")
        Me.lblParam2.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "2")
        Me.lblParam3.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "3")
        Me.lblParam4.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "4")
        Me.lblParam5.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "5")
        Me.lblParam6.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "6")
        Me.lblParam7.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "7")
        Me.lblParam8.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "8")
        Me.lblParam9.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "9")
        Me.lblParam10.Text = DrataVia.WFWorkflow.Services.MngGlossary.GetText("itemparam", "10")
        Me.lblAttachment.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("loopattachment")
        Me.lblmaxItems.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("maxloopitems")
    End Sub
    ''' <summary>
    ''' Fills every list on the form and then applies the default selections. Process items use the
    ''' process Id as their value, which CarregaEntradas and RecuperaItem later read back with CInt
    ''' or find by value.
    ''' </summary>
    Private Sub LoadCombos()
        Dim oProcesso As DrataVia.WFWorkflow.Objects.Processo
        Dim oProcessos As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo)
        Dim oEntradas As IEnumerable(Of DrataVia.WFWorkflow.Objects.PontoEntrada)
        Dim dAttachments As Dictionary(Of String, String)

        Me.lstprocesso.Items.Clear()
        oProcesso = DrataVia.WFWorkflow.Services.Processo.GetInfo(Me.ProcessId)
        oProcessos = DrataVia.WFWorkflow.Services.Processo.List(0, False)
        ' Only processes with at least one entry point are offered, because an external flow must
        ' start at an entry point. A process whose entry-point list is empty or Nothing is
        ' skipped.
        For Each oProcesso In oProcessos
            oEntradas = DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.List(oProcesso.Id, 0)

            If oEntradas IsNot Nothing AndAlso oEntradas.Any Then
                Me.lstprocesso.Items.Add(New ListItem(oProcesso.Nome, oProcesso.Id))
            End If
        Next

        ' With no eligible process the form cannot be completed, so a startup script alerts the
        ' user and runs CancelEdit as the page opens.
        If Me.lstprocesso.Items.Count = 0 Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(String), "EMPTYOPTIONS", String.Format("alert('{0}');CancelEdit();", DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("errnoentry")), True)
        Else
            ' Preselects the first process and binds its entry points, so the entry list is never
            ' empty when at least one process is offered.
            Me.lstprocesso.ClearSelection()
            Me.lstprocesso.SelectedIndex = 0
            Me.CarregaEntradas(CInt(Me.lstprocesso.SelectedValue))
        End If

        ' Called with the default argument 0, so the "same item" option is added unless ProcessId
        ' is itself 0.
        Me.LoadTypes()

        Me.lstTipoExec.Items.Clear()
        ' The placeholder uses value "0", which matches the 0 that InicializaCombos passes for
        ' "nothing chosen". btnok_Click also rejects index 0 as missing.
        Me.lstTipoExec.Items.Add(New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), "0"))
        Me.lstTipoExec.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("keepexec"), CInt(TipoExecucao.Permanece)))
        Me.lstTipoExec.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("resetexec"), CInt(TipoExecucao.Reset)))
        Me.lstTipoExec.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("addexec"), CInt(TipoExecucao.Adiciona)))

        ' Captions map to stored values as follows: "noprop" to Limpa, "preprop" to Configura and
        ' "configprop" to Herda. These numbers are what FluxoExterno.PropagaAnexos stores.
        Me.lstpropagaanexos.Items.Clear()
        Me.lstpropagaanexos.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("noprop"), CInt(TipoPropagacao.Limpa)))
        Me.lstpropagaanexos.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("preprop"), CInt(TipoPropagacao.Configura)))
        Me.lstpropagaanexos.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("configprop"), CInt(TipoPropagacao.Herda)))

        ' Each item-picker control is scoped to the current process before RecuperaItem calls
        ' SetSelectedValue on it.
        Me.ddlSelItem.ProcessId = Me.ProcessId
        Me.ddlParam1.ProcessId = Me.ProcessId
        Me.ddlParam2.ProcessId = Me.ProcessId
        Me.ddlParam3.ProcessId = Me.ProcessId
        Me.ddlParam4.ProcessId = Me.ProcessId
        Me.ddlParam5.ProcessId = Me.ProcessId
        Me.ddlParam6.ProcessId = Me.ProcessId
        Me.ddlParam7.ProcessId = Me.ProcessId
        Me.ddlParam8.ProcessId = Me.ProcessId
        Me.ddlParam9.ProcessId = Me.ProcessId
        Me.ddlParam10.ProcessId = Me.ProcessId

        ' The dictionary key becomes the item value that is saved as "loopattalias", and the
        ' dictionary value becomes the shown text.
        dAttachments = DrataVia.WFWorkflow.Services.Tools.ListAttachmentsWithValue(Me.ProcessId)
        For Each sKey As String In dAttachments.Keys
            Me.ddlAttachment.Items.Add(New ListItem(dAttachments(sKey), sKey))
        Next
        ' The empty-valued placeholder is inserted last, at index 0. InicializaCombos relies on
        ' index 0 being this placeholder when it resets the loop attachment.
        Me.ddlAttachment.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), String.Empty))

        ' Applies the defaults: both type lists on their "0" placeholder and propagation set to
        ' Limpa. This also hides the parameter, item, attachment and loop panels. RecuperaItem
        ' later overrides these when a saved record exists.
        Me.InicializaCombos(0, 0, CInt(TipoPropagacao.Limpa))
    End Sub
    ''' <summary>
    ''' A processoId of 0 just empties the entry list. Otherwise it rebinds the list to that
    ''' process's entry points, with Nome as text and Id as value. The entradaId argument is not
    ''' read here; the caller selects the entry afterwards.
    ''' </summary>
    Private Sub CarregaEntradas(processoId As Integer, Optional entradaId As Integer = 0)
        Dim oEntradas As IEnumerable(Of DrataVia.WFWorkflow.Objects.PontoEntrada)

        If processoId = 0 Then
            Me.lstentradas.Items.Clear()
        Else
            oEntradas = DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.List(processoId, 0)
            Me.lstentradas.DataTextField = "Nome"
            Me.lstentradas.DataValueField = "Id"
            Me.lstentradas.DataSource = oEntradas
            Me.lstentradas.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' The single place that selects the item-type, execution-type and propagation lists and
    ''' derives panel visibility from them. FindByValue returns Nothing when no item matches, so
    ''' each value passed must exist in its list.
    ''' </summary>
    Private Sub InicializaCombos(Optional tipoItemValor As Integer = TipoItem.Nenhum, Optional tipoExecucaoValor As Integer = TipoExecucao.Nenhum, Optional propAnexos As Integer = TipoPropagacao.Limpa, Optional loopAttachment As String = Nothing)
        Dim licaopadrao As ListItem = Nothing

        ' All optional panels start hidden, and each case below turns on only what it needs.
        Me.phselitem.Visible = False
        Me.phparams.Visible = False
        Me.phanexos.Visible = False

        Me.lstTipoItem.ClearSelection()
        Me.lstTipoItem.Items.FindByValue(tipoItemValor.ToString).Selected = True

        Me.lstTipoExec.ClearSelection()
        Me.lstTipoExec.Items.FindByValue(tipoExecucaoValor.ToString).Selected = True

        Me.lstpropagaanexos.ClearSelection()
        Me.lstpropagaanexos.Items.FindByValue(propAnexos.ToString).Selected = True

        ' The Adiciona execution option is relabelled by item type: "addnew" for Copia and
        ' "addexec" for Existente and Novo. For any other type the option keeps its previous
        ' caption.
        licaopadrao = Me.lstTipoExec.Items.FindByValue(CInt(TipoExecucao.Adiciona))
        Select Case tipoItemValor
            ' Copia shows the parameter panel and the propagation list. Existente also shows the
            ' item picker. Novo hides the propagation list and shows the "show parent" checkbox
            ' instead. For Nenhum the propagation controls keep their previous visibility.
            Case TipoItem.Copia
                Me.phparams.Visible = True
                Me.PropagarAnexos(True)
                licaopadrao.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("addnew")
            Case TipoItem.Existente
                Me.phparams.Visible = True
                Me.phselitem.Visible = True
                Me.PropagarAnexos(True)
                licaopadrao.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("addexec")
            Case TipoItem.Novo
                Me.PropagarAnexos(False)
                licaopadrao.Text = DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("addexec")
        End Select

        'Propagação de anexos
        Me.chkshowparent.Checked = False
        Select Case propAnexos
            Case TipoPropagacao.Configura
                Me.phanexos.Visible = True
                ' Builds the checklist before it is shown. RecuperaItem depends on this call
                ' having run before it checks the saved attachments.
                Me.MontaAnexos()
                Me.chkshowparent.Checked = True
            Case TipoPropagacao.Herda
                Me.chkshowparent.Checked = True
        End Select

        'LOOP
        If tipoItemValor = TipoItem.Copia AndAlso tipoExecucaoValor = TipoExecucao.Adiciona AndAlso propAnexos <> TipoPropagacao.Herda Then
            Me.phLoop.Visible = True
            ' A saved alias is reselected only if it is still among the process attachments. An
            ' unknown or blank alias leaves the current selection unchanged.
            If Not String.IsNullOrWhiteSpace(loopAttachment) AndAlso Me.ddlAttachment.Items.FindByValue(loopAttachment) IsNot Nothing Then
                Me.ddlAttachment.ClearSelection()
                Me.ddlAttachment.Items.FindByValue(loopAttachment).Selected = True
            End If
        Else
            ' Novo never shows the attachment checklist, even when Configura made it visible
            ' above.
            If tipoItemValor = TipoItem.Novo Then
                Me.phanexos.Visible = False
            End If
            Me.phLoop.Visible = False
            ' Clears any loop attachment by selecting the empty placeholder, so a hidden loop
            ' saves an empty "loopattalias".
            Me.ddlAttachment.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' The propagation list and the "show parent" checkbox are mutually exclusive: exactly one of
    ''' them is visible.
    ''' </summary>
    Private Sub PropagarAnexos(mostrar As Boolean)
        Me.lblpropagaanexos.Visible = mostrar
        Me.lstpropagaanexos.Visible = mostrar
        Me.chkshowparent.Visible = Not mostrar
    End Sub
    ''' <summary>
    ''' Fills the attachment checklist once. It only runs when the list is empty, so later postbacks
    ''' keep the items and their checked state instead of adding duplicates.
    ''' </summary>
    Private Sub MontaAnexos()
        Dim oAtividades As IEnumerable(Of DrataVia.WFWorkflow.Objects.Atividade)
        Dim lValores As List(Of String)
        Dim sValue As String
        Dim sText As String

        If Me.chkanexos.Items.Count <= 0 Then
            oAtividades = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(Me.ProcessId, "", "", Nothing)
            lValores = New List(Of String)
            sValue = Nothing
            sText = Nothing

            For Each oAtividade As DrataVia.WFWorkflow.Objects.Atividade In oAtividades
                ' Activities whose Anexos collection is Nothing or empty add no items.
                If oAtividade.Anexos IsNot Nothing AndAlso oAtividade.Anexos.Count <> 0 Then
                    For Each oAnexo As DrataVia.WFWorkflow.Objects.AtividadeAnexo In oAtividade.Anexos
                        ' The text defaults to the activity name. It is replaced by the alias only
                        ' when the activity has several attachments, so that the items can be told
                        ' apart.
                        sText = oAtividade.Nome
                        sValue = Nothing

                        ' A non-blank alias becomes the trimmed value. For example, alias " doc "
                        ' on a single-attachment activity "Contract" gives the text "Contract" and
                        ' the value "doc".
                        If Not String.IsNullOrWhiteSpace(oAnexo.AliasAnexo) Then
                            If oAtividade.Anexos.Count > 1 Then
                                sText = oAnexo.AliasAnexo.Trim
                            End If
                            sValue = oAnexo.AliasAnexo.Trim
                        ElseIf oAtividade.FormatoAnexo = "<FILE />" Then
                            sValue = CStr(oAtividade.Id)
                        End If

                        If Not String.IsNullOrWhiteSpace(sValue) Then
                            ' lValores removes duplicate values. If two aliases are equal, or an
                            ' unaliased file activity has several attachments, only the first is
                            ' added.
                            If Not lValores.Contains(sValue) Then
                                Me.chkanexos.Items.Add(New ListItem(sText, sValue))
                                lValores.Add(sValue)
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the item-type list. The Novo ("sameitem") option is offered only when processoId
    ''' differs from ProcessId, and the callers here pass nothing, so it is 0.
    ''' </summary>
    Private Sub LoadTypes(Optional processoId As Integer = 0)
        Me.lstTipoItem.Items.Clear()
        Me.lstTipoItem.Items.Add(New ListItem(Globalization.Glossary.GetText("msgselect", Nothing), "0"))
        If processoId <> Me.ProcessId Then
            Me.lstTipoItem.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("sameitem"), CInt(TipoItem.Novo)))
        End If
        Me.lstTipoItem.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("newitem"), CInt(TipoItem.Copia)))
        Me.lstTipoItem.Items.Add(New ListItem(DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("existingitem"), CInt(TipoItem.Existente)))
    End Sub
    ''' <summary>
    ''' Loads the saved activity and its external-flow record into the form. When no record exists,
    ''' the defaults set by LoadCombos remain.
    ''' </summary>
    Private Sub RecuperaItem()
        Dim oItem As Atividade
        Dim oFluxoExterno As DrataVia.WFWorkflow.Modules.Objects.FluxoExterno
        Dim oPonto As PontoEntrada
        Dim oTipoItem As TipoItem
        Dim oTipoExec As TipoExecucao

        oItem = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
        If oItem Is Nothing OrElse oItem.Id < 1 Then
            Me.CancelWindow()
        End If

        ' A PartId of 0 hides the synchronous option and forces it checked, so saving such an
        ' activity always stores Sincrono as True.
        If oItem.PartId = 0 Then
            Me.chksincrono.Visible = False
            Me.chksincrono.Checked = True
        End If

        Me.txtnome.Text = oItem.Nome
        oFluxoExterno = DrataVia.WFWorkflow.Modules.Domain.FluxoExterno.GetInfo(Me.ItemId)
        ' A record counts as saved only when it is linked to an activity Id of 1 or more.
        If oFluxoExterno IsNot Nothing AndAlso oFluxoExterno.AtividadeId >= 1 Then
            oPonto = DrataVia.WFWorkflow.Services.Processo.Configuration.PontoEntrada.GetInfo(oFluxoExterno.PontoEntrada)
            If oPonto IsNot Nothing AndAlso oPonto.Id >= 0 Then
                ' The saved entry point's process is selected only if that process is still
                ' offered, meaning it still has entry points. Its entry list is then rebound and
                ' the type list rebuilt.
                If Me.lstprocesso.Items.FindByValue(oPonto.ProcessoId) IsNot Nothing Then
                    Me.lstprocesso.ClearSelection()
                    Me.lstprocesso.Items.FindByValue(oPonto.ProcessoId).Selected = True

                    Me.CarregaEntradas(oPonto.ProcessoId, oPonto.Id)
                    Me.LoadTypes()
                End If

                ' The saved entry is selected only if it is still among the entry points of the
                ' bound process.
                If Me.lstentradas.Items.FindByValue(oFluxoExterno.PontoEntrada.ToString) IsNot Nothing Then
                    Me.lstentradas.ClearSelection()
                    Me.lstentradas.Items.FindByValue(oFluxoExterno.PontoEntrada.ToString).Selected = True
                End If
                Me.chksincrono.Checked = oFluxoExterno.Sincrono

                ' Each parameter and the selected item are restored only when a non-blank value
                ' was stored. Blank settings leave the picker on its default.
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param1", String.Empty)) Then
                    Me.ddlParam1.SetSelectedValue(oItem.LeConfiguracao(Of String)("param1", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param2", String.Empty)) Then
                    Me.ddlParam2.SetSelectedValue(oItem.LeConfiguracao(Of String)("param2", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param3", String.Empty)) Then
                    Me.ddlParam3.SetSelectedValue(oItem.LeConfiguracao(Of String)("param3", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param4", String.Empty)) Then
                    Me.ddlParam4.SetSelectedValue(oItem.LeConfiguracao(Of String)("param4", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param5", String.Empty)) Then
                    Me.ddlParam5.SetSelectedValue(oItem.LeConfiguracao(Of String)("param5", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param6", String.Empty)) Then
                    Me.ddlParam6.SetSelectedValue(oItem.LeConfiguracao(Of String)("param6", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param7", String.Empty)) Then
                    Me.ddlParam7.SetSelectedValue(oItem.LeConfiguracao(Of String)("param7", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param8", String.Empty)) Then
                    Me.ddlParam8.SetSelectedValue(oItem.LeConfiguracao(Of String)("param8", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param9", String.Empty)) Then
                    Me.ddlParam9.SetSelectedValue(oItem.LeConfiguracao(Of String)("param9", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("param10", String.Empty)) Then
                    Me.ddlParam10.SetSelectedValue(oItem.LeConfiguracao(Of String)("param10", String.Empty))
                End If
                If Not String.IsNullOrWhiteSpace(oItem.LeConfiguracao(Of String)("selitem", String.Empty)) Then
                    Me.ddlSelItem.SetSelectedValue(oItem.LeConfiguracao(Of String)("selitem", String.Empty))
                End If
                ' Stored type values are integers read back from the activity configuration, and
                ' both default to the Nenhum values.
                oTipoItem = oItem.LeConfiguracao(Of Integer)("tipoitem", CInt(TipoItem.Nenhum))
                oTipoExec = oItem.LeConfiguracao(Of Integer)("tipoexecucao", CInt(TipoExecucao.Nenhum))

                ' When no "tipoitem" setting exists, both types are derived from the record's
                ' NovoItem code. For example, 0 gives Novo and Permanece, 2 gives Copia and
                ' Adiciona, and 5 gives Novo and Adiciona. A code outside 0 to 5 leaves the type
                ' as Nenhum.
                If oTipoItem = TipoItem.Nenhum Then
                    Select Case oFluxoExterno.NovoItem
                        Case 0
                            oTipoItem = TipoItem.Novo
                            oTipoExec = TipoExecucao.Permanece
                        Case 1
                            oTipoItem = TipoItem.Copia
                            oTipoExec = TipoExecucao.Reset
                        Case 2
                            oTipoItem = TipoItem.Copia
                            oTipoExec = TipoExecucao.Adiciona
                        Case 3
                            oTipoItem = TipoItem.Novo
                            oTipoExec = TipoExecucao.Reset
                        Case 4
                            oTipoItem = TipoItem.Copia
                            oTipoExec = TipoExecucao.Permanece
                        Case 5
                            oTipoItem = TipoItem.Novo
                            oTipoExec = TipoExecucao.Adiciona
                    End Select
                End If

                ' Applies the restored selections and panels. With Configura this also builds the
                ' attachment checklist, which the block below needs before it can check items.
                Me.InicializaCombos(oTipoItem, oTipoExec, oFluxoExterno.PropagaAnexos, oItem.LeConfiguracao(Of String)("loopattalias", String.Empty))

                ' Missing "loopmaxitems" shows 0, the same value btnok_Click saves for blank or
                ' invalid text.
                Me.txtMaxItems.Text = oItem.LeConfiguracao(Of String)("loopmaxitems", "0")
                If oFluxoExterno.PropagaAnexos = CInt(TipoPropagacao.Configura) Then
                    Me.chkanexos.ClearSelection()
                    If Not String.IsNullOrEmpty(oFluxoExterno.ListaAnexos) Then
                        ' ListaAnexos is a ";"-separated list of checklist values. For example,
                        ' "doc;42" checks the two matching items, and values no longer in the list
                        ' are ignored.
                        Dim sAnexos() As String = oFluxoExterno.ListaAnexos.Split(CChar(";"))
                        For i = 0 To UBound(sAnexos)
                            If Me.chkanexos.Items.FindByValue(sAnexos(i)) IsNot Nothing Then
                                Me.chkanexos.Items.FindByValue(sAnexos(i)).Selected = True
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Eventos"
    ''' <summary>
    ''' Saves the form. The three checks below each show an alert and stop before anything is
    ''' written. All of them register under the key "Error".
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        Dim oItem As Atividade
        Dim oResult As DrataVia.WFWorkflow.Modules.Objects.FluxoExterno
        Dim oSaidas As IEnumerable(Of AtividadeSaida)

        ' The selected entry value is compared numerically, so an empty selection or an Id below 1
        ' counts as missing.
        If String.IsNullOrEmpty(Me.lstentradas.SelectedValue) OrElse Me.lstentradas.SelectedValue < 1 Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", String.Format("alert('{0}');", DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("missingentry")), True)
            Exit Sub
        ElseIf Me.lstTipoItem.SelectedIndex = 0 OrElse Me.lstTipoExec.SelectedIndex = 0 Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", String.Format("alert('{0}');", DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("missingexectype")), True)
            Exit Sub
        ElseIf CInt(Me.lstTipoItem.SelectedValue) = TipoItem.Existente AndAlso String.IsNullOrWhiteSpace(Me.ddlSelItem.GetSelectedValue) Then
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", String.Format("alert('{0}');", DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("missingitemcode")), True)
            Exit Sub
        End If

        oItem = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)

        If oItem Is Nothing OrElse oItem.Id < 1 Then
            Me.CancelWindow()
        End If

        ' A disabled or blank name field falls back to "Process [Entry]" from the selected texts.
        ' For example, process "Sales" and entry "Start" give "Sales [Start]".
        If Not Me.txtnome.Enabled OrElse String.IsNullOrWhiteSpace(Me.txtnome.Text) Then
            oItem.Nome = String.Format("{0} [{1}]", Me.lstprocesso.SelectedItem.Text, Me.lstentradas.SelectedItem.Text)
        Else
            oItem.Nome = Me.txtnome.Text
        End If

        ' All settings are written on every save, including those for hidden panels, so the values
        ' of a hidden panel are stored as they stand.
        oItem.GravaConfiguracao("param1", Me.ddlParam1.GetSelectedValue)
        oItem.GravaConfiguracao("param2", Me.ddlParam2.GetSelectedValue)
        oItem.GravaConfiguracao("param3", Me.ddlParam3.GetSelectedValue)
        oItem.GravaConfiguracao("param4", Me.ddlParam4.GetSelectedValue)
        oItem.GravaConfiguracao("param5", Me.ddlParam5.GetSelectedValue)
        oItem.GravaConfiguracao("param6", Me.ddlParam6.GetSelectedValue)
        oItem.GravaConfiguracao("param7", Me.ddlParam7.GetSelectedValue)
        oItem.GravaConfiguracao("param8", Me.ddlParam8.GetSelectedValue)
        oItem.GravaConfiguracao("param9", Me.ddlParam9.GetSelectedValue)
        oItem.GravaConfiguracao("param10", Me.ddlParam10.GetSelectedValue)
        oItem.GravaConfiguracao("selitem", Me.ddlSelItem.GetSelectedValue)
        oItem.GravaConfiguracao("tipoitem", Me.lstTipoItem.SelectedValue)
        oItem.GravaConfiguracao("tipoexecucao", Me.lstTipoExec.SelectedValue)
        ' Saves the loop attachment's value. When the loop panel is hidden, InicializaCombos has
        ' already reset it to the empty placeholder.
        oItem.GravaConfiguracao("loopattalias", Me.ddlAttachment.SelectedValue)
        ' Blank or non-numeric text saves 0. IsNumeric also accepts decimals, which CInt rounds to
        ' even (2.5 gives 2). Values beyond Integer range also save 0.
        If String.IsNullOrWhiteSpace(Me.txtMaxItems.Text) OrElse Not IsNumeric(Me.txtMaxItems.Text) OrElse Math.Round(CDbl(Me.txtMaxItems.Text)) > Integer.MaxValue OrElse Math.Round(CDbl(Me.txtMaxItems.Text)) < Integer.MinValue Then
            Me.txtMaxItems.Text = "0"
        End If
        ' After the check above, the text is known to convert.
        oItem.GravaConfiguracao("loopmaxitems", CInt(Me.txtMaxItems.Text))

        ' A failure here shows an alert and stops before the flow record below is saved.
        Try
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(oItem)
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" + String.Format(Globalization.Glossary.GetText("errupdatef", Nothing), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("externalflow")) + "');", True)
            Exit Sub
        End Try

        ' Reuses the existing flow record if there is one. A new object has an AtividadeId below
        ' 1, which selects Create further down.
        oResult = DrataVia.WFWorkflow.Modules.Domain.FluxoExterno.GetInfo(Me.ItemId)
        If oResult Is Nothing Then
            oResult = New DrataVia.WFWorkflow.Modules.Objects.FluxoExterno
        End If

        oResult.PontoEntrada = CInt(Me.lstentradas.SelectedValue)
        oResult.Sincrono = Me.chksincrono.Checked

        ' For Novo, only the "show parent" checkbox matters. Checked stores Configura and
        ' unchecked stores Limpa, and no attachment list is kept.
        If CShort(Me.lstTipoItem.SelectedValue) = TipoItem.Novo Then 'TIPO "<NOVO>"
            If Me.chkshowparent.Checked Then
                oResult.PropagaAnexos = CInt(TipoPropagacao.Configura)
            Else
                oResult.PropagaAnexos = CInt(TipoPropagacao.Limpa)
            End If
            oResult.ListaAnexos = ""
        Else
            ' For the other types, the list value is stored directly. Only Configura keeps a list
            ' of checked attachments.
            oResult.PropagaAnexos = CInt(Me.lstpropagaanexos.SelectedValue)
            oResult.ListaAnexos = ""
            If oResult.PropagaAnexos = TipoPropagacao.Configura Then
                ' Joins the checked values with ";" in list order. For example, checked "doc" then
                ' "42" gives "doc;42", the format RecuperaItem splits.
                For i = 0 To Me.chkanexos.Items.Count - 1
                    If Me.chkanexos.Items(i).Selected = True Then
                        If oResult.ListaAnexos <> "" Then
                            oResult.ListaAnexos += ";"
                        End If
                        oResult.ListaAnexos += Me.chkanexos.Items(i).Value
                    End If
                Next
            End If
        End If

        Try
            ' Create links the record to this activity. An existing record is updated in place.
            If oResult.AtividadeId < 1 Then
                oResult.AtividadeId = Me.ItemId
                DrataVia.WFWorkflow.Modules.Domain.FluxoExterno.Create(oResult)
            Else
                DrataVia.WFWorkflow.Modules.Domain.FluxoExterno.Update(oResult)
            End If
        Catch ex As Exception
            Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" + String.Format(Globalization.Glossary.GetText("errupdatef", Nothing), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("externalflow")) + "');", True)
            Exit Sub
        End Try

        ' Outputs follow the synchronous flag. An asynchronous activity with no outputs gets one
        ' blank output. A synchronous activity loses all its outputs. Other cases leave the
        ' outputs unchanged.
        oSaidas = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.ListSaidas(Me.ItemId)
        If Not oResult.Sincrono And oSaidas.Count = 0 Then
            Dim oSaida As New DrataVia.WFWorkflow.Objects.AtividadeSaida
            oSaida.Titulo = ""
            oSaida.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(Me.ItemId)
            oSaida.Valor = ""

            ' CreateSaida returning less than 1 is treated as a failure.
            If DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.CreateSaida(oSaida) < 1 Then
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" + String.Format(Globalization.Glossary.GetText("errupdatef", Nothing), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("externalflow")) + "');", True)
                Exit Sub
            End If
        ElseIf oResult.Sincrono And oSaidas.Count > 0 Then
            ' Deletion stops at the first failure, so outputs after it remain.
            For i = 0 To oSaidas.Count - 1
                Try
                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.DeleteSaida(oSaidas(i).Id)
                Catch ex As Exception
                    Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" + String.Format(Globalization.Glossary.GetText("errupdatef", Nothing), DrataVia.WFWorkflow.Modules.Domain.MngGlossary.GetText("externalflow")) + "');", True)
                    Exit Sub
                End Try
            Next
        End If

        ' Reached unless saving the activity, the flow record or changing an output failed.
        Me.CloseAndRefresh()
    End Sub
    ''' <summary>
    ''' Changing the process rebinds its entry points. It then resets both type lists to their
    ''' placeholders, propagation to Limpa and the loop attachment, which hides all dependent
    ''' panels.
    ''' </summary>
    Private Sub lstprocesso_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstprocesso.SelectedIndexChanged
        Me.CarregaEntradas(CInt(Me.lstprocesso.SelectedValue))
        Me.InicializaCombos()
    End Sub
    ''' <summary>
    ''' A new item type clears the execution type back to its placeholder and propagation back to
    ''' Limpa.
    ''' </summary>
    Private Sub lstTipoItem_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstTipoItem.SelectedIndexChanged
        Me.InicializaCombos(CInt(Me.lstTipoItem.SelectedValue), 0, CInt(TipoPropagacao.Limpa))
    End Sub
    ''' <summary>
    ''' Keeps both type selections and resets only the propagation to Limpa. This can show or hide
    ''' the loop panel.
    ''' </summary>
    Private Sub lstTipoExec_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstTipoExec.SelectedIndexChanged
        Me.InicializaCombos(CInt(Me.lstTipoItem.SelectedValue), CInt(Me.lstTipoExec.SelectedValue), CInt(TipoPropagacao.Limpa))
    End Sub
    ''' <summary>
    ''' Keeps all three selections. With no alias passed, the loop attachment keeps its current
    ''' choice when the panel stays visible, and is reset when the panel is hidden.
    ''' </summary>
    Private Sub lstpropagaanexos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstpropagaanexos.SelectedIndexChanged
        Me.InicializaCombos(CInt(Me.lstTipoItem.SelectedValue), CInt(Me.lstTipoExec.SelectedValue), CInt(Me.lstpropagaanexos.SelectedValue))
    End Sub

#End Region
End Class
End Namespace
