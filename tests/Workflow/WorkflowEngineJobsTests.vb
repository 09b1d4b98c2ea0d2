' Runs the engine's jobs through its services against the database. Each test designs start ->
' Pedido -> decision Aprovar -> Aprovação in an area of the class's own and starts items as the
' engine does. It then checks deadlines, the inbox, markers, archiving, export and import, and the
' periodic task host. Tests that change settings restore them in a Finally block. Background work
' (a sub-process start, a reassignment, the task host's timers) is awaited by polling a bounded
' number of times. Private members are reached by reflection where a single behaviour is checked.
Imports System.Configuration
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Security
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' Jobs of the workflow engine through its Services facade (DrataVia.WFWorkflow.Services): the inbox of a step's role, export of a
    ''' process to a .wex package and its import, archiving of finished items and the periodic task host,
    ''' markers on items, and SLA deadlines over working days and holidays.
    ''' </summary>
    Public Class WorkflowEngineJobsTests
        Inherits UsersTest

        ''' <summary>
        ''' Area id shared by every test of the class; 0 means the area has not been created yet.
        ''' </summary>
        Private Shared _areaId As Integer

        ''' <summary>An area of the tests' own, whose data folder (exports, items' files) lies under the site's root.</summary>
        Private Shared Function AreaId() As Integer
            ' Creates a portal and its area once, with a random key in their aliases and folders;
            ' later calls return the stored id.
            If _areaId = 0 Then
                Dim key As String = Guid.NewGuid().ToString("N").Substring(0, 8)
                Dim portal As New DrataVia.ValdaRex.ValueObjects.Portal With {.Name = "Jobs " & key, .Alias = "w" & key, .Folder = "w" & key & "/"}
                DrataVia.DataMapper.DBContext.AddItem(portal)
                Dim area As New DrataVia.ValdaRex.ValueObjects.Area With {.Name = "Workflow", .Alias = "wf", .Folder = "wf/", .Portal = portal}
                DrataVia.DataMapper.DBContext.AddItem(area)
                _areaId = area.Id
            End If
            Return _areaId
        End Function

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"},
                                                 New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Services.Processo.Configuration.Node.Create(item)
            Return item
        End Function

        ''' <summary>Start point leading to the step "Pedido", whose decision "Aprovar" leads to "Aprovação".</summary>
        Private Shared Function DesignProcess() As WFO.Processo
            ' Every designed process lives in the class's own area and has a random name suffix.
            Dim proc As New WFO.Processo With {.Nome = "Jobs " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = AreaId(), .Ativo = True, .Alias = "jobs"}
            Services.Processo.Create(proc)
            Dim nodes = {AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Pedido"),
                         AddNode(proc.Id, Constantes.ClassIds.Decisao, "Aprovar"), AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovação")}
            For i As Integer = 0 To 2
                Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(i).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                                   .DestinationPortId = nodes(i + 1).Ports.First(Function(p) p.IsInputPort).Id,
                                                                                   .Title = If(i = 2, "Aprovado", Nothing)})
            Next
            ' Returns the process as stored, read back by GetInfo.
            Return Services.Processo.GetInfo(proc.Id)
        End Function

        Private Shared Function StepOf(proc As WFO.Processo, name As String) As EtapaProcesso
            ' Single throws when the step name is missing or repeated in the process.
            Return Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = name)
        End Function

        ''' <summary>Starts an item of the process as the engine does; returns it.</summary>
        Private Shared Function StartItem(userId As Integer, proc As WFO.Processo, Optional name As String = "Pedido de compra") As WFO.ItemProcesso
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            ' The ItemProcesso is captured before ExecWorkflow runs the item on from the start, so
            ' the caller gets the object that the engine created.
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, name, 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        ''' <summary>A deadline on the step as the deadline editor (DrataVia.WFWorkflow.UI's PrazoConfig) saves it; returns it.</summary>
        Private Shared Function Deadline(stepInfo As EtapaProcesso, tipo As Constantes.TipoPrazo, valor As String, acao As Constantes.TipoAcao, Optional paramAcao As String = "") As WFO.Prazo
            ' Every deadline is saved with PrioridadeId -1, an empty Intervalo, and a name with a
            ' random suffix.
            Dim item As New WFO.Prazo With {.Etapa = stepInfo, .Nome = "Prazo " & Guid.NewGuid().ToString("N").Substring(0, 6), .PrioridadeId = -1,
                                            .Tipo = tipo, .Valor = valor, .Acao = acao, .ParamAcao = paramAcao, .Intervalo = ""}
            Services.Processo.Configuration.Prazo.Create(item)
            Return item
        End Function

        ''' <summary>
        ''' The engine outside a request, as the periodic task host runs it: step modules are loaded from the modules
        ''' folder (WFWorkflow.ModulesPath), here the tests' own, as a site's bin.
        ''' </summary>
        Private Shared Sub OutsideARequest()
            ' Clearing HttpContext.Current makes the engine run as it does outside a request; the
            ' modules path points at the test run's base directory.
            HttpContext.Current = Nothing
            Setting("WFWorkflow.ModulesPath", AppDomain.CurrentDomain.BaseDirectory)
        End Sub

        ''' <summary>An activity of the step module (by its GUID) that a deadline runs, as the deadline editor creates it; returns its id.</summary>
        Private Shared Function TimedActivity(proc As WFO.Processo, moduleGuid As String, name As String) As Integer
            Dim moduleId As Integer = Services.Configuration.Modulo.List().Single(Function(m) m.Guid.Equals(moduleGuid, StringComparison.OrdinalIgnoreCase)).Id
            Return Services.Processo.Configuration.Atividade.Create(New Atividade With {.ModuloId = moduleId, .ModuloGUID = moduleGuid, .Nome = name, .ProcessoId = proc.Id})
        End Function

        ''' <summary>Runs the item's scheduled actions now, as the periodic task does when they fall due.</summary>
        Private Shared Sub RunDueActions(item As WFO.ItemProcesso)
            ' Each scheduled action of the item is moved to one minute ago so that it counts as
            ' due; ExecutaAcoesAgendadas then runs all due actions in one call.
            For Each action In Services.ItemProcesso.AcaoItem.List(item.Id)
                action.Execucao = Now.AddMinutes(-1)
                Services.ItemProcesso.AcaoItem.Update(action)
            Next
            Services.Manager.ExecutaAcoesAgendadas()
        End Sub

        <Fact>
        Public Sub DeadlinesOfEachTypeFallDueAsTheirTypeSays()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            ' working time on this step is one minute a day, on weekdays
            Services.Configuration.WorkDays.Create(New WFO.Workdays With {.ProcessoId = proc.Id, .EtapaId = request.Id, .SegSexIni = "08:00", .SegSexFim = "08:01"})
            ' the editor's "hours", "working hours" and "due date/time"
            Dim hours = Deadline(request, Constantes.TipoPrazo.HorasCorridas, "3", Constantes.TipoAcao.Desviar, request.Id.ToString())
            Dim workingHours = Deadline(request, Constantes.TipoPrazo.HoraUtil, "3", Constantes.TipoAcao.Desviar, request.Id.ToString())
            Dim dueDate = Deadline(request, Constantes.TipoPrazo.Expression, "2031-03-04 10:00:00", Constantes.TipoAcao.Desviar, request.Id.ToString())
            ' the database keeps whole seconds
            Dim started As Date = Now.AddSeconds(-1)

            Dim item As WFO.ItemProcesso = StartItem(userId, proc)

            Dim dueOf = Function(p As WFO.Prazo) Services.ItemProcesso.AcaoItem.GetInfo(item.Id, p.Id).Execucao.Value
            ' Elapsed hours: the due time is three hours after the start, so it lies between
            ' started + 3 h and now + 3 h.
            Assert.InRange(dueOf(hours), started.AddHours(3), Now.AddHours(3))
            ' Three working hours at one working minute a day take 180 working days, about 36
            ' weeks, so the due date must lie far beyond 30 days.
            Assert.True(dueOf(workingHours) > started.AddDays(30), dueOf(workingHours).ToString("s"))
            ' The expression type keeps the given date and time exactly.
            Assert.Equal(New Date(2031, 3, 4, 10, 0, 0), dueOf(dueDate))
        End Sub

        <Fact>
        Public Sub TimedActivityOfAStepRunsWhenItsDeadlineFallsDue()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                Dim proc As WFO.Processo = DesignProcess()
                ' a timed "finish the item" an hour after the step starts
                Dim finish As Integer = TimedActivity(proc, "D7841B5B-FDFE-40B8-9A4B-2B01935236C6", "Encerrar")
                ' A deadline of one elapsed hour whose action is DecoratorPrazo, with the timed
                ' activity's id as its parameter.
                Deadline(StepOf(proc, "Pedido"), Constantes.TipoPrazo.HorasCorridas, "1", Constantes.TipoAcao.DecoratorPrazo, finish.ToString())
                ' Applied after the design but before the item starts, so the item runs as the
                ' task host would run it.
                OutsideARequest()
                Dim item As WFO.ItemProcesso = StartItem(userId, proc)
                ' The started item waits at exactly one step.
                Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, -1, True))

                RunDueActions(item)

                ' the item was finished: it waits at no step any more
                Assert.Empty(Services.ItemProcesso.EtapaItem.List(item.Id, -1, True))
            Finally
                ' Restores the settings that OutsideARequest changed, even when an assertion
                ' fails.
                RestoreSettings()
            End Try
        End Sub

        ''' <summary>
        ''' A sub-process in a scope of its own, its start "Revisar" leading to the step "Revisão", and its call
        ''' "Chamar revisão", as the designer's sub-process panels save them; returns the call's activity id.
        ''' </summary>
        Private Shared Function SubProcess(proc As WFO.Processo) As Integer
            ' The sub-process's nodes share a random scope name, which sets them apart from the
            ' main flow.
            Dim scope As String = "rev" & Guid.NewGuid().ToString("N").Substring(0, 6)
            Dim start As Node = AddNode(proc.Id, "E673CA71-CA02-48F4-9FAF-701B880E39E2", "Revisar")
            Dim review As Node = AddNode(proc.Id, Constantes.ClassIds.Etapa, "Revisão")
            For Each n In {start, review}
                ' The scope is set after the nodes are created and is saved with Update.
                n.Scope = scope
                Services.Processo.Configuration.Node.Update(n)
            Next
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = start.Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = review.Ports.First(Function(p) p.IsInputPort).Id})
            ' The start activity that was created for the Revisar node is found by name; its
            ' sub-process record carries the parameters "IDTEXT;".
            Dim startId As Integer = Services.Processo.Configuration.Atividade.List(proc.Id).Single(Function(a) a.Nome = "Revisar").Id
            Services.Processo.Configuration.SubProcess.Create(New WFO.SubProcess With {.AtividadeId = startId, .ProcessoId = proc.Id, .Titulo = "Revisar", .Parameters = "IDTEXT;"})
            AddNode(proc.Id, "1D6755CE-6FDB-423F-9DB4-897662DA1BD5", "Chamar revisão")
            Dim callId As Integer = Services.Processo.Configuration.Atividade.List(proc.Id).Single(Function(a) a.Nome = "Chamar revisão").Id
            ' The call's sub-process record points at the start activity through CallAtividade.
            Services.Processo.Configuration.SubProcess.Create(New WFO.SubProcess With {.AtividadeId = callId, .ProcessoId = proc.Id, .Titulo = "Revisar", .CallAtividade = startId})
            Return callId
        End Function

        <Fact>
        Public Sub DeadlineThatRunsASubProcessStartsIt()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                Dim proc As WFO.Processo = DesignProcess()
                Dim callId As Integer = SubProcess(proc)
                ' The deadline's parameter is the call activity's id, so its falling due runs the
                ' call.
                Deadline(StepOf(proc, "Pedido"), Constantes.TipoPrazo.HorasCorridas, "1", Constantes.TipoAcao.DecoratorPrazo, callId.ToString())
                OutsideARequest()
                Dim item As WFO.ItemProcesso = StartItem(userId, proc)

                RunDueActions(item)

                ' the sub-process runs on a thread of its own: its step gets an item of the sub-process
                Dim review As EtapaProcesso = StepOf(proc, "Revisão")
                Dim started As IEnumerable(Of WFO.EtapaItem) = Nothing
                ' Polls up to 60 times, 500 ms apart, about 30 seconds in all, for an entry of the
                ' item at Revisão.
                For wait As Integer = 1 To 60
                    started = Services.ItemProcesso.EtapaItem.List(item.Id, review.Id, True)
                    If started.Any() Then Exit For
                    Threading.Thread.Sleep(500)
                Next
                ' Single fails on zero entries or on several; the one entry must carry a
                ' sub-process id.
                Assert.True(Assert.Single(started).SubProcessId > 0)
            Finally
                RestoreSettings()
            End Try
        End Sub

        <Fact>
        Public Sub InboxListsAndCountsTheItemForTheStepsRole()
            Dim worker As String = NewLogin("wfbox")
            ' The worker is created with a fixed password, and its provider key gives its id; the
            ' role gets a unique name.
            Dim workerId As Integer = CInt(CreateUser(worker, "Secret#123").ProviderUserKey)
            Dim role = NewRole(NewLogin("Compras"))
            NewRequest()
            Roles.AddUserToRole(worker, role.Name)
            Dim ownerId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            ' Access to Pedido is set to the role's id followed by ";".
            request.Acesso = role.Id & ";"
            Services.Processo.Configuration.Etapa.Update(request)

            Dim item As WFO.ItemProcesso = StartItem(ownerId, proc)

