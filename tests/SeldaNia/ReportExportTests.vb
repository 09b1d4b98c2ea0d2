Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports DrataVia.SeldaNia.Management
Imports DrataVia.SeldaNia.Structs
Imports Xunit

''' <summary>
''' Dynamic reports' pages (042): a procedure report with a filter, run through 041, exported by the
''' report download page as CSV and TXT, as the report module sends its result there.
''' </summary>
Public Class ReportExportTests

    Shared Sub New()
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
    End Sub

    ''' <summary>
    ''' What the download page writes for the report result in the session (ExportType as the
    ''' report module passes it).
    ''' </summary>
    Private Shared Function Download(result As DataSet, exportType As ExportType) As String
        Dim page As New DownloadPage
        Dim writer As New StringWriter
        Dim context As New HttpContext(New HttpRequest("Download.aspx", "http://localhost/WFContent/Modules/SeldaNia/Download.aspx", "ExportType=" & CInt(exportType)), New HttpResponse(writer))
        Dim session As New HttpSessionStateContainer("test", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(context, session)
        context.Session("DTResult") = result
        HttpContext.Current = context
        Try
            page.ProcessRequest(context)
        Finally
            HttpContext.Current = Nothing
        End Try
        Return writer.ToString
    End Function

    ''' <summary>
    ''' The page as its markup builds it (AutoEventWireup="false").
    ''' </summary>
    Private Class DownloadPage
        Inherits DrataVia.SeldaNia.UI.Download
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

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

            Dim csv As String() = Download(result, ExportType.CSV).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("""FIL_N_CODIGO"";""FIL_N_REP_N_CODIGO"";""FIL_C_CAM_C_ALIAS"";""FIL_C_OPERACAO"";""FIL_C_VALOR_COMPARACAO"";""FIL_C_TIPO_COMPARACAO"";", csv(0))
            Assert.Equal($"""{filterId}"";""{contentId}"";""NOME"";""="";""Ana"";""T"";", csv(1))
            Assert.Equal(2, csv.Length)

            Dim txt As String() = Download(result, ExportType.Txt).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal($"{filterId};{contentId};NOME;=;Ana;T;", txt(1))
        Finally
            DLReports.DeleteReport(contentId)
        End Try
    End Sub

End Class
