' Shows the decisions of the current workflow step as buttons, or a delegation panel while the
' step still has to be assigned to a user, along with the step's message, and reports the outcome
' to the host item form through the ReturnItem event. Page_Load builds the delegation panel, then
' the decision buttons, then the message. All state is read through the enclosing LorvavexItem,
' which is looked up once and cached. A step with a single decision can be auto-executed: its Id
' is stored during load and raised only when the host calls LoadComplete, after the same ownership
' check that guards a button click. Delegation writes the chosen user and an assignment history
' entry, and that entry is what stops the delegation panel from being offered again.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports ProcessConfig = DrataVia.WFWorkflow.Services.Processo.Configuration
Imports DrataVia.WFWorkflow.Services.UI
Imports DrataVia.WFWorkflow.Services.Workflow
''' <summary>
''' The host receives one of three kinds of string through ReturnItem: a decision Id, "CANCEL" or
''' "ERROR".
''' </summary>
Public Class Decisoes : Inherits LorvavexComponentFactory
    Implements IWFItemControl, IWFItemLoadControl
    Protected WithEvents pnlDecisoes As Panel
    Protected WithEvents pnlMensagem As Panel
    Protected WithEvents phMensagem As PlaceHolder
    Protected WithEvents lstdecisoes As Repeater
    Protected WithEvents pnlDelegar As Panel
    Protected WithEvents lbldelegar As Label
    Protected WithEvents lstdelegar As DropDownList
    Protected WithEvents userPkr As UserPicker
    Protected WithEvents btndelegar As Button

    Public Event ReturnItem(obj As String) Implements IWFItemControl.ReturnItem
    ''' <summary>
    ''' Set only by the auto-exec branch of MontaDecisoes; LoadComplete raises it when it is not
    ''' Nothing.
    ''' </summary>
    Private Property ReturnString As String
    ''' <summary>
    ''' Computed in MontaDecisoes as the longest decision name, with a minimum of 5, plus 2; names
    ''' "Aprovar" (7) and "Não" (3) give 9.
    ''' </summary>
    Private Property ButtonWidth As Integer = 0 'Largura dos botões
    Private _ParentForm As LorvavexItem
    ''' <summary>
    ''' Searches the ancestor chain again on each read, unlike ParentForm, which caches its result.
    ''' </summary>
    Private ReadOnly Property IsParentOK As Boolean
        Get
            If Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem)) IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property ParentForm As LorvavexItem
        Get
            ' A lookup that returns Nothing is not remembered, so the search runs again on the
            ' next read.
            If _ParentForm Is Nothing Then
                _ParentForm = Library.Objects.GetParentObjectByType(Me, GetType(LorvavexItem))
            End If

            Return _ParentForm
        End Get
    End Property
    Private ReadOnly Property CurrentStep As EtapaProcesso
        Get
            Return ParentForm.CurrentStep
        End Get
    End Property

    ''' <summary>
    ''' Without parameters on the parent, a new ItemParametro is built on every read, with a fresh
    ''' step-item lookup and a blank EtapaProcesso.
    ''' </summary>
    Private ReadOnly Property ItemParams As ItemParametro
        Get
            If ParentForm.ItemParams IsNot Nothing Then
                Return ParentForm.ItemParams
            End If

            Return New ItemParametro(ParentForm.CurrentItem, Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId), ParentForm.CurrentProcess, New EtapaProcesso)
        End Get
    End Property

    Private ReadOnly Property EtapaItemId As Integer
        Get
            Return ParentForm.EtapaItemId
        End Get
    End Property

    Private ReadOnly Property CurrentProcess As Objects.Processo
        Get
            Return ParentForm.CurrentProcess
        End Get
    End Property

    Private ReadOnly Property AutoExec As Boolean
        Get
            ' A delegable step (GrpDelegavel not 0) never auto-executes, so its decision always
            ' has to be chosen by hand.
            If ParentForm.CurrentStep.GrpDelegavel = 0 Then
                Return ParentForm.CurrentStep.AutoExec
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' Controla eventos de carga da página
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Every member reads through ParentForm, so nothing is built when the control is not
        ' inside a LorvavexItem.
        If Not Me.IsParentOK Then
            Exit Sub
        End If
        TrataRegionalization()

        ' Decisions are bound even when delegation hides pnlDecisoes. Because AutoExec is False
        ' for delegable steps, the single-decision shortcut cannot fire in that case.
        MontaDelegar()

        MontaDecisoes()

        MontaMensagem()

    End Sub
    ''' <summary>
    ''' Trata a internacionalização da página
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TrataRegionalization()
        ' The glossary text takes the step name in its {0} placeholder.
        lbldelegar.Text = String.Format(Services.MngGlossary.GetText("selectattach"), Me.CurrentStep.Nome)
        btndelegar.Text = Services.MngGlossary.GetText("attach")
    End Sub

    ''' <summary>
    ''' controla a exibição de delegar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MontaDelegar()
        If DelegarItem(EtapaItemId) Then
            Me.pnlDelegar.Visible = True
            Me.pnlDecisoes.Visible = False

            ' A value of -2 means any user may be chosen, so the free user picker is shown instead
            ' of a group list.
            If Me.CurrentStep.GrpDelegavel = -2 Then
                userPkr.Initialize()
                userPkr.Visible = True
                lstdelegar.Visible = False
                Exit Sub
            End If

            ' The group id is passed as a string. A group with no users falls back to the same
            ' free picker.
            Dim Users As Dictionary(Of Integer, String) = Services.Tools.GetAllUsers(CStr(Me.CurrentStep.GrpDelegavel))
            If Users.Count = 0 Then
                userPkr.Initialize()
                userPkr.Visible = True
                lstdelegar.Visible = False
                Exit Sub
            End If

            lstdelegar.Visible = True
            userPkr.Visible = False
            ' The list is filled only when it is empty, so on postback the items and selection
            ' restored by the control are kept. The "0" placeholder at index 0 is why
            ' btndelegar_Click treats SelectedIndex < 1 as no choice.
            If lstdelegar.Items.Count = 0 Then
                For Each key As Integer In Users.Keys
                    lstdelegar.Items.Add(New ListItem(Users(key), CStr(key)))
                Next
                lstdelegar.Items.Insert(0, New ListItem(Glossary.GetText("msgselect"), "0"))
            End If

        Else
            Me.pnlDelegar.Visible = False
            Me.pnlDecisoes.Visible = True
        End If
    End Sub

    'Verifica se deve delegar o item
    Private Function DelegarItem(etapaItemId As Integer) As Boolean
        If Me.CurrentStep.GrpDelegavel = 0 Then
            Return False
        End If

        Dim etapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId)

        If etapaItem.UsuVinculado = 0 Then
            Return True
        End If

        ' The history is filtered to this item, step and step item at the Definitions log level;
        ' -1 is passed for the instance and action filters.
        Dim listHist = Services.ItemWorkflow.Historico.List(itemId:=Me.ItemParams.ItemProcesso.Item.Id,
                                                   etapaId:=Me.ItemParams.EtapaItem.EtapaId,
                                                   etapaItemId:=Me.ItemParams.EtapaItem.Id,
                                                   instId:=-1,
                                                   acaoId:=-1,
                                                   decrescente:=False,
                                                   logLevel:=HistoryLogLevel.Definitions)

        If listHist Is Nothing OrElse listHist.Count = 0 Then
            Return True
        End If

        If (From d In listHist Where d.TipoAcao = ComponenteProcesso.Atribuicao Select d).Any() Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Mostra as mensagens cadastradas para uma etapa
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MontaMensagem()
        ' A step message is shown in one of three ways: as plain text with dynamic fields filled
        ' in, through a loaded message module, or as a Detalhes control when the step has no
        ' message.
        If Me.CurrentStep Is Nothing Then
            Exit Sub
        End If

        Me.pnlMensagem.Visible = True
        Dim Message As Control
        Dim AuxMessage As MessageModule

        If Not String.IsNullOrWhiteSpace(Me.CurrentStep.Mensagem) Then
            If String.IsNullOrWhiteSpace(Me.CurrentStep.ModuloMensagem) Then
                Me.phMensagem.Controls.Add(New LiteralControl(Services.Tools.TrataCamposDinamicos(Me.CurrentStep.Mensagem, ItemParams)))
                Exit Sub
            End If

            ' The fixed ID lets a second call from lstdecisoes_ItemCommand refresh the module
            ' already added by Page_Load instead of adding a duplicate.
            Message = phMensagem.FindControl(Me.ID & "_Message")
            If Message Is Nothing Then
                AuxMessage = CType(Me.LoadControl(ProcessConfig.Etapa.GetControleMostraMensagem(Me.CurrentStep.ModuloMensagem)), MessageModule)
                AuxMessage.ID = Me.ID & "_Message"
                AuxMessage.ShowMessage(Me.CurrentStep.Mensagem, ItemParams)
                Me.phMensagem.Controls.Add(AuxMessage)
            Else
                CType(Message, MessageModule).ShowMessage(Me.CurrentStep.Mensagem, ItemParams)
            End If

            Exit Sub
        End If

        ' Only Page_Load reaches this branch, because the call from lstdecisoes_ItemCommand
        ' requires a non-empty message.
        Dim details As Detalhes = CType(Page.LoadControl(String.Format("{0}WFWorkflow/ItemProcesso/Detalhes.ascx", ValdaRex.Management.Settings.AppSettings.Paths.Modules)), Detalhes)
        details.ID = String.Format("DETAILS_{0}", Me.ID)
        details.SelectStep = EtapaItemId
        Me.phMensagem.Controls.Add(details)

    End Sub

    Private Sub MontaDecisoes()
        Dim decisoes = ProcessConfig.Decisao.List(Me.CurrentStep.Id)

        ' When there are no decisions, "ERROR" is raised during load.
        If decisoes.Count > 0 Then
            ' With one decision, AutoExec on and no signature required, the Id is only stored and
            ' nothing is bound. If decision 17 is the only one, ReturnString becomes "17" and
            ' LoadComplete raises it later.
            If decisoes.Count = 1 AndAlso Me.AutoExec AndAlso Not decisoes(0).Assinar Then
                Dim dec = decisoes(0)
                Me.ReturnString = CStr(dec.Id)
                Exit Sub
            End If

            ButtonWidth = 5
            For d As Integer = 0 To decisoes.Count - 1
                If decisoes(d).Nome.Length > ButtonWidth Then
                    ButtonWidth = decisoes(d).Nome.Length
                End If
            Next

            ButtonWidth = ButtonWidth + 2

            lstdecisoes.DataSource = decisoes
            lstdecisoes.DataBind()
        Else
            RaiseEvent ReturnItem("ERROR")
        End If
    End Sub

    ''' <summary>
    ''' Passes when the step item exists and is either unassigned or assigned to the current user.
    ''' With UsuVinculado 45, user 45 passes and user 46 gets the "dupaction" alert and False.
    ''' </summary>
    Private Function CheckDuplicateAction() As Boolean
        Dim etapaItem = Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId)

        If etapaItem Is Nothing OrElse
            (etapaItem.UsuVinculado <> 0 AndAlso
            etapaItem.UsuVinculado <> ValdaRex.Management.Settings.CurrentUser.Id) Then
            SetModuleStartupScript("DuplicateAction", "alert('" & Services.MngGlossary.GetText("dupaction") & "');")
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub btndelegar_Click(sender As Object, e As EventArgs) Handles btndelegar.Click
        ' Only the control that MontaDelegar made visible is validated. The list needs an index
        ' past the placeholder, and the picker needs an id of at least 1.
        If lstdelegar.Visible And lstdelegar.SelectedIndex < 1 Then
            SetModuleStartupScript("SelectUser", "alert('" & Services.MngGlossary.GetText("selectuser") & "');")
            Exit Sub
        End If

        If Not lstdelegar.Visible And CInt(userPkr.SelectedValue) < 1 Then
            SetModuleStartupScript("SelectUser", "alert('" & Services.MngGlossary.GetText("selectuser") & "');")
            Exit Sub
        End If

        Dim etapa = Services.ItemProcesso.EtapaItem.GetInfo(EtapaItemId)

        Dim username As String = String.Empty
        Dim userId As Integer

        If lstdelegar.Visible Then
            userId = CInt(lstdelegar.SelectedValue)
            If userId > 0 Then
                username = lstdelegar.SelectedItem.Text
            End If
        Else
            userId = CInt(userPkr.SelectedValue)
            If userId > 0 Then
                username = userPkr.SelectedItem.Text
            End If
        End If

        ' The user is linked to the step item before the history entry is written.
        etapa.UsuVinculado = userId

        Services.ItemProcesso.EtapaItem.Update(etapa)

        ' Writing the entry as Atribuicao is what makes DelegarItem return False on the next load,
        ' so the decision buttons appear again.
        Services.ItemWorkflow.Historico.Create(etapa,
                                      ItemParams.ItemProcesso,
                                      String.Format(Services.MngGlossary.GetText("delegatedto"), username),
                                      HistoryLogLevel.TextOperator,
                                      ComponenteProcesso.Atribuicao,
                                      userId,
                                      0,
                                      ValdaRex.Management.Settings.CurrentUser.Id)

        ' "CANCEL" returns control to the host without choosing a decision.
        RaiseEvent ReturnItem("CANCEL")
    End Sub

    ''' <summary>
    ''' Acts only after the auto-exec branch of MontaDecisoes has set ReturnString. The ownership
    ''' check runs again at this point, just as it does for a button click.
    ''' </summary>
    Public Sub LoadComplete() Implements IWFItemLoadControl.LoadComplete
        If ReturnString IsNot Nothing Then
            If Not (CheckDuplicateAction()) Then
                RaiseEvent ReturnItem("CANCEL")
            Else
                RaiseEvent ReturnItem(ReturnString)
            End If
        End If
    End Sub

    Private Sub lstdecisoes_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles lstdecisoes.ItemCommand
        If e.CommandName = "SELECT" Then
            ' The ownership check runs before the decision is reported, so a step taken by another
            ' user yields "CANCEL" instead of the decision Id.
            If Not (CheckDuplicateAction()) Then
                RaiseEvent ReturnItem("CANCEL")
                Exit Sub
            End If

            RaiseEvent ReturnItem(CStr(e.CommandArgument))

            ' After reporting, the message is rebuilt only for steps that have both a message and
            ' a message module.
            If Me.CurrentStep Is Nothing Then
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(Me.CurrentStep.Mensagem) Then
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(Me.CurrentStep.ModuloMensagem) Then
                Exit Sub
            End If

            ' The message is refreshed only for this one fixed module identifier; any other module
            ' keeps the output built during Page_Load.
            If Me.CurrentStep.ModuloMensagem <> "3aaa48dc-9426-4270-9b3b-407c8c094769" Then
                Exit Sub
            End If

            MontaMensagem()
        Else
            RaiseEvent ReturnItem("ERROR")
        End If
    End Sub

    ''' <summary>
    ''' Only data rows are filled; header, footer and separator templates are skipped.
    ''' </summary>
    Private Sub lstdecisoes_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles lstdecisoes.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim decisao As Objects.Decisao = CType(e.Item.DataItem, Objects.Decisao)
            Dim botao = CType(e.Item.FindControl("btndecisao"), Button)
            botao.Text = decisao.Nome
            botao.CommandArgument = CStr(decisao.Id)
            ' "SELECT" is the only command lstdecisoes_ItemCommand accepts. Any other command
            ' makes it raise "ERROR".
            botao.CommandName = "SELECT"
        End If
    End Sub
End Class
