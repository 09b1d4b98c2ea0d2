' Sends file downloads and grid exports to the current FileDownloadProvider first, and writes them
' to the response itself only when no provider handles them. ModuleGuid and ContentId are kept in
' view state across postbacks and copied into each FileDownloadArgs, with ContentId turned into a
' source context. If no provider takes the file, both PerformDownload overloads call
' SendFileToBrowser, which sets headers from the file name and ends the response. The export
' handler ends the response only when the provider accepts the file.
Imports System.IO
Imports System.Web
Imports System.Text
Imports DrataVia.Globalization
Imports Telerik.Web.UI
Imports DrataVia.Providers

Public Class LorvavexGrid

    Inherits RadGrid

    Public Property ModuleGuid As Guid
        Get
            ' When nothing is stored in view state, this returns Guid.Empty instead of failing the
            ' cast.
            Return If(ViewState("LorvavexGrid_ModuleGuid") Is Nothing, Guid.Empty, CType(ViewState("LorvavexGrid_ModuleGuid"), Guid))
        End Get
        Set(value As Guid)
            ViewState("LorvavexGrid_ModuleGuid") = value
        End Set
    End Property

    Public Property ContentId As Integer?
        Get
            Return If(ViewState("LorvavexGrid_ContentId") Is Nothing, Nothing, CType(ViewState("LorvavexGrid_ContentId"), Integer?))
        End Get
        Set(value As Integer?)
            ViewState("LorvavexGrid_ContentId") = value
        End Set
    End Property

    Private Function BuildSourceContext() As FileDownloadSourceContext
        ' A source context is built only for a positive id, so an unset, zero or negative id gives
        ' Nothing.
        Return If(ContentId.HasValue AndAlso ContentId.Value > 0, New FileDownloadSourceContext With {.ContentId = ContentId}, Nothing)
    End Function

    Public Sub PerformDownload(fileStream As MemoryStream, fileName As String, Optional sourceContext As FileDownloadSourceContext = Nothing)

        Dim downloadArgs = New FileDownloadArgs With {
            .ModuleGuid = ModuleGuid,
            .FileName = fileName,
            .FileStream = fileStream,
            .SourceContext = If(sourceContext, BuildSourceContext())
        }

        ' OrElse skips the provider call when none is registered. If the provider returns False,
        ' this control sends the file itself.
        If FileDownloadProvider.Current Is Nothing OrElse Not FileDownloadProvider.Current.OnBeforeDownload(downloadArgs) Then
            Call SendFileToBrowser(fileStream, fileName)
        End If
    End Sub

    Public Sub PerformDownload(filePath As String, fileName As String, Optional sourceContext As FileDownloadSourceContext = Nothing)

        Dim downloadArgs = New FileDownloadArgs With {
            .ModuleGuid = ModuleGuid,
            .FileName = fileName,
            .FilePath = filePath,
            .SourceContext = If(sourceContext, BuildSourceContext())
        }

        If FileDownloadProvider.Current Is Nothing OrElse Not FileDownloadProvider.Current.OnBeforeDownload(downloadArgs) Then

            ' The provider only gets the path, so the file is opened here and copied whole into
            ' memory before it is sent. A missing file throws.
            Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim memoryStream = New MemoryStream()
                fileStream.CopyTo(memoryStream)

                Call SendFileToBrowser(memoryStream, fileName)
            End Using
        End If
    End Sub

    Private Sub LorvavexGrid_GridExporting(sender As Object, e As GridExportingArgs) Handles Me.GridExporting
        If FileDownloadProvider.Current IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.ExportOutput) Then
            ' Every export type except CSV gets .xls, so a CSV export with FileName "Report"
            ' becomes "Report.csv".
            Dim exportType = If(e.ExportType = Telerik.Web.UI.ExportType.Csv, ".csv", ".xls")
            Dim fileName As String = $"{ExportSettings.FileName}{exportType}"
            Dim fileStream = New MemoryStream(Encoding.UTF8.GetBytes(e.ExportOutput))

            Dim downloadArgs = New FileDownloadArgs With {
                .ModuleGuid = ModuleGuid,
                .FileName = fileName,
                .FileStream = fileStream,
                .SourceContext = BuildSourceContext()
            }

            If ContentId.HasValue AndAlso ContentId.Value > 0 Then
                downloadArgs.SourceContext = New FileDownloadSourceContext With {
                    .ContentId = ContentId
                }
            End If

            ' When the provider accepts the file, the request ends so the grid's own export output
            ' is never written. Otherwise the grid goes on exporting.
            If FileDownloadProvider.Current.OnBeforeDownload(downloadArgs) Then HttpContext.Current.Response.End()
        End If
    End Sub

    Private Shared Sub SendFileToBrowser(fileStream As MemoryStream, fileName As String)
        Dim Response As HttpResponse = HttpContext.Current.Response

        Response.Clear()
        Response.ContentType = ResolveContentType(fileName)
        Response.AddHeader("content-disposition", BuildContentDisposition(fileName))
        fileStream.Position = 0
        Response.BinaryWrite(fileStream.ToArray())
        Response.Flush()
        ' Ending the response stops the page from rendering HTML after the file bytes.
        Response.End()
    End Sub

    Private Shared Function BuildContentDisposition(fileName As String) As String
        ' Quoted ASCII name for older browsers, plus a UTF-8 percent-encoded name for the rest.
        Dim fallback = New StringBuilder()
        For Each c As Char In fileName
            ' Control characters, non-ASCII characters, double quotes and backslashes become
            ' underscores, so "Résumé.csv" falls back to "R_sum_.csv".
            If c < " "c OrElse c > "~"c OrElse c = """"c OrElse c = "\"c Then
                fallback.Append("_"c)
            Else
                fallback.Append(c)
            End If
        Next
        ' The extra Replace calls make sure ', (, ) and * are percent-encoded as well, so "a
        ' b(1).csv" becomes "a%20b%281%29.csv".
        Dim encoded = Uri.EscapeDataString(fileName).Replace("'", "%27").Replace("(", "%28").Replace(")", "%29").Replace("*", "%2A")
        Return $"attachment; filename=""{fallback.ToString()}""; filename*=UTF-8''{encoded}"
    End Function

    Private Shared Function ResolveContentType(fileName As String) As String
        ' The extension is compared in lower case, so ".PDF" matches. A name with no extension
        ' gets the generic binary type.
        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".xlsx"
                Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xls"
                Return "application/vnd.ms-excel"
            Case ".csv"
                Return "text/csv"
            Case ".pdf"
                Return "application/pdf"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

End Class
