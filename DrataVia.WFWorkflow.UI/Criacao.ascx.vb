Imports System.Web.UI.WebControls
Imports DrataVia.WFWorkflow.Objects

Partial Class Criacao
    Inherits Services.UI.LorvavexComponentFactory
    Implements Objects.Interfaces.IWFItemControl 'FRM or Component will catch evento
    Implements Objects.Interfaces.IWFItemLoadControl   'component instance will call loadcomplete after form action

    '*************************************************************************************
    'Creation Variables
    '*************************************************************************************

    Public Event ReturnItem(Message As String) Implements Objects.Interfaces.IWFItemControl.ReturnItem 'ITEM
    Private Property ReturnString As String

    Private _ParentForm As LorvavexItem

    Private ReadOnly Property IsParentOK As Boolean
        Get
            If CType(DrataVia.Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem) IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            ' The parent lookup is cached after the first success. IsParentOK searches again on
            ' every call.
            If _ParentForm Is Nothing Then
                _ParentForm = CType(DrataVia.Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)), LorvavexItem)
            End If
            Return _ParentForm
        End Get
    End Property

    Private ReadOnly Property CurrentItem As WFWorkflow.Objects.Interfaces.IWItemProcesso
        Get
            Return ParentForm.CurrentItem
        End Get
    End Property

    Private ReadOnly Property CurrentProcess As WFWorkflow.Objects.Processo
        Get
            Return ParentForm.CurrentProcess
        End Get
    End Property

    Private ReadOnly Property AutoExec As Boolean
        Get
            ' AutoExec only counts when the step has no delegate group, otherwise it is False.
            If ParentForm.CurrentStep.GrpDelegavel = Constantes.AcessoEtapa.NoOne Then
                Return ParentForm.CurrentStep.AutoExec
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property HideId As Boolean
        Get
            Return ParentForm.HideId
        End Get
    End Property

    '*************************************************************************************
    'Creation Page Methods
    '*************************************************************************************

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsParentOK Then
            ' The priority list is bound only on the first load, when it is still empty. On
            ' postbacks view state keeps its items, and rebinding would lose the user's edits and
            ' selection.
            If optPrioridade.Items.Count = 0 Then
                TrataRegionalization()
                LoadValues()
            End If
            LoadScripts()
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblprocessotit.Text = Services.MngGlossary.GetText("process")
        lbliditemtit.Text = Services.MngGlossary.GetText("itemid")
        lblnome.Text = Services.MngGlossary.GetText("itemname")
        lblprioridade.Text = Services.MngGlossary.GetText("priority")

        btnok.Text = Globalization.Glossary.GetText("ok")
        ' A disabled button's own value is not posted, so the click is sent through the explicit
        ' postback reference after disabling it. This keeps btnok_Click firing while blocking a
        ' second submit.
        btnok.Attributes.Add("onclick", "this.disabled=true;" + Me.Page.ClientScript.GetPostBackEventReference(btnok, "").ToString())
    End Sub

    Private Sub LoadScripts()
        Dim csbDisable As New Text.StringBuilder
        csbDisable.AppendLine("var _SubmitClicked = false;")
        csbDisable.AppendLine("function DisableAndSubmit(parControl) {")
        csbDisable.AppendLine("    if (_SubmitClicked == false) {")
        csbDisable.AppendLine("        _SubmitClicked = true;")
        csbDisable.AppendLine("        return true;")
        csbDisable.AppendLine("    } else {")
        csbDisable.AppendLine("        parControl.disabled=true;")
        csbDisable.AppendLine("        return false;")
        csbDisable.AppendLine("    }")
        csbDisable.AppendLine("}")
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "DisableAndSubmit", csbDisable.ToString(), True)
    End Sub

    Private Sub LoadValues()
        'carrega prioridades
        Dim priorities As IEnumerable(Of Objects.Prioridade) = Services.Configuration.Prioridade.List()
        optPrioridade.DataSource = priorities
        optPrioridade.DataTextField = "Titulo"
        optPrioridade.DataValueField = "Valor"
        optPrioridade.DataBind()

        ' With a single priority the list is hidden but still selected, so the CInt of
        ' SelectedValue on save still has a value.
        If optPrioridade.Items.Count = 1 Then
            optPrioridade.Visible = False
            lblprioridade.Visible = False
        End If

        lblprocesso.Text = CurrentProcess.Nome
        If CurrentProcess.UseCounter Then
            lbliditem.Text = CurrentItem.CounterId
        Else
            lbliditem.Text = CurrentItem.Item.Id
        End If
        txtnome.Text = CurrentItem.Item.Nome

        ' An unknown stored priority falls back to the first entry, so one option is always
        ' selected.
        If optPrioridade.Items.FindByValue(CurrentItem.Prioridade) IsNot Nothing Then optPrioridade.Items.FindByValue(CurrentItem.Prioridade).Selected = True Else optPrioridade.Items(0).Selected = True

        pnlItemId.Visible = Not HideId

        VerificaInicioDireto()

    End Sub

    Public Sub LoadComplete() Implements Objects.Interfaces.IWFItemLoadControl.LoadComplete
        ' ReturnString stays Nothing unless loading chose an automatic outcome. An empty string
        ' still raises ReturnItem(""), the same result as a successful save.
        If Not ReturnString Is Nothing Then RaiseEvent ReturnItem(ReturnString)
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If CheckItemName() Then
            Try
                'Called update on item and process
                Services.ItemWorkflow.Update(CurrentItem.Item)
                ' The item is updated before its priority is set and the process record saved. A
                ' failure between the two updates leaves only the item saved.
                CurrentItem.Prioridade = CInt(optPrioridade.SelectedValue)
                Services.ItemProcesso.Update(CurrentItem)
                RaiseEvent ReturnItem("")
            Catch ex As Exception
                ' Save failures are reported to the host as ERROR rather than thrown.
                RaiseEvent ReturnItem("ERROR")
            End Try
        End If
    End Sub

    Private Sub VerificaInicioDireto()
        'FIRST THING: CURRENT ETA IS THE INITIAL ETA.Verify if the process is starting direct.
        Dim startEvents As IEnumerable(Of Evento) = Services.Processo.Configuration.Evento.List(CurrentProcess.Id, CurrentProcess.EtaInicial, Constantes.ComponenteProcesso.Etapa, 0, Constantes.ComponenteProcesso.Evento)
        ' Nothing happens here unless there is exactly one start event.
        If startEvents.Count = 1 Then
            If startEvents(0).SucessorTipo <> Constantes.ComponenteProcesso.Etapa Then
                ' For a non-step successor on an AutoExec step, ReturnString "" makes LoadComplete
                ' report success without user input.
                If AutoExec Then
                    'Não é direto e etapa delegada automatica
                    'se houver somente uma decisao, e esta decisao nao tem assinatura, redireciona para essa deciao automaticamente
                    'isso se aplica apenas a decisoes do tipo interno, pois decisoes externas nao irao para esta tela de cliacao
                    ReturnString = ""
                End If
            Else
                'direct start. Any process that starts with an ETA is blocked at creation (Goes to atention by default)
                InicioDireto.Visible = False

                pnlDecisoes.Visible = True
                'initial event will always go to an ETA. Event it is a Gateway, in this step, should go to an ETA
                MontaDecisoes(startEvents(0).SucessorId)
            End If
        End If
    End Sub

    Private Sub MontaDecisoes(EtapaId As Integer)
        Dim currentEtapa As EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(EtapaId)
        ' When the step's access is the execute-step prefix followed by the initial step's id, the
        ' role check is skipped. For example, the prefix followed by "5" matches when EtaInicial
        ' is 5.
        If currentEtapa.Acesso.StartsWith(Constantes.AgentesProcesso.AcessoExecEtapa) AndAlso CurrentProcess.EtaInicial = CInt(currentEtapa.Acesso.Replace(Constantes.AgentesProcesso.AcessoExecEtapa, String.Empty)) Then
            'se esta "delegando" a etapa inicial tem que verificar se a etapa nao foi recriada. Se ela estiver recriada, o acesso tem que ser o acesso do usuairo da execucao it
        ElseIf Not DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(currentEtapa.Acesso, True) Then
            'redireciona para o inicio do processo e logar que existe um problema com a configuração do processo
            Dim proc As Processo = Services.Processo.GetInfo(currentEtapa.ProcessoId)
            ' Users without the start step's role get a logged warning and ERROR, and no decisions
            ' are built.
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "WFWorkflow Config", String.Format("Problem with process {0} [{1}]. User access to start step different from first step. Please correct process design to keep them equal.", proc.Nome, proc.Id), Monitoring.EventCodes.DELETION_ERROR)
            RaiseEvent ReturnItem("ERROR")
            Exit Sub
        End If

        Dim decisions As IEnumerable(Of Objects.Decisao) = Services.Processo.Configuration.Decisao.List(EtapaId)
        ' No decisions for the step is reported as ERROR. Exactly one unsigned decision on an
        ' AutoExec step is chosen automatically. The result, for example "DEC12;ITEM345", has the
        ' same format as the button arguments.
        If decisions.Count() > 0 Then

            'se houver somente uma decisao, e esta decisao nao tem assinatura, redireciona para essa deciao automaticamente. Verificar se etapa é delegada automatica
            If decisions.Count = 1 AndAlso AutoExec AndAlso decisions(0).Assinar = False Then
                'redireciona para a sua coleta de dados (tem que obedecer regras de prioridade e nome)
                ReturnString = "DEC" & decisions(0).Id & ";ITEM" & CurrentItem.Id
            Else
                'deciões aparecem para usuário escolher ou assinar
                lstdecisoes.DataSource = decisions
                lstdecisoes.DataBind()
            End If
        Else
            RaiseEvent ReturnItem("ERROR")
        End If
    End Sub

    Private Sub lstdecisoes_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles lstdecisoes.ItemCommand
        If CheckItemName() Then

            Try
                'Called update on item and process
                Services.ItemWorkflow.Update(CurrentItem.Item)
                CurrentItem.Prioridade = CInt(optPrioridade.SelectedValue)
                Services.ItemProcesso.Update(CurrentItem)
                ' The item and priority are saved before the command is checked, so an unknown
                ' command still persists the edits before reporting ERROR.
                If e.CommandName = "SELECT" Then
                    RaiseEvent ReturnItem(CType(e.CommandArgument, String))
                Else
                    RaiseEvent ReturnItem("ERROR")
                End If
            Catch ex As Exception
                RaiseEvent ReturnItem("ERROR")
            End Try
        End If
    End Sub

    Private Sub lstdecisoes_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles lstdecisoes.ItemDataBound
        ' Only data rows carry a Decisao and the btndecisao button. Header, footer and separator
        ' rows are skipped.
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then

            Dim currentDecisao As Objects.Decisao = CType(e.Item.DataItem, Objects.Decisao)
            Dim btndecisao As Button = CType(e.Item.FindControl("btndecisao"), Button)
            btndecisao.Text = currentDecisao.Nome
            btndecisao.CommandArgument = "DEC" & currentDecisao.Id & ";ITEM" & CurrentItem.Id
            btndecisao.CommandName = "SELECT"
        End If
    End Sub

    ''' <summary>
    ''' Check if Item Name and priority were informed
    ''' </summary>
    ''' <returns>True if name ready to continue</returns>
    Private Function CheckItemName() As Boolean
        ' An empty text box keeps the stored name. Whitespace-only text replaces it and then fails
        ' the check below.
        If Not String.IsNullOrEmpty(txtnome.Text) Then CurrentItem.Item.Nome = txtnome.Text

        ' Returns False after raising NAMEPENDING, so callers save nothing.
        If String.IsNullOrWhiteSpace(CurrentItem.Item.Nome) Then
            RaiseEvent ReturnItem("NAMEPENDING")
            Return False
        Else
            Return True
        End If
    End Function
End Class
