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

    End Class

End Namespace
