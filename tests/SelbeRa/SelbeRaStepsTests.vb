Imports System.Web
Imports DrataVia.SelbeRa.Management
Imports Xunit
Imports Enc = DrataVia.Library.Encryption

Namespace SelbeRa

    ''' <summary>
    ''' The workflow steps of the old forms (DrataVia.SelbeRa.WFWorkflow): their editors opened for a step of a process, through their markup.
    ''' The forms they offer are the generated ones, and generation stops on MariaDB at the generator's table script.
    ''' </summary>
    Public Class SelbeRaStepsTests
        Inherits UsersTest

        ''' <summary>The step modules' pages admit the site's administrators, whose roles the access provider reads behind the licence (the test's own call).</summary>
        Public Sub New()
            Licensed(Features.Administration)
        End Sub

        ''' <summary>A browser of a new administrator on a step editor, for a new process of a new area.</summary>
        Private Shared Function OpenEditor(page As String) As Browser
            Dim login As String = NewAdministrator("sbs")
            NewRequest(login)
            Dim proc As New DrataVia.WFWorkflow.Objects.Processo With {.Nome = "Formularios " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = NewArea("SelbeRa").Id, .Ativo = True}
            DrataVia.WFWorkflow.Services.Processo.Create(proc)
            Dim query As String = "PROCID=" & HttpUtility.UrlEncode(Enc.EncNumber(proc.Id)) & "&ITEMID=" & HttpUtility.UrlEncode(Enc.EncNumber(New Random().Next(900000, 990000)))
            Return New Browser(login).Open("WFAdmin/WFWorkflow/Modules/" & page, query)
        End Function

        <Fact>
        Public Sub FormStepOffersItsStartScreensAndIsNotSavedWithoutAForm()
            Dim b = OpenEditor("WFWorkflow.aspx")
            ' the message tab: the screen the step opens on and the first tab, form or message
            Assert.Contains(MngGlossary.GetText("startscreen"), b.Text)
            Assert.Equal("0", b.Field("rdbStartScreen"))
            b.Click("btnOK")
            Assert.Contains("alert('" & MngGlossary.GetText("E36") & " !');", b.Html)
            Assert.DoesNotContain("CloseAndRebind", b.Html)
        End Sub

        <Fact>
        Public Sub FormHistoryStepIsNotSavedWithoutAForm()
            Dim b = OpenEditor("AlvitixHistory.aspx")
            ' whether every execution of the form is recalled, or the latest one
            Assert.Contains("value=""All""", b.Html)
            Assert.Contains("value=""Latest""", b.Html)
            b.Set("txtName", "Historico").Click("btnok")
            Assert.Contains("alert('" & MngGlossary.GetText("emptyselect") & "')", b.Html)
        End Sub

        ''' <summary>
        ''' The form export step (FormExport) writes the record's fields and its grid's rows as JSON: a value with a line
        ''' break, quotes and a backslash reads back as it is stored.
        ''' </summary>
        <Fact>
        Public Sub FormExportWritesValuesOfTheRecordAndItsGridRowsAsJson()
            Dim formAlias As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 12)
            Dim text As String = "linha 1" & vbLf & "diz ""oi"" em c:\temp"
            Dim run = Sub(sql As String) DrataVia.DataAccess.DAContext.ExecuteNonQuery("SelbeRa", New DrataVia.DataAccess.Controls.DACommand(sql), "")
            run($"CREATE PROCEDURE fd_Get_{formAlias}(IN CodigoAutomatico INT) SELECT 'linha 1\ndiz ""oi"" em c:\\temp' AS Obs")
            run($"CREATE PROCEDURE fd_GetByParent_{formAlias}(IN ParentGUID VARCHAR(50)) SELECT 'linha 1\ndiz ""oi"" em c:\\temp' AS Obs")
            Try
                Dim export As New DrataVia.SelbeRa.WFWorkflow.FormExport()
                Dim record As New System.Text.StringBuilder()
                export.GetFormAttachment(record, New DrataVia.SelbeRa.Structs.confFormulario With {.Apelido = formAlias}, 1)
                Assert.Equal(text, CStr(Newtonsoft.Json.Linq.JArray.Parse("[" & record.ToString() & "]")(0)("fieldValue")))
                Dim rows As String = export.LoadChildren(formAlias, Guid.NewGuid().ToString(), 3)
                Assert.Equal(text, CStr(Newtonsoft.Json.Linq.JArray.Parse(rows)(0)("fieldValue")))
            Finally
                run($"DROP PROCEDURE fd_Get_{formAlias}")
                run($"DROP PROCEDURE fd_GetByParent_{formAlias}")
            End Try
        End Sub

    End Class

End Namespace
