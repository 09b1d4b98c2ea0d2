Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports Newtonsoft.Json.Linq
Imports Enc = DrataVia.Library.Encryption
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit

Namespace Workflow

    ''' <summary>
    ''' The editors of a process's start, steps and decisions (Components/Inicio.aspx, Etapa.aspx, Decisao.aspx), opened
    ''' at the page the designer's node list names for each node (api/lorvavex/procs/{id}/nodes, from the modules' rows
    ''' of the setup), and the choices a step's decisions give in the item's window.
    ''' </summary>
    Public Class NodeEditorsTests
        Inherits UsersTest

        Private Const Texto As String = "368BE043-E052-4e8e-A6A8-1B242960EEC8"

        ''' <summary>A new process saved by the designer's service; its code.</summary>
        Private Shared Function NewProcess(designer As Browser) As String
            Return JObject.Parse(designer.Service("LorvavexServices/Process", JObject.FromObject(New With {
                .Name = NewLogin("Expense claim "), .AreaId = Enc.EncNumber(1), .IsActive = False}).ToString())).Value(Of String)("Id")
        End Function

        ''' <summary>The node's editor, opened as the designer opens it on a double click: the page its node list names.</summary>
        Private Shared Function OpenEditor(login As String, designer As Browser, code As String, node As JObject) As Browser
            Dim listed = JArray.Parse(designer.Service("api/lorvavex/procs/" & code & "/nodes")).Children(Of JObject)().
                Single(Function(n) n.Value(Of String)("identifier") = node.Value(Of String)("Identifier"))
            Assert.True(listed("configuration").HasValues, node.Value(Of String)("Title") & " has no editor")
            Dim page As New Uri(listed("configuration").Value(Of String)("url"))
            Return New Browser(login).Open(page.AbsolutePath.TrimStart("/"c), page.Query.TrimStart("?"c))
        End Function

        Private Shared Function IsConfigured(designer As Browser, code As String, title As String) As Boolean
            Return JObject.Parse(designer.Service("LorvavexServices/Process/" & code))("Items").Children().
                Single(Function(n) n.Value(Of String)("Title") = title).Value(Of Boolean)("IsConfigured")
        End Function

        <Fact>
        Public Sub TheDesignerOpensTheEditorsOfAStartAStepAndADecisionAndTheSavedOnesAreConfigured()
            Using Licence.Grant(Features.Workflow, Features.Administration)
                Dim adminLogin As String = Nothing
                Dim designer = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim code As String = NewProcess(designer)
                Dim start = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Inicio, "Start")
                Dim review = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Review")
                Dim approve = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Decisao, "Approve")
                ItemWindowTests.Link(designer, code, start, review)
                ItemWindowTests.Link(designer, code, review, approve)

                ' the start's editor shows its access, the registered users (a new start's)
                Assert.Contains("Registered users", OpenEditor(adminLogin, designer, code, start).Text)
                ' the step's editor shows its name and its access (the administrators, as the designer made it); saved, it is configured
                Dim stepEditor = OpenEditor(adminLogin, designer, code, review)
                Assert.Equal("Review", stepEditor.Field("txtNome"))
                Assert.Contains("Administrators", stepEditor.Text)
                Assert.False(IsConfigured(designer, code, "Review"))
                stepEditor.Click("btnok")
                Assert.Contains("CloseAndRefresh(", stepEditor.Html)
                Assert.True(IsConfigured(designer, code, "Review"))
                ' the decision's editor, renamed and saved
                Dim decisionEditor = OpenEditor(adminLogin, designer, code, approve)
                Assert.Equal("Approve", decisionEditor.Field("txtdecisao"))
                decisionEditor.Set("txtdecisao", "Approved").Click("btnok")
                Assert.Contains("CloseAndRefresh(", decisionEditor.Html)
                Assert.True(IsConfigured(designer, code, "Approved"))
            End Using
        End Sub

        <Fact>
        Public Sub AStepsDecisionsAreItsChoicesInTheItemWindowAndTheItemFollowsTheOneChosen()
            Using Licence.Grant(Features.Workflow, Features.Administration)
                Dim adminLogin As String = Nothing
                Dim designer = Portal.AdminScreensTests.NewAdmin(login:=adminLogin)
                Dim code As String = NewProcess(designer)
                ' a step with two decisions: each a node of the step's, each linked on. The start leads to a message (a
                ' start that leads straight to a step shows that step's decisions to the one who starts the item)
                Dim start = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Inicio, "Start")
                Dim note = ItemWindowTests.Draw(designer, code, Texto, "Submitted")
                Dim review = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Review")
                Dim approve = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Decisao, "Approve")
                Dim reject = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Decisao, "Reject")
                Dim paid = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Paid")
                Dim returned = ItemWindowTests.Draw(designer, code, Constantes.ClassIds.Etapa, "Returned")
                ItemWindowTests.Link(designer, code, start, note)
                ItemWindowTests.Link(designer, code, note, review)
                ItemWindowTests.Link(designer, code, review, approve)
                ItemWindowTests.Link(designer, code, review, reject)
                ItemWindowTests.Link(designer, code, approve, paid)
                ItemWindowTests.Link(designer, code, reject, returned)
                OpenEditor(adminLogin, designer, code, note).Set("HTMLContent", Uri.EscapeDataString("<p>Claim submitted</p>")).Click("btnok")
                OpenEditor(adminLogin, designer, code, review).Click("btnok")
                ItemWindowTests.Activate(designer, code)

                ' another user starts an item: it stops at Review, whose access is the administrators'
                ' (the site's cache of the administrators' role learns of its new member, as a farm's servers are told)
                Portal.AdminScreensTests.SyncCache()
                Dim requesterLogin As String = NewLogin("clerk")
                CreateUser(requesterLogin, "Secret#123")
                Call New Browser(requesterLogin).Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "PROCESSOID=" & HttpUtility.UrlEncode(code)).Click("btnok")
                Dim proc = Services.Processo.GetInfo(Enc.DecNumber(code))
                Dim stepOf = Function(name As String) Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = name).Id
                DrataVia.Library.CacheManagement.ClearAllCache()
                Dim stepItem = Services.ItemProcesso.EtapaItem.List(-1, stepOf("Review"), True).Single()

                ' the administrator opens it: its two choices; Reject takes it on Reject's link
                Dim approver As New Browser(adminLogin)
                approver.Open("WFContent/Modules/WFWorkflow/ItemProcesso/LorvavexItem.aspx", "ETAPAITEMID=" & HttpUtility.UrlEncode(Enc.EncNumber(stepItem.Id)))
                Dim choices = Regex.Matches(approver.Html, "<input[^>]*name=""([^""]*btndecisao)""[^>]*value=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(2).Value, Function(m) m.Groups(1).Value)
                Assert.Equal({"Approve", "Reject"}, choices.Keys.OrderBy(Function(k) k))
                approver.Click(choices("Reject"))
                DrataVia.Library.CacheManagement.ClearAllCache()
                Assert.Single(Services.ItemProcesso.EtapaItem.List(stepItem.ItemProcessoId, stepOf("Returned"), True))
                Assert.Empty(Services.ItemProcesso.EtapaItem.List(stepItem.ItemProcessoId, stepOf("Paid"), True))
                Assert.Empty(Services.ItemProcesso.EtapaItem.List(stepItem.ItemProcessoId, stepOf("Review"), True))
            End Using
        End Sub

    End Class

End Namespace
