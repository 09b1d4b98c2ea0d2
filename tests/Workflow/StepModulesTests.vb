Imports DrataVia.WFWorkflow.Modules
Imports Xunit

Namespace Workflow

    ''' <summary>
    ''' The workflow's step modules (032 domain, 057 settings): a step's settings kept and read back, and the
    ''' custom-code step compiled and run with its test values.
    ''' </summary>
    Public Class StepModulesTests

        Private Shared Function NewActivityId() As Integer
            Return New Random().Next(100000, 900000)
        End Function

        <Fact>
        Public Sub EmailStepSettingsAreKeptPerActivity()
            Dim id = NewActivityId()
            Domain.Email.Create(New Objects.Email With {.AtividadeId = id, .Titulo = "Pedido aprovado", .Destinatarios = "ana@example.test", .PlainText = True})
            Dim read = Domain.Email.GetInfo(id)
            Assert.Equal("Pedido aprovado", read.Titulo)
            Assert.True(read.PlainText)
            read.Titulo = "Pedido recusado"
            Domain.Email.Update(read)
            Assert.Equal("Pedido recusado", Domain.Email.GetInfo(id).Titulo)
            Domain.Email.Delete(id)
            Assert.Null(Domain.Email.GetInfo(id))
        End Sub

        <Fact>
        Public Sub DeadlinesAreListedByTheirActivity()
            Dim id = NewActivityId()
            Dim first As New Objects.Deadline With {.AtividadeId = id, .PrazoId = 1, .Obrigatorio = True}
            Dim second As New Objects.Deadline With {.AtividadeId = id, .PrazoId = 2}
            Assert.NotEqual(Domain.Deadline.Create(first), Domain.Deadline.Create(second))
            Dim listed = Domain.Deadline.List(id).OrderBy(Function(d) d.PrazoId).ToList()
            Assert.Equal({1, 2}, listed.Select(Function(d) d.PrazoId))
            Assert.True(listed(0).Obrigatorio)
            For Each d In listed
                Domain.Deadline.Delete(d.Id)
            Next
            Assert.Empty(Domain.Deadline.List(id))
        End Sub

        Private Shared Function CodeStep(code As String) As Objects.UserCodeConfig
            Dim config As New Objects.UserCodeConfig With {.Name = "Saudacao", .ResultAlias = "saudacao", .Code = code,
                .Language = Objects.UserCodeConfig.UserCodeLanguage.CSharp, .ResultMode = Objects.UserCodeConfig.UserCodeResultMode.Text}
            config.Parameters.Add(New Objects.UserCodeConfig.UserCodeParameter With {.Name = "nome", .Type = "System.String", .TestValue = "Ana"})
            Return config
        End Function

        <Fact>
        Public Sub CustomCodeRunsWithTheTestValuesAndDefinesItsAttachment()
            Dim results = Domain.UserCode.Test(CodeStep("return ""Ola "" + nome;"))
            Assert.False(results.HasErrors, String.Join("; ", results.Messages.Select(Function(m) m.Text)))
            Assert.Contains(results.Messages, Function(m) m.Kind = "info" AndAlso m.Text = "<saudacao><Item><Value>Ola Ana</Value></Item></saudacao>")
            Dim attachment = Assert.Single(results.Attachments)
            Assert.Equal("saudacao", attachment.Alias)
            Assert.Equal("<saudacao><Value type=""A"" pkey=""0"" sourcepath=""saudacao/Item/@Value""/></saudacao>", attachment.Format)
        End Sub

        <Fact>
        Public Sub CompileErrorsPointIntoTheUsersCode()
            Dim results = Domain.UserCode.Compile(CodeStep("var x = 1;" & vbLf & "return nome +;"), True)
            Assert.True(results.HasErrors)
            Assert.Contains(results.Messages, Function(m) m.Kind = "error" AndAlso m.Line = 2)
        End Sub

        <Fact>
        Public Sub AFailingCustomCodeIsReportedAsAnError()
            Dim results = Domain.UserCode.Test(CodeStep("throw new System.InvalidOperationException(""sem dados para "" + nome);"))
            Assert.True(results.HasErrors)
            Assert.Contains(results.Messages, Function(m) m.Text = "sem dados para Ana")
            Assert.Empty(results.Attachments)
        End Sub

        <Fact>
        Public Sub ACustomCodeStepRunsLaterWithTheValuesPreparedForIt()
            Dim target As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
            Dim config = CodeStep("System.IO.File.WriteAllText(destino, ""Ola "" + nome); return null;")
            config.Parameters.Add(New Objects.UserCodeConfig.UserCodeParameter With {.Name = "destino", .Type = "System.String", .TestValue = target})
            Dim stepModule As New UI.UserCode()
            stepModule.ExecMethod(1, 0, 0, 0, Newtonsoft.Json.JsonConvert.SerializeObject(config))
            Assert.Equal("Ola Ana", System.IO.File.ReadAllText(target))
            System.IO.File.Delete(target)
        End Sub

        <Fact>
        Public Sub EmailTextBreaksPlainLinesButNotHtmlOnes()
            Dim nl = Environment.NewLine
            Assert.Equal("Prezado<br />" & nl & "segue o pedido" & nl & "<p>Obrigado</p>" & nl,
                         UI.Tools.ReplaceVBCRLF("Prezado" & vbCrLf & "segue o pedido" & vbCrLf & "<p>Obrigado</p>"))
        End Sub

        <Fact>
        Public Sub OldFormsViewerLinkCarriesTheItemsIdsEncrypted()
            Dim url As New Uri(New Uri("http://localhost/"), DrataVia.SelbeRa.WFWorkflow.FormsPdfHelper.MontarUrlFormsViewer(5, 7, 9, 11))
            Assert.Equal("/WFContent/Modules/WFWorkflow/Modules/FormsViewer.aspx", url.AbsolutePath)
            Dim query = System.Web.HttpUtility.ParseQueryString(url.Query)
            Assert.Equal({"ATIVIDADEID", "ITEMID", "CODIGOID", "ITEMPROCESSID", "DIVMODE", "NOSCROLL"}, query.AllKeys)
            Assert.Equal({5, 7, 9, 11}, {"ATIVIDADEID", "ITEMID", "CODIGOID", "ITEMPROCESSID"}.Select(Function(k) DrataVia.Library.Encryption.DecNumber(query(k))))
            ' An attachment id is passed only when there is one, before the item process.
            Dim withAttachment = System.Web.HttpUtility.ParseQueryString(New Uri(New Uri("http://localhost/"), DrataVia.SelbeRa.WFWorkflow.FormsPdfHelper.MontarUrlFormsViewer(5, 7, 9, 11, 3)).Query)
            Assert.Equal("ANEXOID", withAttachment.AllKeys(3))
            Assert.Equal(3, DrataVia.Library.Encryption.DecNumber(withAttachment("ANEXOID")))
        End Sub

    End Class

End Namespace
