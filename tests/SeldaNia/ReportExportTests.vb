Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports Xunit

''' <summary>
''' Dynamic reports' export (DrataVia.SeldaNia.UI's Download.aspx, through its markup): a procedure report with a filter, run through
''' DrataVia.SeldaNia.Management, exported as CSV and TXT from the result the report module leaves in the session before it sends the
''' browser to the download page.
''' </summary>
Public Class ReportExportTests
    Inherits UsersTest

    ''' <summary>
    ''' The downloaded file's lines: the page writes it in UTF-16, which the host hands on byte by byte, and ends the
    ''' response (Response.End).
    ''' </summary>
    Private Shared Function Lines(b As Browser) As String()
        Return b.Html.Replace(ChrW(0), "").Trim(ChrW(&HFFFD), ChrW(&HFEFF)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ProcedureReportWithAFilterIsExportedAsCsvAndText()
        Dim contentId As Integer = -New Random().Next(1000, Integer.MaxValue)
        Dim reports As New DLReports
        Try
            Dim filterId As Integer = New DLFiltros().Add(New confFiltros With {.RepNCodigo = contentId, .CampoAlias = "NOME",
                                                                                .Operacao = "=", .ValorComparacao = "Ana", .TipoComparacao = "T"})
            reports.Atualiza(New confReports With {.MoiNCodigo = contentId, .Tipo = "P", .Titulo = "Filtros",
                                                   .Procedure = "rep_ListFiltro", .Parametros = contentId.ToString, .Connection = "SelbeRa"})
            Dim saved As confReports = reports.GetInfo(contentId)
            Dim result As DataSet = DLReports.ExecutaProcedure(saved.Procedure, saved.Parametros, saved.Connection)

            Dim login As String = NewLogin("rpx")
            CreateUser(login, "Secret#123")
            Dim b As New Browser(login)
            b.WithSession("DTResult", result).Open("WFContent/Modules/SeldaNia/Download.aspx", "ExportType=" & CInt(ExportType.CSV))
            Dim csv As String() = Lines(b)
            Assert.Equal("""FIL_N_CODIGO"";""FIL_N_REP_N_CODIGO"";""FIL_C_CAM_C_ALIAS"";""FIL_C_OPERACAO"";""FIL_C_VALOR_COMPARACAO"";""FIL_C_TIPO_COMPARACAO"";", csv(0))
            Assert.Equal($"""{filterId}"";""{contentId}"";""NOME"";""="";""Ana"";""T"";", csv(1))
            Assert.Equal(2, csv.Length)

            Dim txt As String() = Lines(b.Open("WFContent/Modules/SeldaNia/Download.aspx", "ExportType=" & CInt(ExportType.Txt)))
            Assert.Equal($"{filterId};{contentId};NOME;=;Ana;T;", txt(1))
        Finally
            Assert.True(DLReports.DeleteReport(contentId))
        End Try
        ' the report's filters go with it
        Assert.Equal(0, New DLFiltros().ListFiltro(contentId).Rows.Count)
    End Sub

    <Fact>
    Public Sub AValueWithQuotesStaysOneCsvField()
        Dim contentId As Integer = -New Random().Next(1000, Integer.MaxValue)
        Try
            Dim filterId As Integer = New DLFiltros().Add(New confFiltros With {.RepNCodigo = contentId, .CampoAlias = "NOME",
                                                                                .Operacao = "=", .ValorComparacao = "Ana ""Bia""", .TipoComparacao = "T"})
            Dim result As DataSet = DLReports.ExecutaProcedure("rep_ListFiltro", contentId.ToString, "SelbeRa")

            Dim login As String = NewLogin("rpq")
            CreateUser(login, "Secret#123")
            Dim b As New Browser(login)
            b.WithSession("DTResult", result).Open("WFContent/Modules/SeldaNia/Download.aspx", "ExportType=" & CInt(ExportType.CSV))
            Assert.Equal($"""{filterId}"";""{contentId}"";""NOME"";""="";""Ana """"Bia"""""";""T"";", Lines(b)(1))
        Finally
            DLReports.DeleteReport(contentId)
        End Try
    End Sub

End Class
