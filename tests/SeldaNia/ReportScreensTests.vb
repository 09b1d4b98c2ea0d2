Imports System.Web
Imports DrataVia.SeldaNia.Management
Imports Xunit
Imports Enc = DrataVia.Library.Encryption

''' <summary>
''' The dynamic reports' configuration (DrataVia.SeldaNia.UI's GeraRelatorio) through its markup, and the report module on a page, behind
''' the licence of its feature.
''' </summary>
Public Class ReportScreensTests
    Inherits UsersTest

    Private Shared Function OpenConfiguration(contentId As Integer) As Browser
        Dim login As String = NewLogin("rep")
        CreateUser(login, "Secret#123")
        Return New Browser(login).Open("WFContent/Modules/SeldaNia/GeraRelatorio.aspx", "ID=" & HttpUtility.UrlEncode(Enc.EncNumber(contentId)))
    End Function

    <Fact>
    Public Sub ProcedureReportOffersTheConnectionsAndAReportNeedsASourceForItsFilters()
        Dim contentId As Integer = New Random().Next(900000000, 999999999)
        Try
            Dim b = OpenConfiguration(contentId)
            Assert.Contains(MngGlossary.GetText("T15"), b.Text)
            b.Change("tipo", "rdbProcedure")
            Assert.Contains("<option value=""ConnectionString"">", b.Html.Replace(" selected=""selected""", ""))

            ' a form report without a form: the filters tab asks for the report's source
            b = OpenConfiguration(contentId)
            b.PostBack(b.Html.Substring(0, 0) & "ctl00$MainContent$navegacao", "1")
            Assert.Contains(MngGlossary.GetText("E6"), b.Text)
        Finally
            DLReports.DeleteReport(contentId)
        End Try
    End Sub

    <Fact>
    Public Sub DynamicReportShowsItsProceduresRowsOnAPage()
        Using Licence.Grant(Features.DynamicReports)
            Dim page As New Forms.ModulePage(Portal.AdminScreensTests.NewAdmin(), "seldania", "Filtros")
            ' the report's configuration (GeraRelatorio's save): a procedure report, listing the report's own filters
            Call New DLFiltros().Add(New DrataVia.SeldaNia.Structs.confFiltros With {.RepNCodigo = page.ContentId, .CampoAlias = "NOME", .Operacao = "=", .ValorComparacao = "Ana", .TipoComparacao = "T"})
            Call New DLReports().Atualiza(New DrataVia.SeldaNia.Structs.confReports With {.MoiNCodigo = page.ContentId, .Tipo = "P", .Titulo = "Filtros",
                .Procedure = "rep_ListFiltro", .Parametros = page.ContentId.ToString(), .Connection = "SelbeRa"})
            ' its columns (the fields tab's save): the field and the value of each filter are shown, each cell with its column's width
            Dim campos As New DLCampos()
            For Each c In {"FIL_N_CODIGO", "FIL_N_REP_N_CODIGO", "FIL_C_CAM_C_ALIAS=Campo", "FIL_C_OPERACAO", "FIL_C_VALOR_COMPARACAO=Valor", "FIL_C_TIPO_COMPARACAO"}.Select(Function(n, i) New With {.Name = n.Split("="c)(0), .Title = n.Split("="c).Last(), .Visible = n.Contains("="), .Order = i + 1})
                campos.AtualizaCamposProc(New DrataVia.SeldaNia.Structs.confCampos With {.RepNCodigo = page.ContentId, .cAlias = c.Name, .Apelido = c.Title, .Width = 20, .Visible = If(c.Visible, 1S, 0S), .Ordem = c.Order, .Acesso = ""})
            Next

            Dim report As String = page.Edit().Html
            Assert.Matches(">Campo</td><td[^>]*>Valor</td>\s*</tr><tr>\s*<td style=""width:\d+%;"">NOME</td><td style=""width:\d+%;"">Ana</td>", report)
        End Using
    End Sub

End Class
