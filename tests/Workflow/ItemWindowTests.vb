Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports Newtonsoft.Json.Linq
Imports Enc = DrataVia.Library.Encryption
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit

Namespace Workflow

    ''' <summary>
    ''' The process designer (ProcessoDesign.aspx and the services its script calls) and the item's window
    ''' (LorvavexItem.aspx), behind the workflow runtime's licence by the test's own call: a process drawn in the
    ''' designer, its item started, its first step's screen filled, decided, and its tabs.
    ''' </summary>
    Public Class ItemWindowTests
        Inherits UsersTest
        Implements IDisposable

        Private Const Texto As String = "368BE043-E052-4e8e-A6A8-1B242960EEC8"
        Private ReadOnly processes As New List(Of Integer)

        ''' <summary>The files the item's window kept for the test's processes (their folders under the area's data) go.</summary>
        Private Sub RemoveProcessFiles() Implements IDisposable.Dispose
            For Each id In processes
                For Each folder In IO.Directory.GetDirectories(IO.Path.Combine(SiteHost.WebFolder, "WFContent"), "*_" & id.ToString("000"), IO.SearchOption.AllDirectories)
                    IO.Directory.Delete(folder, True)
                Next
            Next
            Dispose()
        End Sub

        ''' <summary>A new process saved by the designer's service; its code.</summary>
        Private Function NewProcess(designer As Browser) As String
            Dim code As String = JObject.Parse(designer.Service("LorvavexServices/Process", JObject.FromObject(New With {
                .Name = NewLogin("Pedidos"), .AreaId = Enc.EncNumber(1), .IsActive = False}).ToString())).Value(Of String)("Id")
            processes.Add(Enc.DecNumber(code))
            Return code
        End Function

        ''' <summary>A node added as the designer's script adds it: an input but at the start, an output but at the end or where the module's exits (its OutputPortType in the designer's module list) give the outputs.</summary>
        Friend Shared Function Draw(designer As Browser, code As String, moduleGuid As String, title As String) As JObject
            Dim ports As New List(Of Object)
            Dim exits As Integer = JArray.Parse(designer.Service("LorvavexServices/Modules")).Children(Of JObject)().First(Function(m As JObject) m.Value(Of String)("Guid").Equals(moduleGuid, StringComparison.OrdinalIgnoreCase)).Value(Of Integer)("OutputPortType")
            If moduleGuid <> Constantes.ClassIds.Inicio Then ports.Add(New With {.IsInputPort = True, .Title = "in"})
            If moduleGuid <> Constantes.ClassIds.Fim AndAlso exits = 0 Then ports.Add(New With {.IsInputPort = False, .Title = "out"})
            Return JObject.Parse(designer.Service("LorvavexServices/Node/" & code, JObject.FromObject(New With {.ModuleGuid = moduleGuid, .Title = title, .X = 40, .Y = 40, .Ports = ports}).ToString()))
        End Function

        Friend Shared Function PortOf(node As JObject, input As Boolean) As Integer
            Return node("Ports").Children().First(Function(p) p.Value(Of Boolean)("IsInputPort") = input).Value(Of Integer)("Id")
        End Function

        Friend Shared Function Link(designer As Browser, code As String, origin As JObject, destination As JObject) As Integer
            Return JObject.Parse(designer.Service("LorvavexServices/Link/" & code, JObject.FromObject(New With {
                .OriginPortId = PortOf(origin, False), .DestinationPortId = PortOf(destination, True)}).ToString())).Value(Of Integer)("Id")
        End Function

        ''' <summary>The links the designer draws, as it reads them back with the process: each output port's links.</summary>
        Private Shared Function DrawnLinks(designer As Browser, code As String) As Integer()
            Return JObject.Parse(designer.Service("LorvavexServices/Process/" & code))("Items").Children().
                SelectMany(Function(n) n("Ports").Children()).SelectMany(Function(p) p("Links").Children()).Select(Function(l) l.Value(Of Integer)("Id")).ToArray()
        End Function

        ''' <summary>The process activated by the designer's save, as its activation button saves it.</summary>
        Friend Shared Sub Activate(designer As Browser, code As String, Optional allowStageAttachments As Boolean = False)
            Dim drawn = JObject.Parse(designer.Service("LorvavexServices/Process/" & code))
            For Each readOnlyPart In {"Items", "Priorities", "DateCreated", "DateChanged"}
                drawn.Remove(readOnlyPart)
            Next
            drawn("IsActive") = True
            drawn("IsActiveButtonClick") = True
            If allowStageAttachments Then drawn("AllowStageAttachments") = True
            designer.Service("LorvavexServices/Process", drawn.ToString())
        End Sub

        <Fact>
        Public Sub TheDesignerReadsALinkBackAsItIsDrawnAndRemovesIt()
            Dim designer = Portal.AdminScreensTests.NewAdmin()
            designer.Open("WFAdmin/WFWorkflow/ProcessoDesign.aspx", "AREAID=" & HttpUtility.UrlEncode(Enc.EncNumber(1)))
            ' the question a user is asked before the process's activation is changed says so
            Assert.Contains("processActivationMessage: ""Do you want to change the activation of the process?""", designer.Html)

            Dim code As String = NewProcess(designer)
            Dim start = Draw(designer, code, Constantes.ClassIds.Inicio, "Início")
            Dim request = Draw(designer, code, Constantes.ClassIds.Etapa, "Pedido")
            ' the page reads the process again after each change, before and after the link
            Assert.Empty(DrawnLinks(designer, code))
            Dim linkId As Integer = Link(designer, code, start, request)
            Assert.Equal({linkId}, DrawnLinks(designer, code))

            designer.Service("LorvavexServices/RemoveLink/" & code, JObject.FromObject(New With {.id = linkId}).ToString())
            Assert.Empty(DrawnLinks(designer, code))
        End Sub

        <Fact>
        Public Sub AnItemOfADesignedProcessIsFilledDecidedAndMovesOnAndItsTabsShowItsHistoryAndAttachments()
            Using Licence.Grant(Features.Workflow, Features.Administration)
                ' the process, drawn by an administrator: its start, a message step, the request step with its decision
                ' and the approval step
                Dim adminLogin As String = Nothing
                Dim designer = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim code As String = NewProcess(designer)
                Dim nodes = {Draw(designer, code, Constantes.ClassIds.Inicio, "Início"), Draw(designer, code, Texto, "Aviso"),
                             Draw(designer, code, Constantes.ClassIds.Etapa, "Pedido"), Draw(designer, code, Constantes.ClassIds.Decisao, "Aprovar"),
                             Draw(designer, code, Constantes.ClassIds.Etapa, "Aprovação")}
                For i As Integer = 0 To nodes.Length - 2
                    Link(designer, code, nodes(i), nodes(i + 1))
                Next
                ' the message step's text, in its settings dialog as the designer opens it
                Dim aviso = nodes(1)
                Dim dialog = New Browser(adminLogin).Open("WFAdmin/WFWorkflow/Modules/Texto.aspx", String.Format("ITEMID={0}&PARTID={1}&PROCID={2}",
                    HttpUtility.UrlEncode(Enc.EncNumber(aviso.Value(Of Integer)("ActivityId"))), HttpUtility.UrlEncode(Enc.EncNumber(aviso.Value(Of Integer)("Id"))),
                    HttpUtility.UrlEncode(Enc.EncNumber(aviso.Value(Of Integer)("ProcessId")))))
                dialog.Set("HTMLContent", Uri.EscapeDataString("<p>Pedido %%WFLParams.ItemProcesso.Item.Nome%% recebido</p>")).Click("btnok")
                Assert.Contains("CloseAndRefresh(", dialog.Html)
                ' activated, with attachments allowed in its steps (a setting of the process)
                Activate(designer, code, allowStageAttachments:=True)

                ' a user of the site starts an item (the start is open to all) and reads the message step's screen
                ' (the site's cache of the administrators' role learns of its new member, as a farm's servers are told)
                Portal.AdminScreensTests.SyncCache()
                Dim requesterLogin As String = NewLogin("req")
                CreateUser(requesterLogin, "Secret#123")
                Dim requester As New Browser(requesterLogin)
                requester.Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "PROCESSOID=" & HttpUtility.UrlEncode(code))
                Dim itemName As String = System.Text.RegularExpressions.Regex.Match(requester.Text, "Pedido (\S+) recebido").Groups(1).Value
                Assert.StartsWith("Pedidos", itemName)
                requester.Click("btnok")
                Assert.EndsWith("/site/Home/home.ashx", requester.Answer.Location)

                ' the item stands at the request step, whose access the program gives the administrators
                Dim proc = Services.Processo.GetInfo(Enc.DecNumber(code))
                Dim stepOf = Function(name As String) Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = name).Id
                Dim stepItem = Services.ItemProcesso.EtapaItem.List(-1, stepOf("Pedido"), True).Single()
                Dim approver As New Browser(adminLogin)
                approver.Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "ETAPAITEMID=" & HttpUtility.UrlEncode(Enc.EncNumber(stepItem.Id)))
                Assert.Contains(itemName, approver.Text)

                ' its history: the message step and the request step
                approver.PostBack("rptTabs$ctl02$tabLink")
                Assert.Contains("Aviso", approver.Text)
                Assert.Contains("Started step Pedido", approver.Text)
                ' its attachments: a file added on the tab is listed
                approver.PostBack("rptTabs$ctl03$tabLink").Click("lnkArquivos")
                approver.Set("txtdescricao", "Orçamento").Upload("uplArquivo", "orcamento.txt", System.Text.Encoding.UTF8.GetBytes("100,00")).Click("btnok")
                Assert.Contains("orcamento Orçamento", approver.Text)

                ' decided: the item moves on to the approval step
                approver.PostBack("rptTabs$ctl00$tabLink").Click("btndecisao")
                Assert.EndsWith("/site/Home/home.ashx", approver.Answer.Location)
                DrataVia.Library.CacheManagement.ClearAllCache()
                Assert.Single(Services.ItemProcesso.EtapaItem.List(stepItem.ItemProcessoId, stepOf("Aprovação"), True))
                Assert.Empty(Services.ItemProcesso.EtapaItem.List(stepItem.ItemProcessoId, stepOf("Pedido"), True))
            End Using
        End Sub

    End Class

End Namespace
