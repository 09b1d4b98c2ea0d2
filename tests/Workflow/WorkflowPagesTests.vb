Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow's pages that the process list and the designer open (DrataVia.WFWorkflow.UI): a process exported as its package and
    ''' imported back, its documentation, the priorities' list, the filter node's dialog; and the mobile app's start
    ''' page on its master. Processes are drawn through the designer's services, as its script does, by a user of the
    ''' site's administrators, behind the licence of the administration's feature (the test's own call).
    ''' </summary>
    Public Class WorkflowPagesTests
        Inherits UsersTest

        Private Shared Function Json(text As String) As Newtonsoft.Json.Linq.JObject
            Return Newtonsoft.Json.Linq.JObject.Parse(text)
        End Function

        ''' <summary>A new process of the area (its code, as the designer's AREAID) saved in the designer (its code), with a node of each module given, titled as given.</summary>
        Private Shared Function DrawProcess(designer As Browser, area As String, name As String, ParamArray nodes As String()) As String
            Dim code As String = Json(designer.Service("LorvavexServices/Process", Newtonsoft.Json.Linq.JObject.FromObject(New With {
                .Name = name, .AreaId = area, .IsActive = False}).ToString())).Value(Of String)("Id")
            For i As Integer = 0 To nodes.Length - 1 Step 2
                designer.Service("LorvavexServices/Node/" & code, Newtonsoft.Json.Linq.JObject.FromObject(New With {.ModuleGuid = nodes(i), .Title = nodes(i + 1), .X = 40 + 160 * i, .Y = 40,
                    .Ports = {New With {.IsInputPort = True, .Title = "in"}, New With {.IsInputPort = False, .Title = "out"}}}).ToString())
            Next
            Return code
        End Function

        <Fact>
        Public Sub TheDefaultProcessOfANewInstallOpensAndSaves()
            Licensed(Features.Administration, Features.Processes)
            ' the setup's default process (1): its page shows its step's working hours and saves them as they stand
            Dim b = Portal.AdminScreensTests.NewAdmin().Open("WFAdmin/WFWorkflow/ProcessoPadrao.aspx")
            Assert.Equal("24:00", b.Field("txtsegsexfim"))
            b.Click("btnok")
            Assert.Contains("alert('" & String.Format(DrataVia.Globalization.Glossary.GetText("msgupdateokm", Nothing), Services.MngGlossary.GetText("defaultprocess")) & "');", b.Html)
            Assert.Equal("Default Values", Services.Processo.GetInfo(1).Nome)
        End Sub

        <Fact>
        Public Sub TheDefaultProcessKeepsItsSkipDuplicateChoiceOnEachSave()
            Licensed(Features.Administration, Features.Processes)
            ' process 1, which the setup made, ticked and saved, then unticked and saved (as it was)
            Dim b = Portal.AdminScreensTests.NewAdmin()
            For Each tick In {True, False}
                b.Open("WFAdmin/WFWorkflow/ProcessoPadrao.aspx")
                If tick Then b.Set("chkskipdup", "on") Else b.Uncheck("chkskipdup")
                b.Click("btnok")
                DrataVia.Library.CacheManagement.ClearAllCache()
                Assert.Equal(tick, Services.Processo.GetInfo(1).SkipDuplicate)
            Next
        End Sub

        <Fact>
        Public Sub TheDefaultProcessRefusesAnArchivingPeriodBeyondItsRange()
            Licensed(Features.Administration, Features.Processes)
            ' a period of digits that is too large for the period's whole number (a browser whose script doesn't check it)
            Dim b = Portal.AdminScreensTests.NewAdmin().Open("WFAdmin/WFWorkflow/ProcessoPadrao.aspx")
            b.Set("txtarquivamento", "40000").Click("btnok")
            Assert.True(b.Answer.Error Is Nothing, "the page failed: " & b.Answer.Error)
            Assert.Contains("alert('" & DrataVia.Globalization.Glossary.GetText("errnumber", Nothing) & "');", b.Html)
        End Sub

        <Fact>
        Public Sub AProcessExportedThroughItsDialogImportsBackAsANewProcess()
            Licensed(Features.Administration, Features.Processes)
            Dim login As String = Nothing
            Dim b = Portal.AdminScreensTests.NewAdmin(login:=login)
            ' a process drawn in the area the list opens on (its Add opens the designer with the list's area)
            Dim name As String = NewLogin("Exp")
            Dim area As String = b.Open("WFAdmin/WFWorkflow/Processos.aspx").Field("SelectedAreaId")
            Dim code As String = DrawProcess(b, area, name, Constantes.ClassIds.Etapa, "Pedido")

            ' the list, the process's row chosen: Export opens the dialog at the address its script makes of the area's
            ' field and the row, on the window radopen gives, which has what the script calls on it
            b.Open("WFAdmin/WFWorkflow/Processos.aspx")
            Dim row As String = Regex.Match(HttpUtility.HtmlDecode(b.Html), "MySelectedItem = '([^']+)';(?:(?!</tr>).)*>" & Regex.Escape(name) & "<", RegexOptions.Singleline).Groups(1).Value
            Dim export As Match = Regex.Match(b.Html, "function ShowExportForm\(\)\{.*?radopen\(""([^""?]+)\?AREAID="" \+ hiddenField\.value \+ ""&Id="" \+ MySelectedItem, ""ExportDialog"",800,600\);oWnd\.(\w+)\(\);")
            Assert.True(export.Success)
            Assert.Contains(export.Groups(2).Value & ":function(", b.Html)
            ' the dialog exports the package and hands the list its download link
            b.Open("WFAdmin/WFWorkflow/" & export.Groups(1).Value, "AREAID=" & b.Field("SelectedAreaId") & "&Id=" & row)
            Dim link As String = Regex.Match(b.Html, "Close\('([^']+)'\);").Groups(1).Value
            Assert.StartsWith("/downloadfile.aspx?params=", link)
            Dim params As String = link.Substring(link.IndexOf("="c) + 1)
            Dim download As New Browser(login)
            download.Open("downloadfile.aspx", "params=" & params)
            Assert.Null(download.Answer.Location)
            Assert.StartsWith("PK", download.Html)
            ' the package the link names (the host hands the download on as text)
            Dim package As String = DrataVia.Library.Encryption.DecQueryStr(params).Split(DrataVia.ValdaRex.ValueObjects.Constants.DummyChar)(0)
            Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(SiteHost.WebFolder, package.TrimStart("/"c)))

            ' imported back through the list's import dialog (its area) as a new process
            b.Open("WFAdmin/WFWorkflow/ProcessoImport.aspx", "AREAID=" & HttpUtility.UrlEncode(area))
            b.Upload("fuarquivo", Path.GetFileName(package), bytes).Click("btnUploadOk")
            b.Set("lstProcesses", "0").Click("btnokUpdate")
            b.Click("btnConfirmOk")
            b.Set("txtName", name & " B").Click("btnOKImport")

            NewRequest(login)
            DrataVia.Library.CacheManagement.ClearAllCache()
            Dim imported = Services.Processo.List(DrataVia.Library.Encryption.DecNumber(area), False).Cast(Of WFO.Processo)().Single(Function(p) p.Nome = name & " B")
            Assert.NotEqual(DrataVia.Library.Encryption.DecNumber(code), imported.Id)
            Assert.Contains(Services.Processo.Configuration.Etapa.List(imported.Id), Function(s) s.Nome = "Pedido")
        End Sub

        <Fact>
        Public Sub TheDocumentationWindowShowsTheProcessAndItsSteps()
            Licensed(Features.Administration)
            Dim b = Portal.AdminScreensTests.NewAdmin()
            Dim name As String = NewLogin("Doc")
            Dim code As String = DrawProcess(b, DrataVia.Library.Encryption.EncNumber(1), name, Constantes.ClassIds.Etapa, "Aprovação")
            ' the SLA level that makes a step late, whose deadline the documentation reads for each step
            b.Open("WFAdmin/WFWorkflow/EtapaSlaEdit.aspx").Set("txtNome", NewLogin("Atraso")).Set("chkAtraso", "on").Set("txtOrdem", "1").Set("cpkCor", "#cc0000").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            b.Open("WFAdmin/WFWorkflow/ProcessDocument.aspx", "ID=" & HttpUtility.UrlEncode(code))
            Assert.Contains(name & " - [" & DrataVia.Library.Encryption.DecNumber(code) & "]", b.Text)
            Assert.Contains("Aprovação", b.Text)
        End Sub

        <Fact>
        Public Sub APriorityAddedThroughItsDialogIsListedAndDeletedThere()
            Licensed(Features.Administration)
            Dim b = Portal.AdminScreensTests.NewAdmin()
            Dim title As String = NewLogin("Pri")
            b.Open("WFAdmin/WFWorkflow/PrioridadeEdit.aspx").Set("txtNome", title).Set("txtValor", "90").Click("btnok")
            Assert.Contains("CloseAndRebind();", b.Html)

            ' the list, as the dialog's CloseAndRebind has it refresh (refreshGrid), shows the priority
            b.Open("WFAdmin/WFWorkflow/Prioridades.aspx")
            Dim refresh As Match = Regex.Match(b.Html, "function refreshGrid\(\)\{postBackHiddenField\('([^']+)'\);\}")
            Assert.True(refresh.Success)
            b.Change(refresh.Groups(1).Value, "REFRESH")
            Dim rows = Regex.Matches(b.Html, "<tr class=""rg(?:Alt)?Row"" onclick=""javascript:MySelectedItem = &#39;([^&]+)&#39;;[^>]*>((?:(?!</tr>).)*)</tr>", RegexOptions.Singleline).Cast(Of Match)()
            Dim listed As Match = Assert.Single(rows, Function(r) r.Groups(2).Value.Contains("<td>" & title & "</td><td>90</td>"))

            ' the row chosen and deleted (CheckDelete's postBackDelete)
            b.Change(refresh.Groups(1).Value, "DELETE" & listed.Groups(1).Value)
            Assert.DoesNotContain(title, b.Text)
            NewRequest()
            DrataVia.Library.CacheManagement.ClearAllCache()
            Assert.DoesNotContain(Services.Configuration.Prioridade.List(), Function(p) p.Titulo = title)
        End Sub

        <Fact>
        Public Sub AFilterNodeSavedInTheDesignerOpensInItsDialogAndKeepsItsOrigins()
            Licensed(Features.Administration)
            Dim b = Portal.AdminScreensTests.NewAdmin()
            Dim subPortal = Portal.AdminScreensTests.NewPortal(b)
            Dim role = NewRole(NewLogin("Origem"))
            Dim code As String = DrawProcess(b, DrataVia.Library.Encryption.EncNumber(1), NewLogin("Fil"), Constantes.ClassIds.FiltroOrigem, "Origem")

            ' the node's settings page, as the designer reads it from the node
            Dim node = Newtonsoft.Json.Linq.JArray.Parse(b.Service("api/lorvavex/procs/" & HttpUtility.UrlEncode(code) & "/nodes")).Single()
            Dim page As New Uri(node("configuration").Value(Of String)("url"))
            Assert.Equal("/WFAdmin/WFWorkflow/Components/Filtro.aspx", page.AbsolutePath)
            b.Open(page.AbsolutePath.TrimStart("/"c), page.Query.TrimStart("?"c))
            Assert.Equal("Origem", b.Field("txtnome"))

            ' an origin: the portal (with the area the picker offers, if any) and the role its items come from, as
            ' the access list's picker posts it
            b.Change("ddlPortal", subPortal.Id.ToString())
            Dim areaId As Integer = If(String.IsNullOrEmpty(b.Field("ddlArea")), 0, CInt(b.Field("ddlArea")))
            b.Set("selectRole$Input", role.Name).Change("selectRole", role.Id.ToString())
            b.Click("btnadd")
            Dim listed As String = HttpUtility.HtmlDecode(Regex.Match(b.Html, "id=""lstfiltros_ctl00_lblitem_0"">([^<]*)<").Groups(1).Value)
            Assert.StartsWith(subPortal.Name, listed)
            Assert.EndsWith(" - " & role.Name, listed)
            b.Set("txtnome", "Origem externa").Click("btnok")
            Assert.Contains("CloseAndRefresh(", b.Html)

            NewRequest()
            DrataVia.Library.CacheManagement.ClearAllCache()
            Dim drawn = Services.Processo.Configuration.Node.List(DrataVia.Library.Encryption.DecNumber(code)).Single()
            Dim filter = Services.Processo.Configuration.Filtro.GetInfo(drawn.ActivityId, New List(Of String) From {"Itens(0).PortalId"})
            Assert.Equal("Origem externa", filter.Nome)
            Dim origin = Assert.Single(filter.Itens)
            Assert.Equal({subPortal.Id, areaId}, {origin.PortalId, origin.AreaId})
            Assert.Equal(role.Id.ToString(), origin.Restricao.Trim(";"c))
            ' the node is titled as its filter
            Assert.Equal("Origem externa", drawn.Title)
        End Sub

        <Fact>
        Public Sub TheMobileAppSignsInShowsItsMenuAndSignsOut()
            Dim login As String = NewLogin("pwa")
            CreateUser(login, "Secret#123")
            Dim visitor As New Browser()
            visitor.Open("mobile/")
            visitor.Set("txtLogin", login).Set("txtpwd", "Secret#123").Click("btnOk")
            ' signed in, the page is asked again
            Assert.EndsWith("/mobile/", visitor.Answer.Location)

            Dim member As New Browser(login)
            member.Open("mobile/")
            Assert.DoesNotContain("txtLogin", member.Html)
            Assert.Contains("class=""app-menu""", member.Html)
            member.Click("lnkLogoff")
            Assert.Equal("/mobile/", member.Answer.Location)
        End Sub

    End Class

End Namespace
