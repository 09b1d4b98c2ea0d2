Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports Xunit

''' <summary>
''' The mobile form designer's data source dialog (SELVILOR.Alvitix.UI, DataSourceConfig.aspx) as the site serves it: a procedure
''' source reads the procedure's parameters from the database, a test run lists the columns it returns, and OK
''' keeps the source with the form. The rows come from the reports' filter table (procedure rep_ListFiltro).
''' </summary>
Public Class DataSourceDialogTests
    Inherits UsersTest

    <Fact>
    Public Sub ProcedureSourceIsTestedThenKeptWithTheForm()
        Dim form As New Objects.Form With {.Title = "Sources", .AreaId = 1, .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Dim reportId As Integer = -New Random().Next(1000, Integer.MaxValue)
        Call New DLFiltros().Add(New confFiltros With {.RepNCodigo = reportId, .CampoAlias = "NOME", .Operacao = "=", .ValorComparacao = "Ana", .TipoComparacao = "T"})
        Try
            Dim b As New Browser(CreateUser(NewLogin("alvitix"), "Secret#123").UserName)
            b.Open("WFAdmin/Alvitix/DataSourceConfig.aspx", "FORMID=" & Web.HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(form.Id)))
            b.Set("ddlConnString", "ConnectionString").Set("txtProcName", "rep_ListFiltro").Click("btnLoadProcedure")
            Assert.Contains("IN_RELATORIOID", b.Text)

            ' a test run with no rows keeps no columns
            b.Set("txtTestValue", "-1").Click("btnTest")
            Assert.Contains(Management.MngGlossary.GetText("nodata"), b.Text)
            b.Set("txtTestValue", reportId.ToString()).Click("btnTest")
            Assert.Contains("FIL_C_CAM_C_ALIAS (String)", b.Text)

            b.Set("txtTitle", "Filtros").Click("btnok")
            ' (once the tests' domain has used ProcedureDS itself, the list of the base type holds the row twice, the
            ' same Id each time: the DataMapper's query then meets the table under two mapped types)
            Dim kept As ProcedureDS = CType(Management.DataSource.List(form.Id).GroupBy(Function(d) d.Id).Single().First(), ProcedureDS)
            Assert.Equal({"Filtros", "rep_ListFiltro"}, {kept.Title, kept.ProcedureName})
            Assert.Equal(6, kept.ReturnValues.Count)
            Assert.Equal({"IN_RELATORIOID|" & reportId}, kept.Parameters.Select(Function(p) p.Name & "|" & p.TestValue))
        Finally
            DLReports.DeleteReport(reportId)
        End Try
    End Sub

End Class
