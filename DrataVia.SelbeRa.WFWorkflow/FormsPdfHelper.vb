' Builds the FormsViewer page address with encrypted ids and converts a page URL into a PDF file
' with SelectPdf. The converter sends the current request's cookies and the process's default
' network credentials, so it needs an active HttpContext. GerarPdf reports failure as False rather
' than throwing. Before returning False it logs the error and deletes any partial output file.
Imports System.Web
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports DrataVia.Monitoring
Imports System.Net
Imports System.IO

Public Module FormsPdfHelper

    ''' Monta a URL do visualizador de formulários com os parâmetros criptografados.
    Public Function MontarUrlFormsViewer(atividadeId As Integer, itemId As Integer, codigoAutomatico As Integer, itemProcessId As Integer, Optional anexoId As Integer = 0) As String
        Dim moduleUrl As String
        moduleUrl = String.Format("{0}/WFContent/Modules/WFWorkflow/Modules/FormsViewer.aspx", DrataVia.Library.Settings.BaseAppUrl)

        moduleUrl &= String.Format("?ATIVIDADEID={0}", Encryption.EncNumber(atividadeId))
        moduleUrl &= String.Format("&ITEMID={0}", Encryption.EncNumber(itemId))
        moduleUrl &= String.Format("&CODIGOID={0}", Encryption.EncNumber(codigoAutomatico))
        ' anexoId defaults to 0, so ANEXOID is added only for positive values.
        If anexoId > 0 Then
            moduleUrl &= String.Format("&ANEXOID={0}", Encryption.EncNumber(anexoId))
        End If

        ' The process item id comes last, together with the fixed DIVMODE=LAST and NOSCROLL=TRUE
        ' flags.
        moduleUrl &= String.Format("&ITEMPROCESSID={0}&DIVMODE=LAST&NOSCROLL=TRUE", Encryption.EncNumber(itemProcessId))

        Return moduleUrl
    End Function

    ''' Gera o PDF de um formulário (padrão workflow) a partir de uma URL.
    ''' Aceita URL completa já autenticada
    Public Function GerarPdf(htmlUrl As String, outputPath As String) As Boolean
        Try
            ' configura o conversor
            Dim converter As New SelectPdf.HtmlToPdf()
            ' ADICIONA COOKIES
            Dim cookie As HttpCookie
            ' Outside an HTTP request HttpContext.Current is Nothing; the exception is caught
            ' below and the method returns False.
            For co As Integer = 0 To HttpContext.Current.Request.Cookies.Count - 1
                cookie = HttpContext.Current.Request.Cookies.Get(co)
                ' Leaves out any cookie whose name contains the session-id text and forwards every
                ' other cookie to the converter.
                If Not cookie.Name.Contains("ASP.NET_SessionId") Then
                    converter.Options.HttpCookies.Add(cookie.Name, cookie.Value)
                End If
            Next
            ' configura login/senha
            SelectPdf.GlobalProperties.LicenseKey = "SELECTPDF_LICENSE_KEY_PLACEHOLDER"
            converter.Options.Authentication.Username = CredentialCache.DefaultNetworkCredentials.UserName
            converter.Options.Authentication.Password = CredentialCache.DefaultNetworkCredentials.Password
            ' The page is rendered with its print CSS instead of its screen styles.
            converter.Options.CssMediaType = SelectPdf.HtmlToPdfCssMediaType.Print
            converter.Options.MarginLeft = 15
            converter.Options.MarginRight = 15
            converter.Options.MarginTop = 10
            converter.Options.MarginBottom = 15

            ' Converte
            Dim doc As SelectPdf.PdfDocument
            doc = converter.ConvertUrl(htmlUrl)
            ' Finally closes the document even when Save fails; the save error still goes to the
            ' outer Catch.
            Try
                doc.Save(outputPath)
            Finally
                doc.Close()
            End Try

            ' Retorna
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "FormsPdfHelper.GerarPdf", ex.ToString)
            Try
                ' Deletes a partially written file, and ignores cleanup errors so the method still
                ' returns False.
                If Not String.IsNullOrWhiteSpace(outputPath) AndAlso System.IO.File.Exists(outputPath) Then
                    File.Delete(outputPath)
                End If
            Catch
            End Try
            Return False
        End Try
    End Function

End Module
