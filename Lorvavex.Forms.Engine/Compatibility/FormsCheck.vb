' Runs a read-only check before forms are migrated and reports, as a list of ExecResult messages,
' which forms, form pages, reports and workflow activities would have trouble. ExecuteSetup calls
' the checks in a fixed order on one shared list, so each check's section appears in that order.
' CheckFormsMigration runs first and returns the ids of forms judged invalid. CheckFormsPages,
' CheckReports and CheckFormsWorkflow then flag every place that uses one of those ids.
' CheckFormsWorkflow fans out to five per-activity-type checks that each return a CheckReturn, and
' CheckAddTitle merges their messages under one heading per process.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Management.Compatibility
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Library
Imports Lorvavex.Forms.Management.Ferramentas
Imports System.Xml
Imports DrataVia.Monitoring
Imports System.IO
Imports DrataVia.WFWorkflow
Imports DrataVia.WFWorkflow.Objects

Namespace Compatibility

    ''' <summary>
    ''' Fills in the PortalConfigProvider members: fixed identifier, priority and button text, an
    ''' Enabled flag taken from settings, two migration entry points that return Nothing, and
    ''' ExecuteSetup, which does all the checking.
    ''' </summary>
    Public Class FormsCheck
        Inherits PortalConfigProvider

        ''' <summary>
        ''' Identificador 
        ''' </summary>
        Public Overrides ReadOnly Property ControlIdentifier As String
            Get
                ' Fixed key string for this provider; changing it changes the identifier the base
                ' type sees.
                Return "ZURIFORMSCHECK"
            End Get
        End Property

        ''' <summary>
        ''' Não utilizado
        ''' </summary>
        ''' <param name="execParam">Não utilizado</param>
        Public Overrides Function PrepareMigration(execParam As String) As List(Of String)
            ' Returns Nothing rather than an empty list, so anything calling it receives a null
            ' reference.
            Return Nothing
        End Function


        ''' <summary>
        ''' Não utilizado
        ''' </summary>
        ''' <param name="execParam">Não utilizado</param>
        Public Overrides Function ExecuteMigration(execParam As String) As List(Of ExecResult)
            ' Also returns Nothing; no migration step runs from this provider.
            Return Nothing
        End Function

        ''' <summary>
        ''' Retorna: Verificar Novo Forms
        ''' </summary>
        Public Overrides ReadOnly Property SetupButtonText As String
            Get
                Return "Verificar Novo Forms"
            End Get
        End Property

        ''' <summary>
        ''' Indica se está habilitado (conforme SETTINGS)
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                ' Depends only on the setting; IsFormsInstalled is not consulted here, so the
                ' check can be enabled even when the modules it needs are missing.
                Return IsFormsEnabled()
            End Get
        End Property

        ''' <summary>
        ''' Indica se o Forms está habilitado em SETTINGS
        ''' </summary>
        Friend Shared Function IsFormsEnabled() As Boolean
            ' Boolean setting with default False, so the provider stays disabled unless the
            ' setting exists and is true.
            Return DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False)
        End Function

        ''' <summary>
        ''' Retorna se o Forms existe/está instalado nos servidores
        ''' </summary>
        Friend Shared Function IsFormsInstalled() As Boolean
            ' First lookup by fixed GUID in the portal module registry; a missing record or an Id
            ' below 1 counts as not installed and stops before the second lookup.
            Dim pmodfinfo = DrataVia.ValdaRex.Management.Modules.GetByGuid("351A6EC9-1362-456B-B827-7406D72D0CE8")
            If pmodfinfo Is Nothing OrElse pmodfinfo.Id < 1 Then
                Return False
            End If

            ' Second lookup in the workflow module registry; True only when both records exist
            ' with a positive Id.
            Dim workflowMod = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
            If workflowMod Is Nothing OrElse workflowMod.Id < 1 Then
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Indica a prioridade de execução relativa as demais configurações/migrações
        ''' </summary>
        Public Overrides ReadOnly Property ControlPriority As Integer
            Get
                Return 60
            End Get
        End Property

        ''' <summary>
        ''' Efetua a validação do forms
        ''' </summary>
        ''' <param name="execParam">não utilizado</param>
        Public Overrides Function ExecuteSetup(execParam As String) As List(Of ExecResult)
            ' The list starts with this header entry; every check then appends its own section
            ' header and lines to the same list, so the calls below set the section order.
            Dim retList As New List(Of ExecResult) From {New ExecResult() With {.ExecMessage = "Validação Pré-migração para o Novo Forms", .IsHeader = True}}
            ' Must run first, because its id list is the input of the three checks below. Only
            ' forms with an invalid area or missing XML files are put in it. The Id/ID_FIELD clash
            ' is reported and counted but does not add the form's id.
            Dim lista_formularios_invalidos = CheckFormsMigration(retList)
            CheckFormsPages(retList, lista_formularios_invalidos)
            CheckReports(retList, lista_formularios_invalidos)
            CheckFormsWorkflow(retList, lista_formularios_invalidos)
            ' Writes the full list under the tag "CHECK" before returning, so the written result
            ' and the returned list hold the same entries.
            MigrationTools.WriteResultFile(retList, "CHECK")
            Return retList
        End Function

        ''' <summary>
        ''' Identifica problemas na migração
        ''' </summary>
        ''' <param name="retList">Lista de Retorno do método</param>
        ''' <returns>Lsita de Identificação</returns>
        Private Function CheckFormsMigration(retList As List(Of ExecResult)) As IEnumerable(Of Integer)

            ' Ids of forms treated as broken by the later checks; each add is guarded by Contains,
            ' so an id appears at most once.
            Dim lista_invalidos As New List(Of Integer)

            retList.Add(New ExecResult() With {.ExecMessage = "ANÁLISE DOS FORMULÁRIOS", .IsHeader = True})

            ' Only forms whose Configuration is null, empty or whitespace are examined; the
            ' section reports them as pending migration. The query is lazy, so Any, Count and For
            ' Each each run the filter again.
            Dim allForms = From fm In FormConfigManager.ListAll() Where String.IsNullOrWhiteSpace(fm.Configuration) Select fm

            Dim problems As Integer
            Dim ID_FIELD As String

            If allForms IsNot Nothing AndAlso allForms.Any Then
                problems = 0
                retList.Add(New ExecResult() With {.ExecMessage = $"<b>{allForms.Count()}</b> formulários encontrados."})
                ' Name the field "Id" would be renamed to; read once per run and defaults to the
                ' literal "ID_FIELD" when the setting is absent.
                ID_FIELD = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.Forms.MigrationIdField", "ID_FIELD")
                For Each aform In allForms
                    ' Each form gets its own Try, so one failing form does not stop the loop. The
                    ' catch adds an error line but adds nothing to problems or to the invalid
                    ' list.
                    Try

                        'Valida área
                        Dim formArea = DrataVia.ValdaRex.Management.Area.GetInfo(aform.AreaId)
                        ' A missing area or one with Id 0 makes the form invalid and skips its
                        ' remaining checks through Continue For.
                        If formArea Is Nothing OrElse formArea.Id = 0 Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Formulário {aform.Titulo}[{aform.Apelido}] localizado em área inválida! <b>SERÁ EXCLUÍDO</b>", .IsError = True})
                            If Not lista_invalidos.Contains(aform.Id) Then
                                lista_invalidos.Add(aform.Id)
                            End If
                            problems += 1
                            Continue For
                        End If

                        ' The same handling applies when the form's XML configuration files are
                        ' not found.
                        If Not XMLFiles.CheckExistsXMLFiles(aform) Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Arquivos de configuração do formulário {aform.Titulo}[{aform.Apelido}] não encontrados!", .IsError = True})
                            If Not lista_invalidos.Contains(aform.Id) Then
                                lista_invalidos.Add(aform.Id)
                            End If
                            problems += 1
                            Continue For
                        End If

                        ' Path of the fields file; if it does not exist, the form passes with no
                        ' field checks and no message.
                        Dim ArquivoCampos As String = Diretorios.GetPathName(aform.AreaId, aform.Id, Diretorios.TipoArquivo.Campos)
                        If System.IO.File.Exists(ArquivoCampos) Then
                            Dim planilha = New XmlDocument()
                            ' A malformed file makes Load throw, which lands in the catch below as
                            ' an analysis error for this form.
                            planilha.Load(ArquivoCampos)

                            ' Both flags are local to the current form, so finding a field in one
                            ' form never affects another.
                            Dim found_ID As Boolean = False
                            Dim found_ID_FIELD As Boolean = False
                            ' Each child element of Objetos under the root element is treated as
                            ' one field.
                            For Each Node As XmlNode In planilha.SelectNodes("*/Objetos/*")
                                ' The field's name is the text of its first child named Apelido,
                                ' matched case-insensitively; nodes without one are ignored.
                                Dim campofist = (From n As Object In Node.ChildNodes Where Not String.IsNullOrWhiteSpace(CType(n, XmlNode).Name) AndAlso CType(n, XmlNode).Name.Equals("Apelido", StringComparison.OrdinalIgnoreCase) Select CType(n, XmlNode)).FirstOrDefault()
                                If campofist IsNot Nothing Then
                                    ' Example with ID_FIELD = "ID_FIELD" and fields Id, Nome,
                                    ' ID_FIELD: at Id a notice is added and found_ID is set; at
                                    ' ID_FIELD found_ID_FIELD is set and the error follows.
                                    ' Reversing the order gives the same error, raised when Id is
                                    ' reached. If the setting itself is "Id", the ElseIf can never
                                    ' match, so only the notice appears.
                                    If campofist.InnerText.Equals("Id", StringComparison.OrdinalIgnoreCase) Then
                                        retList.Add(New ExecResult() With {.ExecMessage = $"O formulário formulário {aform.Titulo}[{aform.Apelido}] possui um campo chamado <b>'ID'</b> Será alterado para <b>{ID_FIELD}</b>!"})
                                        found_ID = True
                                    ElseIf campofist.InnerText.Equals(ID_FIELD, StringComparison.OrdinalIgnoreCase) Then
                                        found_ID_FIELD = True
                                    End If
                                    ' Checked after every named field, so the error appears as
                                    ' soon as both names have been seen, whichever came first.
                                    If found_ID Then
                                        If found_ID_FIELD Then
                                            retList.Add(New ExecResult() With {.ExecMessage = $"O formulário formulário {aform.Titulo}[{aform.Apelido}] possui um campo chamado <b>'ID'</b> e um chamado <b>{ID_FIELD}</b>! O PADRAO DE ID DEVE SER TROCADO!", .IsError = True})
                                            problems += 1
                                            ' Leaves only the node loop, so a form reports the
                                            ' clash once and counts one problem for it.
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    Catch ex As Exception
                        ' Logs an error event with the form's id, title and alias; Nothing is
                        ' passed in the last argument.
                        Events.Raise(EventTypes.Error, "MigrationCheckError", $"FormMigration:[{aform.Id}]{aform.Titulo}/{aform.Apelido}", EventCodes.PortalError, Nothing)
                        retList.Add(New ExecResult() With {.ExecMessage = $"Erro ao tentar analisar o formulário {aform.Titulo}[{aform.Apelido}].", .IsError = True})
                    End Try
                Next
                ' The total covers invalid areas, missing files and Id clashes, but not exceptions
                ' caught above.
                If problems = 0 Then
                    retList.Add(New ExecResult() With {.ExecMessage = "Nenhum problema potencial encontrado."})
                Else
                    retList.Add(New ExecResult() With {.ExecMessage = $"Foram encontrados <b>{problems}</b> problemas."})
                End If
            Else
                retList.Add(New ExecResult() With {.ExecMessage = "Nenhum formulário pendente de migração."})
            End If

            ' The list is returned as IEnumerable(Of Integer); callers only use Contains on it.
            Return lista_invalidos
        End Function

        ''' <summary>
        ''' Efetua validações em páginas relacionadas ao forms
        ''' </summary>
        ''' <param name="retList">Lista de mensagens a ser retornada</param>
        Private Sub CheckFormsPages(retList As List(Of ExecResult), formIds As IEnumerable(Of Integer))

            ' Goes through every page instance of the module found by FORMULARIOS_GUID and checks
            ' the form that each instance is configured to show.
            retList.Add(New ExecResult() With {.ExecMessage = "ANÁLISE DOS FORMULÁRIOS EM PÁGINA", .IsHeader = True})

            Dim FORMULARIOS_GUID = "31A9282E-0F44-4c94-AD38-3AC5280BC275"
            Dim FORMULARIOS_ADM = "351A6EC9-1362-456B-B827-7406D72D0CE8"
            Dim contents As New List(Of DrataVia.ValdaRex.ValueObjects.Content)

            ' If this module is not found, contents stays the empty list and only the "none found"
            ' message is written.
            Dim mod_formularios = DrataVia.ValdaRex.Management.Modules.GetByGuid(FORMULARIOS_GUID)
            Dim mod_adm = DrataVia.ValdaRex.Management.Modules.GetByGuid(FORMULARIOS_ADM)

            If mod_formularios IsNot Nothing Then

                ' Each Content returned is one placement of the module, with its own Id and
                ' PageId.
                contents = DrataVia.ValdaRex.Management.Content.ListModules(mod_formularios.Guid, False)

            End If

            ' Also covers ListModules returning Nothing.
            If contents IsNot Nothing AndAlso contents.Any Then

                Dim problems As Integer
                problems = 0

                retList.Add(New ExecResult() With {.ExecMessage = $"<b>{contents.Count}</b> formulários em página encontrados."})

                For Each curcontent In contents
                    ' Preset to "N/A" so the catch message has a page value even when the failure
                    ' happens before the URL lookup.
                    Dim formPage As String = "N/A"
                    Try
                        ' A content item with no configuration is counted as a problem and its
                        ' other checks are skipped.
                        Dim fconfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(curcontent.Id)
                        If fconfig Is Nothing Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Configuração não encontrada para [{curcontent.Id}].", .IsError = True})
                            problems += 1
                            Continue For
                        End If

                        ' An empty URL means the page can't be resolved; this is counted and
                        ' skipped in the same way.
                        formPage = DrataVia.ValdaRex.Management.PortalPage.GetURL(curcontent.PageId)
                        If String.IsNullOrWhiteSpace(formPage) Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Página não encontrada para {fconfig.Title}[{curcontent.Id}].", .IsError = True})
                            problems += 1
                            Continue For
                        End If

                        ' MetaValues is a binary-serialized Hashtable; a failure to deserialize or
                        ' cast goes to the catch.
                        Dim config As Hashtable = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, fconfig.MetaValues), Hashtable)

                        ' A missing "formid" key leaves 0, and an item with no form selected is
                        ' not reported. A value CInt can't convert throws into the catch.
                        Dim formid = config("formid")
                        Dim i_formid As Integer = 0
                        If formid IsNot Nothing Then
                            i_formid = CInt(formid)
                        End If
                        If i_formid <> 0 Then
                            ' The invalid-list test comes before the lookup. Example: formid 12 in
                            ' the list gives a migration-problem error. Formid 15 not in the list,
                            ' with GetInfo returning Nothing or a form with no alias, gives a
                            ' not-found error.
                            If formIds.Contains(i_formid) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{i_formid}] em uso em {fconfig.Title}[{curcontent.Id}] na página {formPage} tem problemas de migração!", .IsError = True})
                                problems += 1
                                Continue For
                            Else
                                Dim form = FormManagement.GetInfo(CInt(config("formid")))
                                If form Is Nothing OrElse String.IsNullOrWhiteSpace(form.Apelido) Then
                                    retList.Add(New ExecResult() With {.ExecMessage = $"Formulário não encontrado para {fconfig.Title}[{curcontent.Id}] na página {formPage}.", .IsError = True})
                                    problems += 1
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' This catch adds an error line but does not increase problems, so the
                        ' summary below can say no problems while errors are listed.
                        retList.Add(New ExecResult() With {.ExecMessage = $"Erro ao analisar o formulário do conteúdo [{curcontent.Id}] na página {formPage}.", .IsError = True})
                    End Try
                Next

                If problems = 0 Then
                    retList.Add(New ExecResult() With {.ExecMessage = "Nenhum problema potencial encontrado."})
                Else
                    retList.Add(New ExecResult() With {.ExecMessage = $"Foram encontrados <b>{problems}</b> problemas."})
                End If

            Else
                retList.Add(New ExecResult() With {.ExecMessage = "Nenhum formulário em página encontrado."})
            End If

        End Sub

        ''' <summary>
        ''' Efetua validações em relatórios relacionados ao forms
        ''' </summary>
        ''' <param name="retList">Lista de mensagens a ser retornada</param>
        Private Sub CheckReports(retList As List(Of ExecResult), formIds As IEnumerable(Of Integer))

            ' Follows the same pattern as CheckFormsPages for the module found by REPORTS_GUID,
            ' but it checks the form behind each report and skips procedure-type reports.
            retList.Add(New ExecResult() With {.ExecMessage = "ANÁLISE DOS RELATÓRIOS", .IsHeader = True})

            Dim REPORTS_GUID = "6D680019-DBDE-44c3-8807-F908F8929FD2"
            Dim REPORTS_ADM = "6573ED14-FBF3-4270-AE4F-61FC7212ACF5"
            Dim contents As New List(Of DrataVia.ValdaRex.ValueObjects.Content)

            Dim mod_formularios = DrataVia.ValdaRex.Management.Modules.GetByGuid(REPORTS_GUID)
            Dim mod_adm = DrataVia.ValdaRex.Management.Modules.GetByGuid(REPORTS_ADM)

            ' Without this module, contents stays empty and only "no reports found" is written.
            If mod_formularios IsNot Nothing Then
                contents = DrataVia.ValdaRex.Management.Content.ListModules(mod_formularios.Guid, False)
            End If

            If contents IsNot Nothing AndAlso contents.Any Then

                Dim problems, reports As Integer
                problems = 0
                reports = 0

                retList.Add(New ExecResult() With {.ExecMessage = $"<b>{contents.Count}</b> relatórios encontrados."})

                For Each curcontent In contents
                    ' Preset for the catch message, as in CheckFormsPages.
                    Dim formPage = "N/A"
                    Try
                        Dim fconfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(curcontent.Id)
                        If fconfig Is Nothing Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Configuração não encontrada para [{curcontent.Id}].", .IsError = True})
                            problems += 1
                            Continue For
                        End If

                        formPage = DrataVia.ValdaRex.Management.PortalPage.GetURL(curcontent.PageId)
                        If String.IsNullOrWhiteSpace(formPage) Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"Página não encontrada para {fconfig.Title}[{curcontent.Id}].", .IsError = True})
                            problems += 1
                            Continue For
                        End If

                        Dim config As Hashtable = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, fconfig.MetaValues), Hashtable)

                        ' The report is looked up by the content id. A missing report or one whose
                        ' trimmed Type is "P" is skipped without being counted in reports.
                        Dim report = ReportManager.GetInfo(curcontent.Id)
                        If report Is Nothing OrElse report.Type.Trim() = "P" Then
                            Continue For
                        End If
                        reports += 1

                        ' Here the existence check uses FormConfigManager.GetInfo, while the page
                        ' check uses FormManagement.GetInfo.
                        If formIds.Contains(report.FormId) Then
                            retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{report.FormId}] em uso em {fconfig.Title}[{curcontent.Id}] na página {formPage} tem problemas de migração!", .IsError = True})
                            problems += 1
                            Continue For
                        Else
                            Dim form = FormConfigManager.GetInfo(report.FormId)
                            If form Is Nothing OrElse String.IsNullOrWhiteSpace(form.Apelido) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"Formulário não encontrado para relatório {fconfig.Title} [{curcontent.Id}] na página {formPage}.", .IsError = True})
                                problems += 1
                            End If
                        End If

                    Catch ex As Exception
                        retList.Add(New ExecResult() With {.ExecMessage = $"Erro ao analisar o relatório [{curcontent.Id}] na página {formPage}.", .IsError = True})
                    End Try
                Next

                ' Example: 10 contents and 7 counted reports give "3 procedure reports". Items
                ' that stopped earlier on a missing config, an empty URL or an exception also fall
                ' into that difference.
                If reports <> contents.Count Then
                    retList.Add(New ExecResult() With {.ExecMessage = $"Encontrados {contents.Count - reports} relatórios de procedure <b>(SERÃO MANTIDOS)</b>."})
                End If

                If problems = 0 Then
                    retList.Add(New ExecResult() With {.ExecMessage = "Nenhum problema potencial encontrado."})
                Else
                    retList.Add(New ExecResult() With {.ExecMessage = $"Foram encontrados <b>{problems}</b> problemas."})
                End If

            Else
                ' Written when the module is missing or has no placements.
                retList.Add(New ExecResult() With {.ExecMessage = "Nenhum relatório encontrado."})
            End If

        End Sub

        ''' <summary>
        ''' Efetua a validação em processos e atividades do workflow
        ''' </summary>
        ''' <param name="retList">Lista de resultados</param>
        Private Sub CheckFormsWorkflow(retList As List(Of ExecResult), formIds As IEnumerable(Of Integer))

            retList.Add(New ExecResult() With {.ExecMessage = "ANÁLISE DOS FORMULÁRIOS EM PROCESSOS", .IsHeader = True})
            ' Process ids to inspect; entries equal to 0 are skipped in the loop below.
            Dim processos = FormsWorkflowMigration.GetProcessList()
            If processos IsNot Nothing AndAlso processos.Any Then
                Dim pListaIgnoreFormid As List(Of Integer) = New List(Of Integer)
                ' Semicolon-separated process ids to leave out; the empty default means no process
                ' is skipped.
                Dim pSkipProcessIds As String = DrataVia.Library.Settings.GetSetting(Of String)("Lorvavex.Forms.Migration.SkipProcessIds", "")
                'Tenta converter a lista de processos a serem ignorados pelo migrador (ID de processos, separados por ";")
                If Not String.IsNullOrWhiteSpace(pSkipProcessIds) Then
                    ' Non-numeric entries are dropped and duplicates removed, e.g. "12;abc;12;40"
                    ' gives {12, 40}.
                    pListaIgnoreFormid = pSkipProcessIds.Split(";"c).Where(Function(a) IsNumeric(a)).Select(Function(a) CInt(a)).Distinct().ToList()
                End If
                retList.Add(New ExecResult() With {.ExecMessage = $"<b>{processos.Count}</b> processos encontrados."})

                Dim problems As Integer = 0
                Dim ProcActs As Integer = 0
                Dim ProblemProcs As Integer = 0

                For Each proc In processos

                    ' A 0 id is skipped silently and not counted anywhere.
                    If proc = 0 Then
                        Continue For
                    End If

                    ' The process is loaded before the skiplist test, so a listed id that does not
                    ' exist is reported as not found instead of skipped.
                    Dim pinfo As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Services.Processo.GetInfo(proc)

                    'Se não achar o processo
                    If pinfo Is Nothing OrElse pinfo.Id = 0 Then
                        retList.Add(New ExecResult() With {.ExecMessage = $"Processo [{proc}] não encontrado", .IsError = True})
                        problems += 1
                        Continue For
                    End If

                    'Verifica se o processo está em ignore
                    If pListaIgnoreFormid.Contains(proc) Then
                        retList.Add(New ExecResult() With {.ExecMessage = $"Processo [{proc}] não será migrado (skiplist)"})
                        Continue For
                    End If

                    Dim parea As DrataVia.ValdaRex.ValueObjects.Area = Nothing 'Área do processo

                    If pinfo IsNot Nothing Then
                        ' pinfo is known to be non-null here, so the area is always looked up.
                        parea = DrataVia.ValdaRex.Management.Area.GetInfo(pinfo.AreaId)
                    End If

                    'Valida área
                    If parea Is Nothing OrElse parea.Id = 0 Then
                        ' An invalid area counts one problem, and none of the process's activities
                        ' are checked.
                        retList.Add(New ExecResult() With {.ExecMessage = $"Processo {pinfo.Nome}[{pinfo.Id}] localizado em área inválida! <b>SERÁ EXCLUÍDO</b>", .IsError = True})
                        problems += 1
                        Continue For
                    End If

                    'PROCESSO OK (ENCONTRADO, NÃO ESTA NO SKIP, AREA VALIDA)
                    Dim process_has_problems As Boolean = False

                    'atividade de Define Formulario
                    Dim problems_count = CheckFormsSelect(pinfo.Id, formIds)
                    ' For each of the five checks, TotalProblems adds to the overall total and
                    ' TotalItems to ProcActs. The messages, including the "modules found" line,
                    ' are shown only when that check found problems.
                    problems += problems_count.TotalProblems
                    ProcActs += problems_count.TotalItems
                    If problems_count.TotalProblems > 0 Then
                        CheckAddTitle(process_has_problems, pinfo, retList, problems_count.MessageList)
                    End If

                    ' problems_count is reused for each check; its previous result has already
                    ' been added to the totals.
                    problems_count = CheckFormsExecution(pinfo.Id, formIds)
                    problems += problems_count.TotalProblems
                    ProcActs += problems_count.TotalItems
                    If problems_count.TotalProblems > 0 Then
                        CheckAddTitle(process_has_problems, pinfo, retList, problems_count.MessageList)
                    End If

                    problems_count = CheckFormsFiller(pinfo.Id, formIds)
                    problems += problems_count.TotalProblems
                    ProcActs += problems_count.TotalItems
                    If problems_count.TotalProblems > 0 Then
                        CheckAddTitle(process_has_problems, pinfo, retList, problems_count.MessageList)
                    End If

                    problems_count = CheckFormsExport(pinfo.Id, formIds)
                    problems += problems_count.TotalProblems
                    ProcActs += problems_count.TotalItems
                    If problems_count.TotalProblems > 0 Then
                        CheckAddTitle(process_has_problems, pinfo, retList, problems_count.MessageList)
                    End If

                    problems_count = CheckFormsAttach(pinfo.Id, formIds)
                    problems += problems_count.TotalProblems
                    ProcActs += problems_count.TotalItems
                    If problems_count.TotalProblems > 0 Then
                        CheckAddTitle(process_has_problems, pinfo, retList, problems_count.MessageList)
                    End If

                    ' A process counts once here however many checks flagged it, because
                    ' CheckAddTitle sets the flag by reference.
                    If process_has_problems Then
                        ProblemProcs += 1
                    End If
                Next
                retList.Add(New ExecResult() With {.ExecMessage = "______________________________________________________________________________"})
                ' ProcActs includes every activity of the five module types, even those skipped
                ' for lacking a form. The process count includes skipped, zero and not-found ids.
                retList.Add(New ExecResult() With {.ExecMessage = $"Foram encontradas <b>{ProcActs}</b> atividades a serem migradas em <b>{processos.Count}</b> processos."})
                If problems = 0 Then
                    retList.Add(New ExecResult() With {.ExecMessage = "Nenhum problema potencial encontrado."})
                Else
                    retList.Add(New ExecResult() With {.ExecMessage = $"Foram encontrados <b>{problems}</b> problemas em <b>{ProblemProcs}</b> processos."})
                End If
            Else
                ' This empty-list message is marked as a header, unlike the other sections' empty
                ' messages.
                retList.Add(New ExecResult() With {.ExecMessage = "Nenhum processo pendente de migração.", .IsHeader = True})
            End If

        End Sub

        ''' <summary>
        ''' Appends partialList to retList, preceded by a process heading only the first time for
        ''' that process. Example: if Select and Filler both report problems, the heading comes
        ''' before Select's lines and Filler's lines follow with no second heading. An empty
        ''' partialList changes neither the list nor the flag.
        ''' </summary>
        Private Sub CheckAddTitle(ByRef titleAdded As Boolean, pinfo As DrataVia.WFWorkflow.Objects.Processo, ByRef retList As List(Of ExecResult), partialList As List(Of ExecResult))
            If partialList.Count Then
                If Not titleAdded Then
                    retList.Add(New ExecResult() With {.ExecMessage = $"<b>Processo {pinfo.Nome}[{pinfo.Id}]</b>:"})
                End If
                titleAdded = True
                retList.AddRange(partialList)
            End If
        End Sub

        ''' <summary>
        ''' Result of one activity-type check for one process, combined by CheckFormsWorkflow.
        ''' </summary>
        Private Class CheckReturn
            ''' <summary>
            ''' Count of activities of the module type in the process, whether or not each one was
            ''' inspected.
            ''' </summary>
            Public TotalItems As Integer
            ''' <summary>
            ''' Problems found, with caught exceptions included.
            ''' </summary>
            Public TotalProblems As Integer
            ''' <summary>
            ''' Messages for the process, starting with the "modules found" line when any activity
            ''' exists; empty when there are none.
            ''' </summary>
            Public MessageList As List(Of ExecResult)
        End Class

        ''' <summary>
        ''' Checks the activities of one workflow module type whose "formid" setting names a form. 0
        ''' is skipped, an id in formIds is flagged, and otherwise FormManagement.GetInfo must find
        ''' the form. If the module is missing, the result is all zeros with no messages.
        ''' </summary>
        Private Function CheckFormsSelect(pId As Integer, formIds As IEnumerable(Of Integer)) As CheckReturn
            Dim problems As Integer = 0
            Dim formSelect As Integer = 0
            Dim retList As New List(Of ExecResult)

            Dim wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("A3A3FE21-4268-4814-B2B1-AFEB23FC4B61")
            If wfModule IsNot Nothing Then
                ' Activities of process pId that use wfModule.
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    formSelect = activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos 'Define Formulário' encontrados."})
                    ' ToArray takes a fixed copy before the loop.
                    For Each act In activities.ToArray()
                        Try
                            ' LeConfiguracao returns the default 0 when "formid" is not set, so
                            ' such activities are skipped.
                            Dim aformid As Integer = act.LeConfiguracao(Of Integer)("formid", 0)
                            If aformid = 0 Then
                                Continue For
                            ElseIf formIds.Contains(aformid) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{aformid}] em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                                Continue For
                            End If

                            Dim formconf = FormManagement.GetInfo(act.LeConfiguracao(Of Integer)("formid", 0))
                            If formconf Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{aformid}] em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                            End If

                        Catch ex As Exception
                            ' Unlike the page and form checks, an exception here counts as a
                            ' problem.
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If

            Return New CheckReturn() With {.TotalItems = formSelect, .TotalProblems = problems, .MessageList = retList}
        End Function

        ''' <summary>
        ''' Here the form is found through the activity's own form configuration, read by activity
        ''' id, and then resolved by alias. The checks run in order: the form must exist, must not
        ''' be in formIds, and must not carry external XML data. Activities with no configuration or
        ''' no alias are skipped.
        ''' </summary>
        Private Function CheckFormsExecution(pId As Integer, formIds As IEnumerable(Of Integer)) As CheckReturn
            Dim problems As Integer = 0
            Dim formExecute As Integer = 0
            Dim retList As New List(Of ExecResult)

            Dim wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769")
            If wfModule IsNot Nothing Then
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    formExecute = activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos '{wfModule.Titulo}' encontrados."})
                    Dim formReturn = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
                    For Each act In activities.ToArray()
                        Try

                            ' The configuration is keyed by activity id, not by a "formid"
                            ' setting.
                            Dim formconf = FormWorkflowConfigManager.GetInfo(act.Id)
                            If formconf Is Nothing OrElse String.IsNullOrWhiteSpace(formconf.Apelido) Then
                                Continue For
                            End If

                            Dim form = FormManagement.GetByAlias(formconf.Apelido)
                            If form Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário {formconf.Apelido} em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                                Continue For
                            ElseIf formIds.Contains(form.Id) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário {formconf.Apelido} em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                                Continue For
                            End If


                            ' Reached only by forms that passed the first two checks, so each
                            ' activity adds at most one problem.
                            If MigrationTools.HasConfigData(formconf) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário {formconf.Apelido} em uso na atividade {act.Nome}[{act.Id}] usa XML externo, <b>ESTA CONFIGURAÇÃO SERÁ PERDIDA</b>!", .IsError = True})
                                problems += 1
                            End If


                        Catch ex As Exception
                            ' Caught exceptions are counted as problems, as in the other activity
                            ' checks.
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If
            Return New CheckReturn() With {.TotalItems = formExecute, .TotalProblems = problems, .MessageList = retList}
        End Function

        ''' <summary>
        ''' Same inputs as CheckFormsSelect, but the order is reversed: the form must exist first,
        ''' then its returned Id is tested against formIds.
        ''' </summary>
        Private Function CheckFormsFiller(pId As Integer, formIds As IEnumerable(Of Integer)) As CheckReturn
            Dim problems As Integer = 0
            Dim formFill As Integer = 0
            Dim retList As New List(Of ExecResult)

            Dim wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("CCD110AE-A4B9-4974-B4EC-F446A296BE28")
            If wfModule IsNot Nothing Then
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    formFill = activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos '{wfModule.Titulo}' encontrados."})
                    Dim formReturn = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("08C0F195-D685-49D3-94BA-0FFAB06E2C1A")
                    For Each act In activities.ToArray()
                        Try
                            ' 0 means no form is set, and the activity is skipped without a
                            ' message.
                            Dim rid = act.LeConfiguracao(Of Integer)("formid", 0)
                            If rid = 0 Then
                                Continue For
                            End If
                            Dim formconf = FormManagement.GetInfo(rid)
                            If formconf Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                                Continue For
                            ElseIf formIds.Contains(formconf.Id) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                                Continue For
                            End If

                        Catch ex As Exception
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If
            Return New CheckReturn() With {.TotalItems = formFill, .TotalProblems = problems, .MessageList = retList}
        End Function

        ''' <summary>
        ''' Same logic as CheckFormsFiller, applied to the activities of another module type.
        ''' </summary>
        Private Function CheckFormsExport(pId As Integer, formIds As IEnumerable(Of Integer)) As CheckReturn
            Dim problems As Integer = 0
            Dim forExport As Integer = 0
            Dim retList As New List(Of ExecResult)

            Dim wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("35E01B6F-B88C-4499-A320-A8FA2D72992F")
            If wfModule IsNot Nothing Then
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    forExport = activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos '{wfModule.Titulo}' encontrados."})
                    Dim formReturn = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("7F8C6299-322C-45DF-ACA2-6A7DFDCB1117")
                    For Each act In activities.ToArray()
                        Try
                            Dim rid = act.LeConfiguracao(Of Integer)("formid", 0)
                            If rid = 0 Then
                                Continue For
                            End If

                            ' Not found is reported before the invalid-list test, so an activity
                            ' adds at most one problem.
                            Dim formconf = FormManagement.GetInfo(rid)
                            If formconf Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                                Continue For
                            ElseIf formIds.Contains(formconf.Id) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                            End If

                        Catch ex As Exception
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If
            Return New CheckReturn() With {.TotalItems = forExport, .TotalProblems = problems, .MessageList = retList}
        End Function

        ''' <summary>
        ''' Combines two module types into one result. The first is checked by its "formid" setting,
        ''' like CheckFormsFiller. The second is checked through a child-form alias. TotalItems is
        ''' the sum of both activity counts and problems accumulate across both.
        ''' </summary>
        Private Function CheckFormsAttach(pId As Integer, formIds As IEnumerable(Of Integer)) As CheckReturn
            Dim problems As Integer = 0
            Dim formAttach As Integer = 0
            Dim retList As New List(Of ExecResult)

            Dim wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3CB57AE4-1FF2-458C-BE50-D53F720FB9D3")
            If wfModule IsNot Nothing Then
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    formAttach = activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos '{wfModule.Titulo}' encontrados."})
                    Dim formReturn = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("415973B1-A7FC-4CB1-B648-22933131141B")
                    For Each act In activities.ToArray()
                        Try
                            ' 0 means no form is set, and the activity is skipped.
                            Dim rid = act.LeConfiguracao(Of Integer)("formid", 0)
                            If rid = 0 Then
                                Continue For
                            End If
                            Dim formconf = FormManagement.GetInfo(rid)
                            If formconf Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                                Continue For
                            ElseIf formIds.Contains(formconf.Id) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário [{rid}] em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                            End If
                        Catch ex As Exception
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If

            ' wfModule is reassigned, so error lines in the second loop carry this module's title.
            wfModule = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("E3DFBF27-FD95-48E1-869B-5221974E70A8")
            If wfModule IsNot Nothing Then
                Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(pId, "", wfModule.Guid, Nothing)
                If activities IsNot Nothing AndAlso activities.Any() Then
                    ' Added to, not replaced, so TotalItems covers both module types.
                    formAttach += activities.Count()
                    retList.Add(New ExecResult() With {.ExecMessage = $"{activities.Count()} módulos '{wfModule.Titulo}' encontrados."})
                    Dim formReturn = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("415973B1-A7FC-4CB1-B648-22933131141B")
                    For Each act In activities.ToArray()
                        Try
                            ' The child-form configuration is read by activity id; a missing
                            ' configuration or an empty ChildFormAlias skips the activity.
                            Dim childform = FormWorkflowConfigManager.GetFormChildConfig(act.Id)
                            If childform Is Nothing OrElse String.IsNullOrWhiteSpace(childform.ChildFormAlias) Then
                                Continue For
                            End If


                            ' The alias is resolved to a form, and that form's Id is tested
                            ' against formIds.
                            Dim form = FormManagement.GetByAlias(childform.ChildFormAlias)
                            If form Is Nothing Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário {childform.ChildFormAlias} em uso na atividade {act.Nome}[{act.Id}] não foi encontrado!", .IsError = True})
                                problems += 1
                            ElseIf formIds.Contains(form.Id) Then
                                retList.Add(New ExecResult() With {.ExecMessage = $"O formulário {childform.ChildFormAlias} em uso na atividade {act.Nome}[{act.Id}] tem problemas de migração!", .IsError = True})
                                problems += 1
                            End If

                        Catch ex As Exception
                            retList.Add(New ExecResult() With {.ExecMessage = $"{wfModule.Titulo} :{act.Nome} - ATV:{act.Id}|PR:{act.ProcessoId} [ERROR]", .IsError = True})
                            problems += 1
                        End Try
                    Next
                End If
            End If

            ' One CheckReturn holds both loops' messages in the order the modules were checked.
            Return New CheckReturn() With {.TotalItems = formAttach, .TotalProblems = problems, .MessageList = retList}
        End Function

    End Class
End Namespace
