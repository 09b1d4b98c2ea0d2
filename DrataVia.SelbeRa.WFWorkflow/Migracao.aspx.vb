' Migrates workflow processes, forms, modules and portal pages to a newer configuration layout,
' and reports each outcome as literal HTML inside placeholders. On first load, PrepareMigration
' lists the processes and forms still pending and enables the three action buttons only for a
' logged-in user in role "-1". The main button runs ExecutarMigracao, which works through fixed
' steps in order: it moves process deadlines into stage SLA settings, updates subprocess
' antecessors, copies closing text and the redirect URL back into user form module configs,
' regenerates forms, imports modules and republishes pages. A ViewState flag set after the first
' run makes later clicks on the same page force reprocessing of items already migrated. The other
' two buttons rerun only the form step or only the page step.
Imports DrataVia.SelbeRa.WFWorkflow
Imports System.Web.UI

Namespace Global.DrataVia.SelbeRa.WFWorkflow
Public Class Migracao
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only the first request fills the page. Postbacks rebuild nothing here, so the placeholders
    ''' then hold only what the button handlers add.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Me.PrepareMigration()
        End If
    End Sub

    Private Sub PrepareMigration()
        ' Process id 1 is never listed or migrated. A process that already has a GPS record counts
        ' as migrated, because ExecutarMigracao adds that record as its last step, so this list
        ' shows only pending processes.
        For Each p As DrataVia.WFWorkflow.Objects.Processo In DrataVia.WFWorkflow.Services.Processo.List(0, False)
            If p.Id <> 1 AndAlso Not DrataVia.WFWorkflow.Services.GPS.HasProcessGPS(p.Id) Then
                Me.phProcessos.Controls.Add(New LiteralControl(String.Format("{0} / {1} <br />", p.Nome, p.Alias)))
            End If
        Next
        Dim formList As IEnumerable(Of Structs.ValueObjects.Formulario) = DrataVia.SelbeRa.Management.ORMForm.List()
        ' A form is pending when it has no publication date but its generated .ascx already exists
        ' on disk. RepublishForms without forcing ends up processing this same set, because
        ' GerarForm skips forms without the .ascx.
        For Each f As Structs.ValueObjects.Formulario In formList.Where(Function(form) form.DataPublicacao Is Nothing AndAlso Me.IsFormPublished(form)).Select(Function(form) form)
            Me.phForms.Controls.Add(New LiteralControl(String.Format("{0} / {1} <br />", f.Titulo, f.Apelido)))
        Next
        'Validate user
        If DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser Is Nothing Then
            ' An anonymous user gets a login link that returns to this page, and all actions stay
            ' disabled.
            Me.lnkLogin.Visible = True
            Me.lnkLogin.NavigateUrl = "/login.aspx?returnurl=migracao.aspx"
            Me.ToggleActions(False)
        Else
            ' Only members of role "-1" may run the migration. Any other logged-in user sees an
            ' error message and disabled buttons.
            If DrataVia.AccessManagement.Security.IsInRoles("-1") Then
                Me.lnkLogin.Visible = False
                Me.ToggleActions(True)
            Else
                Me.phResult.Controls.Add(New LiteralControl("<span style=""color:red"">O usuário deve ser administrador da aplicação!<br />"))
                Me.btnok.Enabled = False
                Me.ToggleActions(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches all three action buttons together, so access checks cannot leave one button enabled
    ''' by mistake.
    ''' </summary>
    Public Sub ToggleActions(ByVal actionEnabled As Boolean)
        Me.btnok.Enabled = actionEnabled
        Me.btnForms.Enabled = actionEnabled
        Me.btnPages.Enabled = actionEnabled
    End Sub

    ''' <summary>
    ''' The first click on a freshly loaded page runs without forcing. After any run, "regerar" is
    ''' stored in ViewState, so every later click on the same page passes True. For example, a
    ''' second click reprocesses processes that already have GPS and republishes every form, not
    ''' only those without a publication date.
    ''' </summary>
    Private Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Dim forcarExecucao As Boolean = False
        If Me.ViewState.Item("regerar") IsNot Nothing Then
            forcarExecucao = True
        End If
        Me.ExecutarMigracao(forcarExecucao)
        Me.ViewState.Add("regerar", True)
    End Sub

    ''' <summary>
    ''' Each process is wrapped in its own Try, so one failure is reported and the loop moves on.
    ''' The later steps run whether or not the process loop ran. They are not wrapped, except for
    ''' module import, so an exception in them ends the run.
    ''' </summary>
    Private Sub ExecutarMigracao(ByVal forcarExecucao As Boolean)
        'Prazos
        Dim processList As IEnumerable(Of DrataVia.WFWorkflow.Objects.Processo) = DrataVia.WFWorkflow.Services.Processo.List(0, False)
        Dim stagesSla As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaSla) = DrataVia.WFWorkflow.Services.Processo.Configuration.SLA.List()
        ' The first SLA stage that generates delay receives the main deadline. The stage with the
        ' highest Ordem below it receives the partial deadline. For example, with stages at Ordem
        ' 1, 2 and 3 where only 3 has GeraAtraso, the partial deadline goes to Ordem 2. If no
        ' stage generates delay, both stay Nothing and the deadline block below is skipped.
        Dim ordemEtapaPrazoAdicao As DrataVia.WFWorkflow.Objects.EtapaSla = stagesSla.Where(Function(s) s.GeraAtraso).Select(Function(s) s).FirstOrDefault
        Dim ordemEtapaPrazoConclusao As DrataVia.WFWorkflow.Objects.EtapaSla = Nothing
        If ordemEtapaPrazoAdicao IsNot Nothing Then
            ordemEtapaPrazoConclusao = stagesSla.Where(Function(s) s.Ordem < ordemEtapaPrazoAdicao.Ordem).Select(Function(s) s).OrderByDescending(Function(s) s.Ordem).FirstOrDefault
        End If
        Me.lblProcesses.Text = "Resultado da migração dos processos:"
        Me.lblForms.Text = "Resultado da migração dos formulários:"
        'Verifica se o módulo de prazos está instalado!
        Dim modPrazos As DrataVia.WFWorkflow.Objects.Modulo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("C54FD91E-6D86-488E-B448-F2BEED66537D")
        'Verifica se já existe o campo novo na tabela.
        Dim sqlcmd As String = "SELECT COUNT(*) FROM SYSCOLUMNS WHERE ID = OBJECT_ID('WPRO_PROCESSO') AND NAME = 'PRO_N_PRAZO'"
        ' Counts the PRO_N_PRAZO column on WPRO_PROCESSO. The whole per-process loop runs only
        ' when the legacy deadline column exists.
        Dim sqlkmd As New DrataVia.DataAccess.Controls.DACommand() With {.CommandText = sqlcmd, .CommandType = CommandType.Text}
        If DrataVia.DataAccess.DAContext.ExecuteScalar("ElvaNo", sqlkmd, "") <> 0 Then
            ' Ids 0 and 1 are excluded, matching the pending list built on load.
            For Each p As DrataVia.WFWorkflow.Objects.Processo In processList.Where(Function(process) process.Id > 1).Select(Function(process) process)
                Try
                    ' A blank alias is filled from the cleaned process name and saved before the
                    ' GPS check, so even processes that were already migrated get an alias.
                    If String.IsNullOrWhiteSpace(p.Alias) Then
                        p.Alias = DrataVia.Library.Text.ClearString(p.Nome)
                        DrataVia.WFWorkflow.Services.Processo.Update(p)
                    End If
                    ' Already migrated processes are skipped unless the run is forced.
                    If Not forcarExecucao AndAlso DrataVia.WFWorkflow.Services.GPS.HasProcessGPS(p.Id) Then
                        Continue For
                    End If
                    'Migração de Prazos
                    If ordemEtapaPrazoAdicao IsNot Nothing Then
                        ' Reads the legacy fixed deadline, its type and the metadata XML text for
                        ' this process. The first returned row is used.
                        Dim query As String = String.Format("SELECT PRO_N_PRAZO, PRO_N_PRAZO_TIPO, PRO_C_METADATA  FROM WPRO_PROCESSO WHERE PRO_N_CODIGO = {0}", p.Id)
                        Dim commandSql As New DrataVia.DataAccess.Controls.DACommand() With {.CommandText = query, .CommandType = CommandType.Text}
                        Dim dtResult As DataTable = DrataVia.DataAccess.DAContext.ExecuteDataTable("ElvaNo", commandSql, "")
                        If dtResult IsNot Nothing Then
                            Dim deadline As Integer = CInt(dtResult.Rows(0).Item("PRO_N_PRAZO"))
                            Dim deadLineType As Integer = CInt(dtResult.Rows(0).Item("PRO_N_PRAZO_TIPO"))
                            Dim metadataString As String = String.Empty
                            If Not IsDBNull(dtResult.Rows(0).Item("PRO_C_METADATA")) Then
                                metadataString = CStr(dtResult.Rows(0).Item("PRO_C_METADATA"))
                            End If
                            'Prazo Dinâmico
                            Dim dynamicDeadline As String = String.Empty
                            ' The dynamic deadline is the raw text between the PrazoDinamico tags.
                            ' It stays empty when the metadata has no such tag or is DBNull.
                            If metadataString.Contains("PrazoDinamico") Then
                                dynamicDeadline = DrataVia.Library.Text.GetEnclosedContent(metadataString, "<PrazoDinamico>", "</PrazoDinamico>", 0, False)
                            End If
                            ' Nothing is written unless there is a nonzero fixed deadline or a
                            ' non-blank dynamic one.
                            If deadline <> 0 OrElse Not String.IsNullOrWhiteSpace(dynamicDeadline) Then
                                Dim slaType As String
                                ' Legacy type 1 maps to SLA type "1". Every other type maps to
                                ' "3".
                                If deadLineType = 1 Then
                                    slaType = 1.ToString
                                Else
                                    slaType = 3.ToString
                                End If
                                Dim deadlineText As String
                                Dim deadlineTextRevisao As String = Nothing
                                If deadline <> 0 Then
                                    Dim ts As TimeSpan = New TimeSpan(0, deadline, 0)
                                    ' The deadline is taken as minutes. For type 1, a deadline of
                                    ' 90 gives "01:30", and 90 * 0.7 = 63 minutes gives "01:03".
                                    ' For other types only the days part is kept: 4320 minutes
                                    ' gives "03", and 3024 minutes, which is 2 days 2:24, gives
                                    ' "02".
                                    Dim tsRev As TimeSpan = New TimeSpan(0, deadline * 0.7, 0) 'atraso parcial com relação ao prazo Master
                                    If deadLineType = 1 Then
                                        deadlineText = ts.ToString("hh\:mm")
                                        deadlineTextRevisao = tsRev.ToString("hh\:mm")
                                    Else
                                        deadlineText = ts.ToString("dd")
                                        deadlineTextRevisao = tsRev.ToString("dd")
                                    End If
                                Else
                                    ' A dynamic deadline leaves the revision text Nothing, so only
                                    ' the main SLA is written and the partial SLA block below is
                                    ' skipped.
                                    deadlineText = dynamicDeadline
                                End If
                                Dim initialStage As DrataVia.WFWorkflow.Objects.EtapaProcesso = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.GetInfo(p.EtaInicial)
                                ' Id is used as a Boolean, so only a stage with a nonzero Id gets
                                ' the keys. Keys follow the pattern SLA_{id} and SLA_{id}_TYPE,
                                ' where id is the SLA stage's Id.
                                If initialStage IsNot Nothing AndAlso initialStage.Id Then
                                    initialStage.AddConfig(String.Format("SLA_{0}", ordemEtapaPrazoAdicao.Id), deadlineText)
                                    initialStage.AddConfig(String.Format("SLA_{0}_TYPE", ordemEtapaPrazoAdicao.Id), slaType)
                                End If
                                ' The partial SLA uses the same type as the main one, with the 70%
                                ' text computed above.
                                If ordemEtapaPrazoConclusao IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(deadlineTextRevisao) Then
                                    initialStage.AddConfig(String.Format("SLA_{0}", ordemEtapaPrazoConclusao.Id), deadlineTextRevisao)
                                    initialStage.AddConfig(String.Format("SLA_{0}_TYPE", ordemEtapaPrazoConclusao.Id), slaType)
                                End If
                                ' Saves the initial stage once, after both the main and partial
                                ' keys are added.
                                DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.Update(initialStage)
                            End If
                        End If
                        'Migração de prazos composto
                        If modPrazos IsNot Nothing Then
                            Dim stageList As IEnumerable(Of DrataVia.WFWorkflow.Objects.EtapaProcesso) = DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.List(p.Id)
                            If stageList IsNot Nothing Then
                                For Each stage As DrataVia.WFWorkflow.Objects.EtapaProcesso In stageList
                                    Dim prazoList As IEnumerable(Of DrataVia.WFWorkflow.Objects.Prazo) = DrataVia.WFWorkflow.Services.Processo.Configuration.Prazo.List(stage.Id)
                                    If prazoList IsNot Nothing Then
                                        For Each p1 As DrataVia.WFWorkflow.Objects.Prazo In prazoList.Where(Function(prz) prz.ModuloId = modPrazos.Id).Select(Function(prz) prz)
                                            ' The entry's ParamAcao is used as the activity id.
                                            ' That activity's slaitem value becomes the SLA id on
                                            ' the stage, with the entry's Valor and Tipo as its
                                            ' value and type.
                                            Dim atividade As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(p1.ParamAcao)
                                            If atividade IsNot Nothing Then
                                                Dim slaitem As String = atividade.LeConfiguracao(Of String)("slaitem", String.Empty)
                                                If Not String.IsNullOrWhiteSpace(slaitem) Then
                                                    ' slaitem is cleared and saved on the activity
                                                    ' before the stage is updated, so a forced rerun
                                                    ' does not move the same item twice.
                                                    atividade.GravaConfiguracao("slaitem", String.Empty)
                                                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atividade)
                                                    stage.AddConfig(String.Format("SLA_{0}", slaitem), p1.Valor)
                                                    stage.AddConfig(String.Format("SLA_{0}_TYPE", slaitem), p1.Tipo)
                                                    DrataVia.WFWorkflow.Services.Processo.Configuration.Etapa.Update(stage)
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                        'List obsoletas
                        Dim listActivity As IEnumerable(Of DrataVia.WFWorkflow.Objects.Atividade) = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(p.Id, "", "C54FD91E-6D86-488E-B448-F2BEED66537D", Nothing)
                        ' Any activity of the module that still has a positive slaitem, or an
                        ' alterdeadline value not starting with "Alterar", is reported for manual
                        ' review. Nothing here changes the activity. This check runs only when a
                        ' delay-generating SLA stage exists.
                        If listActivity IsNot Nothing Then
                            For Each atv As DrataVia.WFWorkflow.Objects.Atividade In listActivity
                                Dim slaItemText As String = atv.LeConfiguracao(Of String)("slaitem", String.Empty)
                                ' CInt on a non-numeric slaitem throws, which lands in the
                                ' per-process Catch and reports the whole process as failed.
                                If Not String.IsNullOrWhiteSpace(slaItemText) AndAlso CInt(slaItemText) > 0 Then
                                    Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">A atividade {0}[{1}] no processo {2}[{3}] tem uma configuração de SLA que deve ser revista!<br />", atv.Nome, atv.Id, p.Nome, p.Id)))
                                End If
                                Dim slaProcessoItemText As String = atv.LeConfiguracao(Of String)("alterdeadline", String.Empty)
                                If Not String.IsNullOrWhiteSpace(slaProcessoItemText) AndAlso Not slaProcessoItemText.StartsWith("Alterar") Then
                                    Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">A atividade {0}[{1}] no processo {2}[{3}] tem uma configuração de SLA de processo que deve ser revista!<br />", atv.Nome, atv.Id, p.Nome, p.Id)))
                                End If
                            Next
                        End If
                    End If
                    ' The GPS record marks the process as migrated. It gets a new GUID, a fixed
                    ' provider identifier, empty access list and configuration, and priority -1.
                    ' It is added only when absent, so forced reruns do not create duplicates.
                    If Not DrataVia.WFWorkflow.Services.GPS.HasProcessGPS(p.Id) Then
                        DrataVia.WFWorkflow.Services.GPS.AddProcessGPS(New DrataVia.WFWorkflow.Objects.ProcessGPSView() With {.Identifier = Guid.NewGuid.ToString, .ProcessId = p.Id, .ProviderIdentifier = "BE4FC432-8B7D-444B-BD41-6B2DEC60F119", .AccessList = String.Empty, .Configuration = String.Empty, .Name = "GPS", .Priority = -1})
                    End If
                    Me.phProcessos.Controls.Add(New LiteralControl(String.Format("{0} / {1} migrado com sucesso! <br />", p.Nome, p.Alias)))
                Catch ex As Exception
                    ' The full exception goes to the monitoring event log, while the page shows
                    ' only the process name and alias.
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Lorvavex Migration", ex.ToString, DrataVia.Monitoring.EventCodes.Error_Lorvavex_Migration, Nothing)
                    Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">Erro na migração do processo {0} / {1}! </span><br />", p.Nome, p.Alias)))
                End Try
            Next
        End If
        'SubProcesso
        If DrataVia.WFWorkflow.Services.Processo.Configuration.SubProcess.UpdateAntecessors() > 0 Then
            ' Runs on every migration, independent of the legacy column check. The message appears
            ' only when at least one antecessor was updated.
            Me.phProcessos.Controls.Add(New LiteralControl("Antecessores de subprocesso atualizados com sucesso! <br />"))
        End If
        'Todos os Forms novos estão no UserForms!!!!!
        Dim formList2 As IEnumerable(Of Structs.ValueObjects.Formulario) = DrataVia.SelbeRa.Management.ORMForm.List()
        'Na última atualização do commerce, todas as condições de encerramento do form foram para o modulo, mas precisam retornar para o forms!
        Dim userForms As List(Of DrataVia.ValdaRex.ValueObjects.Content) = DrataVia.ValdaRex.Management.Content.ListModules("31A9282E-0F44-4c94-AD38-3AC5280BC275", True)
        ' Each user form module keeps its settings as a binary-serialized Hashtable in MetaValues.
        ' Only configs that have a formid but no endingtextfield yet are changed, so rerunning
        ' leaves already-updated modules alone.
        If userForms IsNot Nothing AndAlso userForms.Count > 0 Then
            For Each uf As DrataVia.ValdaRex.ValueObjects.Content In userForms
                Dim formUserCtrl As DrataVia.ValdaRex.ValueObjects.ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(uf.Id)
                If formUserCtrl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(formUserCtrl.MetaValues) Then
                    Dim formUserParams As Hashtable = DirectCast(DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, formUserCtrl.MetaValues), Hashtable)
                    If Not formUserParams.ContainsKey("endingtextfield") AndAlso formUserParams.ContainsKey("formid") Then
                        Dim formId As Integer = CInt(formUserParams.Item("formid"))
                        ' formId is used as a Boolean, so a zero id skips the module.
                        If formId Then
                            Dim form As Structs.ValueObjects.Formulario = formList2.Where(Function(f) f.Id = formId).Select(Function(f) f).FirstOrDefault
                            If form IsNot Nothing Then
                                ' Copies the form's closing text and redirect URL into the module
                                ' settings, then serializes the table back and saves the config.
                                formUserParams.Add("endingtextfield", form.TextoFechamento)
                                formUserParams.Add("urlredirectfield", form.UrlRedirect)
                                formUserCtrl.MetaValues = DrataVia.Library.Objects.ConvertObjectToString(formUserParams, System.Configuration.SettingsSerializeAs.Binary)
                                DrataVia.ValdaRex.Management.Content.Config.Update(formUserCtrl)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        'Regera os Forms
        Me.RepublishForms(forcarExecucao)
        'Importa os Módulos
        Try
            ' A failure during module import is caught and produces no message. Page republishing
            ' still runs after it.
            If Me.ImportModules() > 0 Then
                Me.phResult.Controls.Add(New LiteralControl("Módulos importados com sucesso!<br />"))
            End If
        Catch ex As Exception

        End Try
        'Regera páginas
        Me.RepublishPages()
    End Sub

    ''' <summary>
    ''' Without forcing, only forms with no publication date are processed. With forcing, every form
    ''' is processed. GerarForm sets the publication date on success, so non-forced runs shrink as
    ''' forms are migrated.
    ''' </summary>
    Private Sub RepublishForms(ByVal forcarExecucao As Boolean)
        Dim formList As IEnumerable(Of Structs.ValueObjects.Formulario) = DrataVia.SelbeRa.Management.ORMForm.List()
        Dim filteredFormList As IEnumerable(Of Structs.ValueObjects.Formulario) = formList.Where(Function(f) f.DataPublicacao Is Nothing).Select(Function(f) f)
        If forcarExecucao Then
            filteredFormList = formList.Select(Function(f) f)
        End If
        For Each f As Structs.ValueObjects.Formulario In filteredFormList
            Try
                Me.GerarForm(f)
                ' GerarForm catches its own errors and returns normally when it skips a form. The
                ' success line is therefore written for every form it returns from, and this Catch
                ' sees only errors raised outside it.
                Me.phForms.Controls.Add(New LiteralControl(String.Format("{0} / {1} migrado com sucesso!<br />", f.Titulo, f.Apelido)))
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Lorvavex Migration", ex.ToString, DrataVia.Monitoring.EventCodes.Error_Lorvavex_Migration, Nothing)
                Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">Erro na migração do formulário {0} / {1}!<br />", f.Titulo, f.Apelido)))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The first request calls /default.ashx with USERLOGIN set to the encrypted "login|password"
    ''' of the current user, built from the stored password decrypted. Its cookies are kept in
    ''' msCookies, so the page requests that follow share that session. A current user is required:
    ''' the buttons are disabled without one, and CurrentUser.Id is read directly.
    ''' </summary>
    Private Sub RepublishPages()
        Dim pageList As ArrayList = DrataVia.ValdaRex.Management.PortalPage.List(Nothing, Nothing, 0)
        Dim currentMember As DrataVia.Objects.Membership = DrataVia.DataMapper.DBContext.GetItem(Of DrataVia.Objects.Membership)(DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Id, Nothing, Nothing, DrataVia.Library.CacheManagement.CacheType.Application)
        Dim url As String = String.Concat("/default.ashx?&USERLOGIN=", DrataVia.Library.Encryption.EncQueryStr(String.Format("{0}|{1}", DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.CurrentUser.Login, DrataVia.Library.Encryption.Decrypt(currentMember.Password))))
        url = String.Concat(System.Web.HttpContext.Current.Request.Url.Scheme, "://", String.Concat(System.Web.HttpContext.Current.Request.Url.Host, url))
        Dim httpRequest As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)
        httpRequest.AllowAutoRedirect = True
        Dim msCookies As New System.Net.CookieContainer
        httpRequest.CookieContainer = msCookies
        ' This login request is outside any Try, so if it fails the method ends before any page is
        ' published.
        Dim httpResponse As System.Net.HttpWebResponse = httpRequest.GetResponse
        httpResponse.Close()
        Dim resultPublish As Boolean = False
        ' The ArrayList is cast element by element to PortalPage. Only pages already marked
        ' Published are republished.
        For Each p As DrataVia.ValdaRex.ValueObjects.PortalPage In pageList.Cast(Of Object).Select(Function(o) DirectCast(o, DrataVia.ValdaRex.ValueObjects.PortalPage))
            If p.Published Then
                Try
                    ' Starts publishing, then requests the page URL with an encrypted ACTION
                    ' number, reusing the login cookies. The response is closed without being
                    ' read.
                    DrataVia.ValdaRex.PortalCore.Publish.StartPublish(p.Id)
                    Dim pageURL As String = DrataVia.ValdaRex.Management.PortalPage.GetURL(p.Id)
                    pageURL = String.Format("{0}?ACTION={1}", pageURL, DrataVia.Library.Encryption.EncNumber(10))
                    Dim httpExecute As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(pageURL)
                    httpExecute.CookieContainer = msCookies
                    Dim httpResponsePublish As System.Net.HttpWebResponse = httpExecute.GetResponse
                    httpResponsePublish.Close()
                    resultPublish = True
                Catch ex As Exception
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Lorvavex Migration", ex.ToString, DrataVia.Monitoring.EventCodes.Error_Lorvavex_Migration, Nothing)
                    Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">Erro na republicação da página {0} / {1}!<br />", p.Title, p.Alias)))
                End Try
            End If
        Next
        ' The success message appears if at least one page got through without an exception.
        If resultPublish Then
            Me.phResult.Controls.Add(New LiteralControl("Páginas republicadas com sucesso!<br />"))
        End If
    End Sub

    ''' <summary>
    ''' A form is skipped if its .ascx is missing. Otherwise the earlier generated files are
    ''' deleted, the XML is trimmed and validated, and the script, facade and ascx are generated in
    ''' that order. Each generator returns error text, and the first non-empty text stops the chain
    ''' and is thrown to the outer Catch. Because the .ascx is deleted before generation, a form
    ''' that then fails no longer passes IsFormPublished on a later run.
    ''' </summary>
    Private Sub GerarForm(ByVal formInfo As Structs.ValueObjects.Formulario)
        Try
            If Not Me.IsFormPublished(formInfo) Then
                Exit Sub
            End If

            Me.DeleteFormFiles(formInfo)
            'valida e altera o XML se necessário
            If Not Me.ValidateXML(formInfo) Then
                Exit Sub
            End If
            'valida o formulário
            If Not Me.ValidateForm(formInfo) Then
                Exit Sub
            End If
            Dim pathName As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, True)
            Dim gen As DrataVia.SelbeRa.Engine.CodeGeneration = New DrataVia.SelbeRa.Engine.CodeGeneration(formInfo.Id, pathName)
            Dim GenData As String = gen.GenerateScript()
            'Gera o facade
            If String.IsNullOrWhiteSpace(GenData) Then
                GenData = gen.GenerateValueObjectFacade
            End If
            'Gera o ascx
            If String.IsNullOrWhiteSpace(GenData) Then
                GenData = gen.GenerateASCX
            End If
            ' Reaching this line with empty GenData means all three generators returned no error.
            If Not String.IsNullOrWhiteSpace(GenData) Then Throw New Exception(GenData)

            Dim file As System.IO.StreamWriter = Nothing
            Try
                If Not System.IO.Directory.Exists(pathName) Then
                    System.IO.Directory.CreateDirectory(pathName)
                End If
                ' The audit file is created empty if missing. One line is then appended with the
                ' user id, a round-trip ("o") timestamp and the client IP. Any failure in this
                ' block is ignored and publication still proceeds.
                Dim RecordAuditing = System.IO.Path.Combine(pathName, "GenData.alvitix")
                If Not System.IO.File.Exists(RecordAuditing) Then
                    System.IO.File.WriteAllText(RecordAuditing, String.Empty)
                End If
                file = System.IO.File.AppendText(RecordAuditing)
                file.WriteLine(String.Format("<!--(USID [{0}] - {1} - IP [{2}])-->", DrataVia.SelbeRa.Management.DataTools.CurrentUserId, DateTime.Now.ToString("o"), System.Web.HttpContext.Current.Request.UserHostAddress))
                file.Flush()
            Catch ex As Exception
            Finally
                If Not (file Is Nothing) Then
                    file.Close()
                    file.Dispose()
                End If
            End Try

            'Alterando status da publicação
            formInfo.DataPublicacao = Now
            ' Setting the publication date removes the form from the non-forced list and from the
            ' pending list shown on load.
            formInfo.Publicador = DrataVia.SelbeRa.Management.DataTools.CurrentUserId
            DrataVia.SelbeRa.Management.ORMForm.Update(formInfo)
        Catch ex As Exception
            Me.phResult.Controls.Add(New LiteralControl(String.Format("<span style=""color:red"">Erro na republicação do formulário {0} / {1}!<br />", formInfo.Titulo, formInfo.Apelido)))
        End Try
    End Sub

    ''' <summary>
    ''' A form counts as published when the generated file named path + alias + ".ascx" exists. The
    ''' path is concatenated directly, so it is expected to end with a separator.
    ''' </summary>
    Private Function IsFormPublished(ByVal formInfo As Structs.ValueObjects.Formulario)
        Dim pathName As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, True)
        Dim result As Boolean = System.IO.File.Exists(String.Concat(pathName, formInfo.Apelido, ".ascx"))
        Return result
    End Function

    ''' <summary>
    ''' Removes the four alias-based generated files and the folder's Script.sql. Missing files are
    ''' ignored.
    ''' </summary>
    Private Sub DeleteFormFiles(ByVal formInfo As Structs.ValueObjects.Formulario)
        Dim pathName As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, True)
        'Deletar os arquivos criados anteriormente caso exista.
        Dim targetFile As String = String.Concat(pathName, formInfo.Apelido)
        DeleteFileIfExists(targetFile & ".ascx")
        DeleteFileIfExists(targetFile & "Facade.vb")
        DeleteFileIfExists(targetFile & "ProtoType.ascx")
        DeleteFileIfExists(targetFile & "ValueObject.vb")
        DeleteFileIfExists(pathName & "Script.sql")
    End Sub
    Private Sub DeleteFileIfExists(ByVal filename As String)
        If System.IO.File.Exists(filename) Then
            System.IO.File.Delete(filename)
        End If
    End Sub

    ''' <summary>
    ''' Every child of the first Objetos element whose local name does not appear in the form's HTML
    ''' is removed, except Chave, and the XML file is saved. For example, with children Nome, Email
    ''' and Chave and HTML mentioning only "Nome", Email is removed. Any exception returns False,
    ''' and GerarForm then skips the form.
    ''' </summary>
    Private Function ValidateXML(ByVal formInfo As Structs.ValueObjects.Formulario) As Boolean
        Try
            Dim xml As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.Xml)
            Dim html As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.Html)
            Dim xdoc As New System.Xml.XmlDocument
            Dim strhtml As String = DrataVia.SelbeRa.Toolbox.File.Read(html, -1)
            'Validar o xml antes da geração.
            xdoc.Load(xml)
            ' ToList takes a snapshot first, because removing nodes while walking the live
            ' ChildNodes list would skip the node after each one removed.
            For Each n As System.Xml.XmlNode In xdoc.GetElementsByTagName("Objetos").Item(0).ChildNodes.Cast(Of System.Xml.XmlNode)().ToList()
                ' InStr with CompareMethod.Text matches without regard to case, and it matches the
                ' name anywhere in the HTML, including inside longer words.
                If InStr(1, strhtml, n.LocalName, CompareMethod.Text) = 0 AndAlso n.LocalName <> "Chave" Then
                    xdoc.GetElementsByTagName("Objetos").Item(0).RemoveChild(n)
                End If
            Next
            xdoc.Save(xml)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False on the first broken rule. Each object needs a non-empty Apelido that is
    ''' unique, a TextBox needs MaxLenght, and a missing TipoCampo is allowed only for FormChild,
    ''' Label or DIV (any case). At least one non-Chave object must exist. Load or parse exceptions
    ''' are not caught here and reach GerarForm's Catch.
    ''' </summary>
    Public Shared Function ValidateForm(ByVal formInfo As Structs.ValueObjects.Formulario) As Boolean
        Dim XMLdoc As New System.Xml.XmlDocument
        Dim node As System.Xml.XmlNode
        Dim fieldsCount As Integer = 0
        Dim xmlFileName As String = DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formInfo.PortalId, formInfo.AreaId, formInfo.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId, DrataVia.SelbeRa.Management.Ferramentas.Diretorios.TipoArquivo.Xml)
        XMLdoc.Load(xmlFileName)
        For Each node In XMLdoc.GetElementsByTagName("Objetos").Item(0).ChildNodes
            If node("Apelido") Is Nothing OrElse String.IsNullOrWhiteSpace(node("Apelido").InnerText) Then
                'falha objeto deve ter um apelido
                Return False
            End If

            ' The XPath counts every object under the root's Objetos with this Apelido. The
            ' current node is one of them, so a count above 1 means a duplicate.
            If XMLdoc.SelectNodes("*/Objetos/*[Apelido='" & node("Apelido").InnerText & "']").Count > 1 Then
                'falha apelido duplicado
                Return False
            End If

            If Not node("Tipo") Is Nothing AndAlso node("Tipo").InnerText = "TextBox" Then
                If node("MaxLenght") Is Nothing OrElse String.IsNullOrWhiteSpace(node("MaxLenght").InnerText) Then
                    Return False
                End If
            End If

            If node("TipoCampo") Is Nothing OrElse node("TipoCampo").InnerText = "" Then
                'ACRESCENTA DIV NA EXCEÇÃO
                If node("Tipo").InnerText <> "FormChild" AndAlso node("Tipo").InnerText <> "Label" AndAlso node("Tipo").InnerText.ToUpper <> "DIV" Then
                    'falha objeto deve ter uma ação
                    Return False
                End If
            End If

            ' Chave nodes pass the checks but do not count as fields. For example, a form whose
            ' only object is Chave fails.
            If node.Name <> "Chave" Then
                fieldsCount += 1
            End If
        Next

        If fieldsCount = 0 Then
            Return False
        End If
        'passou!
        Return True
    End Function

    ''' <summary>
    ''' Every .ascx under the modules folder, searched recursively, is passed to ImportModule. The
    ''' call reports its outcome through result, and only Success outcomes are counted.
    ''' </summary>
    Public Function ImportModules() As Integer
        Dim modulesPath As String = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.ModulesPhysical
        'obtem arquivos de módulos
        Dim modulesAscx As String() = System.IO.Directory.GetFiles(modulesPath, "*.ascx", System.IO.SearchOption.AllDirectories)
        Dim totalImported As Integer = 0
        ' Removes every occurrence of the modules path, case-insensitively, with regex escaping so
        ' backslashes match literally. This leaves the name relative to the modules folder.
        Dim getModuleFilename As Func(Of String, String) = Function(name As String) System.Text.RegularExpressions.Regex.Replace(name, System.Text.RegularExpressions.Regex.Escape(modulesPath), String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If Not modulesAscx Is Nothing AndAlso modulesAscx.Any() Then
            For Each ascx As String In modulesAscx
                Dim result As DrataVia.ValdaRex.ValueObjects.Constants.ModuleImportResult
                DrataVia.ValdaRex.Management.Modules.ImportModule(getModuleFilename(ascx), result)
                If result = DrataVia.ValdaRex.ValueObjects.Constants.ModuleImportResult.Success Then
                    totalImported += 1
                End If
            Next
        End If
        'retorna quantidade de arquivos importados com sucesso
        Return totalImported
    End Function

    ''' <summary>
    ''' Forces republishing of every form, with the same per-form reporting as the full migration.
    ''' </summary>
    Private Sub btnForms_Click(sender As Object, e As EventArgs) Handles btnForms.Click
        Me.RepublishForms(True)
    End Sub

    ''' <summary>
    ''' Runs only the page republishing step, including its login request.
    ''' </summary>
    Private Sub btnPages_Click(sender As Object, e As EventArgs) Handles btnPages.Click
        Me.RepublishPages()
    End Sub

End Class
End Namespace
