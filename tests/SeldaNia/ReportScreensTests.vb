Imports System.Web
Imports DrataVia.SeldaNia.Management
Imports Xunit
Imports Enc = DrataVia.Library.Encryption

''' <summary>
''' The dynamic reports' configuration (042 GeraRelatorio) through its markup. The report module itself asks the
''' licence for its feature, so a report is not run on a portal page here.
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

End Class