#Disable Warning BC40000
            Dim inbox = Services.Listagens.CaixadeEntrada.List(workerId, proc.Id)
            ' The inbox entry's ItemWorkflowId is the item's Item.Id, not the ItemProcesso's own
            ' Id.
            Assert.Contains(inbox, Function(i) i.ItemWorkflowId = item.Item.Id AndAlso i.NomeEtapa = "Pedido")
            Assert.Equal(1, Services.Listagens.CaixadeEntrada.Count(workerId, proc.Id))
            ' the owner holds no role of the step
            Assert.Equal(0, Services.Listagens.CaixadeEntrada.Count(ownerId, proc.Id))
#Enable Warning BC40000
        End Sub

        <Fact>
        Public Sub ADeletedProcessIsLeftOutOfItsAreasList()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            ' a process that has items is only flagged as deleted
            StartItem(userId, proc)
            ' Deletes the process after it has an item.
            Services.Processo.Delete(proc.Id)

            ' The area's list, taken with False as its second argument, must leave out the deleted
            ' process.
            Assert.DoesNotContain(Services.Processo.List(proc.AreaId, False).Cast(Of WFO.Processo)(), Function(p) p.Id = proc.Id)
        End Sub

        <Fact>
        Public Sub APriorityValueThatNoPriorityHasIsUnknownOnEveryLookup()
            SignInNewUser("wfj")
            ' A value from 500000 to 999998 that no priority is expected to hold.
            Dim value As Integer = New Random().Next(500000, 999999)
            ' as the item's details and the item information step look it up, the latter keeping the item's priority for an unknown value
            Assert.Null(Services.Configuration.Prioridade.GetInfobyValue(value, 1))
            Assert.Null(Services.Configuration.Prioridade.GetInfobyValue(value, 1))
        End Sub

        <Fact>
        Public Sub ProcessWithASubProcessStepAndAnEmailDeadlineRunsAndIsExportedToAWexPackage()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            SubProcess(proc)
            Dim mail = Deadline(StepOf(proc, "Pedido"), Constantes.TipoPrazo.HorasCorridas, "2", Constantes.TipoAcao.Email)
            ' The e-mail settings are bound to the deadline through PrazoId.
            Services.Tools.CreateEmailInfo(New WFO.Email With {.PrazoId = mail.Id, .Titulo = "Pedido pendente", .Destinatarios = "ana@example.test", .Texto = "Ver o pedido"})
            Dim item As WFO.ItemProcesso = StartItem(userId, proc)
            ' the item waits at its step, its e-mail scheduled with its text
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Pedido").Id, True))
            ' The scheduled action's Parametro carries the e-mail's data, its title included.
            Assert.Contains("Pedido pendente", Services.ItemProcesso.AcaoItem.GetInfo(item.Id, mail.Id).Parametro)

            ' Writes a restore point of the process as a .wex package and returns the package's
            ' path.
            Dim package As String = Services.Processo.Import.CreateRestorePoint(proc.Id, "IMPORT")
            Assert.EndsWith(".wex", package)
            ' PreparaImportacao reads the package's process name and its related items; the
            ' related items become the import's RelatedMapping.
            Dim prepared = Services.Processo.Import.PreparaImportacao(package)
            Assert.Equal(proc.Nome, prepared.Name)

            ' Parameters are loaded for the same area; the file name, mapping and the new name
            ' with " B" are set before ImportaProcesso runs.
            Dim parameters = Services.Processo.Import.CarregaParametros(package, proc.AreaId, 0)
            Assert.False(parameters.HasExecutionError)
            parameters.FileName = package
            parameters.RelatedMapping = prepared.RelatedItems
            parameters.ProcessName = proc.Nome & " B"
            Dim result = Services.Processo.Import.ImportaProcesso(parameters)

            ' Any result except Errors passes; the failure message joins all import messages.
            Assert.True(result.Result <> ImportResult.ResultType.Errors, String.Join(vbLf, result.Messages.Select(Function(m) m.Message)))
            ' The import creates a new process and leaves the source in place.
            Assert.NotEqual(proc.Id, result.ProcessId)
            Assert.Equal(proc.Nome & " B", Services.Processo.GetInfo(result.ProcessId).Nome)
            Dim steps = Services.Processo.Configuration.Etapa.List(result.ProcessId)
            Assert.Contains(steps, Function(s) s.Nome = "Aprovação")
            Assert.Contains(steps, Function(s) s.Nome = "Revisão")
            ' The imported Pedido has exactly one deadline, and that deadline's e-mail settings
            ' keep the title.
            Dim importedMail = Services.Processo.Configuration.Prazo.List(steps.Single(Function(s) s.Nome = "Pedido").Id).Single()
            Assert.Equal("Pedido pendente", Services.Tools.GetEmailInfo(importedMail.Id).Titulo)
            Assert.Contains(Services.Processo.Configuration.Atividade.List(result.ProcessId), Function(a) a.Nome = "Chamar revisão")
        End Sub

        <Fact>
        Public Sub AnImportedActivityGetsOutputsOfItsOwn()
            SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            ' A node of the module with the given GUID, titled Consulta, whose activity receives
            ' an output below.
            AddNode(proc.Id, "A89369F6-55F7-4854-B216-79F394BAB6EE", "Consulta")
            Dim source As WFO.Atividade = Services.Processo.Configuration.Atividade.List(proc.Id).Single(Function(a) a.Nome = "Consulta")
            Dim sourceId As Integer = source.Id
            ' One output, Encontrado with value ok, so the source has output ids to compare.
            Services.Processo.Configuration.Atividade.CreateSaida(New AtividadeSaida With {.Atividade = source, .Titulo = "Encontrado", .Valor = "ok"})
            Dim sourceOutputs = Services.Processo.Configuration.Atividade.ListSaidas(sourceId).Select(Function(s) s.Id).ToArray()
            Assert.NotEmpty(sourceOutputs)

            Dim package As String = Services.Processo.Import.CreateRestorePoint(proc.Id, "IMPORT")
            Dim parameters = Services.Processo.Import.CarregaParametros(package, proc.AreaId, 0)
            parameters.FileName = package
            parameters.RelatedMapping = Services.Processo.Import.PreparaImportacao(package).RelatedItems
            parameters.ProcessName = proc.Nome & " B"
            Dim result = Services.Processo.Import.ImportaProcesso(parameters)

            ' the source activity keeps its outputs, the imported one has new ones
            Assert.Equal(sourceOutputs, Services.Processo.Configuration.Atividade.ListSaidas(sourceId).Select(Function(s) s.Id).ToArray())
            Dim importedId As Integer = Services.Processo.Configuration.Atividade.List(result.ProcessId).Single(Function(a) a.Nome = "Consulta").Id
            Dim importedOutputs = Services.Processo.Configuration.Atividade.ListSaidas(importedId).Select(Function(s) s.Id).ToArray()
            Assert.Equal(sourceOutputs.Length, importedOutputs.Length)
            ' No output id is shared between the source and the imported activity.
            Assert.Empty(importedOutputs.Intersect(sourceOutputs))
        End Sub

        <Fact>
        Public Sub AnActivityElementWithoutSettingsIsReadFieldByField()
            ' an element the serializer does not take is read element by element, here one with no Configuracao
            Dim doc As New Xml.XmlDocument()
            ' An activity element with only Nome and ModuloGUID.
            doc.LoadXml("<Activity><Nome>Chamar revisão</Nome><ModuloGUID>1D6755CE-6FDB-423F-9DB4-897662DA1BD5</ModuloGUID></Activity>")
            ' ToActivity is private and static, so it is found and invoked by reflection with the
            ' element as its only argument.
            Dim toActivity = GetType(DrataVia.WFWorkflow.Domain.Import).GetMethod("ToActivity", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

            Dim activity = CType(toActivity.Invoke(Nothing, {doc.DocumentElement}), WFO.Atividade)

            Assert.Equal("Chamar revisão", activity.Nome)
            Assert.Equal("1D6755CE-6FDB-423F-9DB4-897662DA1BD5", activity.ModuloGUID)
        End Sub

        <Fact>
        Public Sub AnActivityReadFieldByFieldKeepsItsIdWhenTheModuleIdComesFirst()
            Dim doc As New Xml.XmlDocument()
            ' Elements in the order Nome, ModuloId, PartId, Id; the Id that is read last must
            ' survive the earlier ModuloId.
            doc.LoadXml("<Activity><Nome>Chamar revisão</Nome><ModuloId>7</ModuloId><PartId>8</PartId><Id>12</Id></Activity>")
            Dim toActivity = GetType(DrataVia.WFWorkflow.Domain.Import).GetMethod("ToActivity", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

            Dim activity = CType(toActivity.Invoke(Nothing, {doc.DocumentElement}), WFO.Atividade)

            Assert.Equal(12, activity.Id)
            Assert.Equal(7, activity.ModuloId)
            Assert.Equal(8, activity.PartId)
        End Sub

        <Fact>
        Public Sub RestApiActivityIsExportedAndImportedWithItsRequest()
            SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            AddNode(proc.Id, "A89369F6-55F7-4854-B216-79F394BAB6EE", "Consulta")
            AddNode(proc.Id, "A89369F6-55F7-4854-B216-79F394BAB6EE", "Consulta importada")
            ' Two activities of the same module: the first is configured, the second receives its
            ' configuration.
            Dim activities = Services.Processo.Configuration.Atividade.List(proc.Id)
            Dim config As New DrataVia.WFWorkflow.Modules.Objects.ServiceModules.RESTServiceConfig With {
                .ActivityId = activities.Single(Function(a) a.Nome = "Consulta").Id, .AttachmentAlias = "consulta"}
            ' A GET request to a local endpoint, stored for the first activity by
            ' UpdateRESTConfig.
            config.RESTCfg.Method = "GET"
            config.RESTCfg.Endpoint = "http://localhost/situacao"
            DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.UpdateRESTConfig(config)
            Dim importedId As Integer = activities.Single(Function(a) a.Nome = "Consulta importada").Id

            ' the export writes the module's configuration into the package (Export's RecuperaConfig), the import hands it
            ' to the new activity (Import's GravaConfig)
            Dim restModule As New DrataVia.WFWorkflow.Modules.UI.RestApi()
            ' RecuperaConfig gives the source activity's stored configuration, and GravaConfig
            ' stores it for the second activity, with an empty first argument and False last.
            restModule.GravaConfig("", proc.Id, importedId, restModule.RecuperaConfig(config.ActivityId), False)

            Dim saved = DrataVia.WFWorkflow.Modules.Domain.ServiceModules.Tools.GetRESTConfig(importedId)
            Assert.Equal("GET", saved.RESTCfg.Method)
            Assert.Equal("http://localhost/situacao", saved.RESTCfg.Endpoint)
        End Sub

        <Fact>
        Public Sub MarkerOnAStepIsListedWithItsValueOnTheItem()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Dim node As Node = Services.Processo.Configuration.Node.List(proc.Id).Single(Function(n) n.Title = "Pedido")
            ' A marker named Fase with the value "Em pedido" on Pedido's node, tied to the step
            ' component.
            Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = node.Id, .Nome = "Fase", .Valor = "Em pedido", .ProcessId = proc.Id,
                                                                      .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = request.Id})
            Dim item As WFO.ItemProcesso = StartItem(userId, proc)

            ' One field, MKR:FASEVALUE, as the main marker FASE; the content id is random, and
            ' finished items are included.
            Dim config As New MarkerList.Configuracao With {.ContentId = New Random().Next(100000, 900000), .Processos = New List(Of Integer) From {proc.Id},
                .Filtros = New List(Of MarkerList.FiltroListagem), .SortField = "", .IncludeFinished = True,
                .Campos = New List(Of MarkerList.CampoListagem) From {New MarkerList.CampoListagem With {.Identificador = "MKR:FASEVALUE", .MarcadorPrincipal = True, .MarkerName = "FASE", .Ordem = 1}}}
            ' No extra filters; the last two arguments are passed as 0.
            Dim listed = Services.Listagens.Markers.List(config, New List(Of MarkerList.FiltroListagem), 0, 0)

            ' The item's row is found by Item.Id; the marker name comes back in the upper case the
            ' config uses.
            Dim row = listed.Single(Function(m) m.ItemWorkflowId = item.Item.Id)
            Assert.Equal("FASE", row.MarkerName)
            Assert.Equal("Em pedido", row.MarkerValue)
            Assert.Equal(proc.Nome, row.ProcessName)
        End Sub

        <Fact>
        Public Sub MarkerListFiltersOnAStepAndShowsFinishedItems()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                ' Batch closing mode, which FinishedItem relies on to move the closed item to the
                ' finished items.
                Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
                Dim proc As WFO.Processo = DesignProcess()
                Dim request As EtapaProcesso = StepOf(proc, "Pedido")
                Dim node As Node = Services.Processo.Configuration.Node.List(proc.Id).Single(Function(n) n.Title = "Pedido")
                Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = node.Id, .Nome = "Fase", .Valor = "Em pedido", .ProcessId = proc.Id,
                                                                          .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = request.Id})
                Dim finished As WFO.ItemProcesso = FinishedItem(userId, proc)
                Dim open As WFO.ItemProcesso = StartItem(userId, proc)
                ' the marker and a data column of the items' form data
                Dim config As New MarkerList.Configuracao With {.ContentId = New Random().Next(100000, 900000), .Processos = New List(Of Integer) From {proc.Id},
                    .Filtros = New List(Of MarkerList.FiltroListagem), .SortField = "", .IncludeFinished = True,
                    .Campos = New List(Of MarkerList.CampoListagem) From {
                        New MarkerList.CampoListagem With {.Identificador = "MKR:FASEVALUE", .MarcadorPrincipal = True, .MarkerName = "FASE", .Ordem = 1},
                        New MarkerList.CampoListagem With {.Identificador = "DATA:%%[pedido]VALOR%%", .Ordem = 2}}}

                Dim listed = Services.Listagens.Markers.List(config, New List(Of MarkerList.FiltroListagem), 0, 0)
                Assert.Contains(listed, Function(m) m.ItemWorkflowId = finished.Item.Id)
                Assert.Contains(listed, Function(m) m.ItemWorkflowId = open.Item.Id)

                ' The ITEM:ETAPA filter, EQUAL to Pedido's id, leaves only the open item.
                Dim atStep = Services.Listagens.Markers.List(config, New List(Of MarkerList.FiltroListagem) From {
                    New MarkerList.FiltroListagem With {.Identificador = "ITEM:ETAPA", .Operacao = "EQUAL", .Operador1 = request.Id.ToString()}}, 0, 0)
                Assert.Equal(open.Item.Id, atStep.Single().ItemWorkflowId)
            Finally
                RestoreSettings()
            End Try
        End Sub

        <Fact>
        Public Sub MarkerListWhoseLoadFailsStopsReportingItIsLoading()
            SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim config As New MarkerList.Configuracao With {.ContentId = New Random().Next(100000, 900000), .Processos = New List(Of Integer) From {proc.Id},
                .Filtros = New List(Of MarkerList.FiltroListagem), .SortField = "", .IncludeFinished = True,
                .Campos = New List(Of MarkerList.CampoListagem) From {
                    New MarkerList.CampoListagem With {.Identificador = "MKR:FASEVALUE", .MarcadorPrincipal = True, .MarkerName = "FASE", .Ordem = 1},
                    New MarkerList.CampoListagem With {.Identificador = "DATA:%%[pedido]VALOR%%", .Ordem = 2}}}
            ' a filter on the data column with a number past a whole number's range, which fails the list's load in the background
            Dim listed = Services.Listagens.Markers.List(config, New List(Of MarkerList.FiltroListagem) From {
                New MarkerList.FiltroListagem With {.Identificador = "DATA:%%[pedido]VALOR%%", .Operacao = "GT", .Operador1 = "99999999999"}}, 0, 0)

            ' A WaitingResults value means the list still reports that it is loading; after the
            ' failed load it must not be one.
            Assert.False(TypeOf listed Is DrataVia.WFWorkflow.Domain.Markers.WaitingResults(Of Listagem.MarkerItem), "the list still reports it is loading")
        End Sub

        <Fact>
        Public Sub FinishedListOfAUniqueMarkerCountsOnlyItsLastValue()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
                Dim proc As WFO.Processo = DesignProcess()
                ' An archiving period of 1 day, saved on the process.
                proc.Arquivamento = 1
                Services.Processo.Update(proc)
                For Each stepName As String In {"Pedido", "Aprovação"}
                    Dim node As Node = Services.Processo.Configuration.Node.List(proc.Id).Single(Function(n) n.Title = stepName)
                    Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = node.Id, .Nome = "Fase", .Valor = "Em " & stepName, .ProcessId = proc.Id,
                                                                              .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = StepOf(proc, stepName).Id})
                Next
                ' the item takes the marker at both steps, then is finished
                Dim item As WFO.ItemProcesso = StartItem(userId, proc)
                ' Moving the item to Aprovação gives it the marker's second value, so it holds "Em
                ' Pedido" and then "Em Aprovação".
                Services.ItemProcesso.MoveItemParaEtapa(item, StepOf(proc, "Aprovação").Id, 0, userId)
                Call New DrataVia.WFWorkflow.UI.LorvavexControls().FinalizaItem(item.Item.Id, userId)
                ' Runs the batch task up to 20 times, stopping once the item is listed as
                ' finished.
                For run As Integer = 1 To 20
                    Call New Services.MoveFinishedItems().Execute()
                    If Services.ItemWorkflow.ListFinished(proc.Id, Now.AddDays(1)).Any() Then Exit For
                Next
                Dim config As New MarkerList.Configuracao With {.ContentId = New Random().Next(100000, 900000), .Processos = New List(Of Integer) From {proc.Id},
                    .Filtros = New List(Of MarkerList.FiltroListagem), .SortField = "", .IncludeFinished = True,
                    .Campos = New List(Of MarkerList.CampoListagem) From {New MarkerList.CampoListagem With {.Identificador = "MKR:FASEVALUE", .MarcadorPrincipal = True, .Unico = True, .MarkerName = "FASE", .Ordem = 1}}}
                Dim finishedOnly As New List(Of MarkerList.FiltroListagem) From {
                    New MarkerList.FiltroListagem With {.Identificador = "ITEM:FINALIZADO", .Operacao = "EQUAL", .Operador1 = "True"}}

                ' Exactly one is counted for the single finished item, although it took two marker
                ' values.
                Assert.Equal(1, Services.Listagens.Markers.Count(config, finishedOnly))
            Finally
                RestoreSettings()
            End Try
        End Sub

        <Fact>
        Public Sub StepDeadlineSkipsTheWeekendAndTheLocationsHoliday()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim item As WFO.ItemProcesso = StartItem(userId, proc)
            Dim request As EtapaProcesso = StepOf(proc, "Pedido")
            Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, request.Id, True))
            ' Pedido's working time is 08:00 to 18:00 on weekdays.
            Services.Configuration.WorkDays.Create(New WFO.Workdays With {.ProcessoId = proc.Id, .EtapaId = request.Id, .SegSexIni = "08:00", .SegSexFim = "18:00"})
            Dim location As Integer = DrataVia.AccessManagement.LocationManager.AddLocation(New DrataVia.Objects.Location With {.Name = "Filial " & Guid.NewGuid().ToString("N").Substring(0, 6)})
            ' The holiday on 3 March 2031 holds only at the new location.
            Services.Configuration.WorkDays.CreateHoliday(New WFO.Feriado With {.Dia = 3, .Mes = 3, .Ano = 2031, .LocalId = location.ToString(), .Nome = "Carnaval"})
            ' 28 February 2031 is a Friday, so 3 March is the following Monday.
            Dim friday As New Date(2031, 2, 28, 17, 0, 0)

            ' three working hours from Friday 17:00: one on Friday, Monday is the holiday, two on Tuesday
            Dim deadline As New DrataVia.WFWorkflow.Domain.CalcPrazo(proc.Id, request.Id, location, friday)
            ' Trace: 17:00 to 18:00 on Friday is one hour; Saturday, Sunday and the Monday holiday
            ' are skipped; Tuesday 08:00 plus two hours gives 10:00.
            deadline.AddTimespan(TimeSpan.FromHours(3), DrataVia.WFWorkflow.Domain.CalcPrazo.SpanType.Hours)
            Assert.Equal(New Date(2031, 3, 4, 10, 0, 0), deadline.BaseDate)
            ' Measuring from the same Friday to the deadline must give back the same three working
            ' hours.
            Dim elapsed = New DrataVia.WFWorkflow.Domain.CalcPrazo(proc.Id, request.Id, location, friday).ElapsedTime(deadline.BaseDate)
            Assert.Equal(TimeSpan.FromHours(3), elapsed.Time)
            Assert.Equal(1, elapsed.Days)
            ' at another location Monday is a working day
            Dim elsewhere As New DrataVia.WFWorkflow.Domain.CalcPrazo(proc.Id, request.Id, location + 100000, friday)
            elsewhere.AddTimespan(TimeSpan.FromHours(3), DrataVia.WFWorkflow.Domain.CalcPrazo.SpanType.Hours)
            Assert.Equal(New Date(2031, 3, 3, 10, 0, 0), elsewhere.BaseDate)
        End Sub

        ''' <summary>An item of a new process (kept 1 day before archiving), finished; returns it.</summary>
        Private Shared Function FinishedItem(userId As Integer, proc As WFO.Processo) As WFO.ItemProcesso
            ' The archiving period is saved before the item starts.
            proc.Arquivamento = 1
            Services.Processo.Update(proc)
            Dim item As WFO.ItemProcesso = StartItem(userId, proc)
            ' FinalizaItem closes the item; in the batch mode its callers set, the item then waits
            ' for MoveFinishedItems.
            Call New DrataVia.WFWorkflow.UI.LorvavexControls().FinalizaItem(item.Item.Id, userId)
            ' closed items wait for the batch task, which moves a batch of them to the finished items on each run
            For run As Integer = 1 To 20
                Call New Services.MoveFinishedItems().Execute()
                ' ListFinished with tomorrow's date lists the items finished before then; the loop
                ' stops as soon as one is listed.
                If Services.ItemWorkflow.ListFinished(proc.Id, Now.AddDays(1)).Any() Then Exit For
            Next
            Return item
        End Function

        <Fact>
        Public Sub FinishedItemIsRestartedAtAStep()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
                Dim proc As WFO.Processo = DesignProcess()
                Dim item As WFO.ItemProcesso = FinishedItem(userId, proc)
                Assert.Contains(Services.ItemWorkflow.ListFinished(proc.Id, Now.AddDays(1)), Function(i) i.Id = item.Item.Id)

                ' as the control panel's restart does: the finished item back, then moved to the chosen step
                Services.ItemProcesso.ReativaItemProcesso(item.Id)
                Dim restarted = Services.ItemProcesso.GetInfo(item.Id)
                ' GetInfo's result is cast to ItemProcesso for MoveItemParaEtapa.
                Services.ItemProcesso.MoveItemParaEtapa(CType(restarted, WFO.ItemProcesso), StepOf(proc, "Aprovação").Id, 0, userId)

                ' The item is no longer finished and waits at Aprovação.
                Assert.False(Services.ItemProcesso.GetInfo(item.Id).Finalizado)
                Assert.Single(Services.ItemProcesso.EtapaItem.List(item.Id, StepOf(proc, "Aprovação").Id, True))
            Finally
                RestoreSettings()
            End Try
        End Sub

        <Fact>
        Public Sub AStepWhoseHistoryHasNoExecutorHasNoExecutor()
            Dim userId As Integer = SignInNewUser("wfj")
            Dim proc As WFO.Processo = DesignProcess()
            Dim item As WFO.ItemProcesso = StartItem(userId, proc)
            Dim approval As EtapaProcesso = StepOf(proc, "Aprovação")
            ' an entry of the step recorded without an executor, as the engine's own entries are
            DrataVia.WFWorkflow.Domain.HistoricoItem.Create(New WFO.EtapaItem With {.EtapaId = approval.Id, .ItemProcessoId = item.Id}, item, "Etapa iniciada", Constantes.HistoryLogLevel.Important)
            ' GetExecutor is private and static; it is invoked with the item id and the step id,
            ' and 0 means no executor.
            Dim getExecutor = GetType(DrataVia.WFWorkflow.Domain.Engine.Execucao).GetMethod("GetExecutor", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

            Assert.Equal(0, CInt(getExecutor.Invoke(Nothing, {item.Item.Id, approval.Id})))
        End Sub

        <Fact>
        Public Sub BackgroundReassignToAnAccessListWithoutUsersEndsInError()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                ' A wait of 1 for batch reassignment.
                Setting("Lorvavex.Observers.BatchReassignWait", "1")
                Dim proc As WFO.Processo = DesignProcess()
                StartItem(userId, proc)

                ' Reassigns the observers of the process to the access list "987654321" for any
                ' date; the result's status starts Pending and is polled.
                Dim result = Services.Configuration.Readers.ReassignObservers(proc.Id, "987654321", False, Date.MinValue, Date.MaxValue)
                ' Up to 20 polls, 500 ms apart, that read the result again by its execution
                ' identifier.
                For i As Integer = 1 To 20
                    If result.ExecutionStatus <> ItemReassignResult.ExecStatus.Pending Then Exit For
                    Threading.Thread.Sleep(500)
                    result = Services.Configuration.Readers.GetReassignResult(result.ExecIdentifier)
                Next

                Assert.Equal(ItemReassignResult.ExecStatus.Error, result.ExecutionStatus)
            Finally
                RestoreSettings()
            End Try
        End Sub

        <Fact>
        Public Sub ArchiveTaskArchivesAnItemFinishedBeforeTheProcessesPeriod()
            Try
                Dim userId As Integer = SignInNewUser("wfj")
                ' A unique archive folder under the temporary path; the setting gets a trailing
                ' "/".
                Dim archive As String = IO.Path.Combine(IO.Path.GetTempPath(), "wfarchive-" & Guid.NewGuid().ToString("N"))
                Setting("Lorvavex.Archive.Path", archive & "/")
                Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
                Dim proc As WFO.Processo = DesignProcess()
                Dim item As WFO.ItemProcesso = FinishedItem(userId, proc)
                ' finished two days ago
                Dim finished = Services.ItemWorkflow.ListFinished(proc.Id, Now.AddDays(1)).Single(Function(i) i.Id = item.Item.Id)
                ' DataFim is moved two days back, past the one-day archiving period, and saved
                ' directly.
                finished.DataFim = Now.AddDays(-2)
                DrataVia.DataMapper.DBContext.UpdateItem(finished)

                ' Runs the archive task once.
                Call New Services.ExecArchive().Execute()

                Assert.Empty(Services.ItemWorkflow.ListFinished(proc.Id, Now.AddDays(1)))
                Dim archived = DrataVia.DataMapper.DBContext.GetItem(Of WFO.ItemArquivado)(item.Item.Id)
                Assert.Equal(item.Item.Nome, archived.Nome)
                ' The archive must hold a WFWORKFLOWITEM_*.wfp file somewhere under its folder.
                Assert.True(IO.Directory.GetFiles(archive, "WFWORKFLOWITEM_*.wfp", IO.SearchOption.AllDirectories).Any())
            Finally
                RestoreSettings()
            End Try
        End Sub

        ''' <summary>Records what the tasks write to the log, as category lines.</summary>
        Private Class LogRecorder
            Inherits Diagnostics.TraceListener
            ''' <summary>
            ''' Lines are added from the tasks' threads under SyncLock, and the test reads them
            ''' under the same lock.
            ''' </summary>
            Public ReadOnly Lines As New List(Of String)
            ''' <summary>
            ''' Writes without a category are ignored; only the overload with a category records a
            ''' line.
            ''' </summary>
            Public Overrides Sub Write(message As String)
            End Sub
            Public Overrides Sub WriteLine(message As String)
            End Sub
            Public Overrides Sub WriteLine(message As String, category As String)
                SyncLock Lines
                    Lines.Add(category & ": " & message)
                End SyncLock
            End Sub
        End Class

        <Fact>
        Public Sub PeriodicHostRunsEachTaskOnItsTimersTick()
            Dim userId As Integer = SignInNewUser("wfj")
            ' Batch mode is set before the item is closed, so the item waits for the batch task.
            Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
            ' an item closed and waiting for the batch task
            Dim item As WFO.ItemProcesso = StartItem(userId, DesignProcess())
            Call New DrataVia.WFWorkflow.UI.LorvavexControls().FinalizaItem(item.Item.Id, userId)
            ' the host's timer runs outside any request
            HttpContext.Current = Nothing
            Setting("Lorvavex.Workflow.CloseItemInBatchMode", "True")
            ' Turns e-mail approval on, so its task logs its start.
            Setting("Lorvavex.EmailApproval", "True")
            Dim recorder As New LogRecorder()
            ' The recorder is a process-wide trace listener; it is removed in the Finally block.
            Diagnostics.Trace.Listeners.Add(recorder)
            ' what each task does or logs first: item execution and re-execution ask for their scheduled actions, the
            ' markers update reads its last run, e-mail approval logs its start, MixPanel saves its figures, the batch
            ' closes the waiting items (this one among them, after any that earlier work left waiting)
            Dim turns = {"wpr_ListProcessesWithPendingScheduledActions", "wpr_GetNextScheduledAction", "MarkerExec", "Email Approval - Email Approval",
                         "LORVAVEX.MIXPANEL", "Item Close ["}
            ' Starts as every turn, so if Start throws, the final check reports all of them
            ' missing.
            Dim missing As String() = turns
            Try
                ' the host's timer ticks a minute after it starts
                Services.LorvavexPeriodicTaskBase.Start()
                ' Up to 120 one-second checks, enough for the first tick a minute after the start.
                For i As Integer = 1 To 120
                    Threading.Thread.Sleep(1000)
                    SyncLock recorder.Lines
                        ' A turn counts as seen once any recorded line contains its text.
                        missing = turns.Where(Function(t) Not recorder.Lines.Any(Function(l) l.Contains(t))).ToArray()
                    End SyncLock
                    If missing.Length = 0 Then Exit For
                Next
            Finally
                ' The timers are stopped and the listener is removed even when the wait ran out.
                Services.LorvavexPeriodicTaskBase.StopAll()
                Diagnostics.Trace.Listeners.Remove(recorder)
                RestoreSettings()
            End Try

            ' Asserted after cleanup, so a failure leaves no timers running.
            Assert.Empty(missing)
            ' ExecArchive and ExpireUsers (02:00-03:00) and KeepAlive are off unless their settings turn them on
            SyncLock recorder.Lines
                ' Checked by the category prefix that each of those tasks logs with.
                Assert.DoesNotContain(recorder.Lines, Function(l) l.StartsWith("Items Archiving") OrElse l.StartsWith("Inactive User Disable"))
            End SyncLock
        End Sub

    End Class

End Namespace
