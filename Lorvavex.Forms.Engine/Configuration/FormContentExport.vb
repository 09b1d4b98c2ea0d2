' Renders a published form as HTML by requesting the form's popup page over HTTP and stripping
' script blocks from the reply, and can write that HTML to a file. GetHTMLContent resolves the
' published form, fills a FormOpenConfiguration, turns it into a page address through GetPopupURL,
' then sends a GET with default credentials. Before sending, InitializeServiceManager sets
' process-wide ServicePointManager state. Every public function catches its own exceptions, raises
' a monitoring error event and returns False or an empty string instead of throwing.
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Namespace Configuration

    Public Module FormContentExport

        Public Function ExportFormContenttoPDF(formAlias As String, formVersion As Integer, formItemId As Integer, showSections As String, filePath As String) As Boolean
            Try

                Return False

            Catch ex As Exception

                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                       "Engine.FormContentExportPDF",
                                                       ex.ToString,
                                                       DrataVia.Monitoring.EventCodes.SystemObjectException,
                                                       Nothing)
                Return False

            End Try

        End Function

        Public Function ExportFormContenttoHTML(formAlias As String, formVersion As Integer, formItemId As Integer, showSections As String, filePath As String) As Boolean
            Try

                Dim content As String = GetHTMLContent(formAlias, formVersion, formItemId, showSections)
                ' GetHTMLContent logs its own failures and returns an empty string, so nothing is
                ' written in that case; a whitespace-only page is also skipped.
                If Not String.IsNullOrWhiteSpace(content) Then

                    DrataVia.Library.Files.WriteFile(filePath, content, Nothing, Nothing)

                End If

                Return True

            Catch ex As Exception

                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                                                       "Engine.FormContentExportHTML",
                                                       ex.ToString,
                                                       DrataVia.Monitoring.EventCodes.SystemObjectException,
                                                       Nothing)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Returns content of a web request
        ''' </summary>
        Public Function GetHTMLContent(formAlias As String, formVersion As Integer, formItemId As Integer, showSections As String) As String
            Try
                Const IGNORE_SCRIPTS_REGEX As String = "<script.*?>[\s\S]*?<\/script>"
                Const LOADING As String = "class=""new-template loading"""
                Const DEFAULT_LOADING As String = "class=""new-template"""

                'Verificar se existe o formulario
                Dim ZFrmPublicado As Lorvavex.Forms.Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetPublished(formAlias, formVersion)
                If ZFrmPublicado Is Nothing Then Throw New Exception($"Published form not found for FormAlias:{formAlias} FormVersion:{formVersion}")

                Dim FOC As New FormPopupControl.FormOpenConfiguration

                ' These flags travel in the encrypted PARAMS string and are read back by
                ' GetPopupConfig when the page loads.
                FOC.Enabled = False
                FOC.HideButtons = True
                FOC.FormAlias = ZFrmPublicado.Apelido
                FOC.FormId = ZFrmPublicado.FormId
                FOC.FormItemId = formItemId
                FOC.FormVersion = ZFrmPublicado.Version
                FOC.ShowCancel = False
                ' A null or empty showSections becomes an empty array, so GetPopupURL hides no
                ' sections; "A;B" becomes {"A","B"}, and GetPopupURL then hides every other
                ' selectable section.
                FOC.ShowSections = If(String.IsNullOrEmpty(showSections), {}, showSections.Split(";"c))

                'Get URL
                Dim page As String = DrataVia.Library.Settings.BaseAppUrl + GetPopupURL(FOC).Substring(1)

                'Get request message
                Dim request As HttpRequestMessage = New HttpRequestMessage() With {
                    .Method = New HttpMethod("GET"),
                    .RequestUri = New Uri(page)
                }

                'Get html
                Dim handler = New HttpClientHandler With {.UseDefaultCredentials = True}
                Using client As HttpClient = New HttpClient(handler)

                    ' Called before SendAsync so the callback and protocols are set when this
                    ' request connects; as ServicePointManager statics, they stay set for the
                    ' whole process.
                    InitializeServiceManager()

                    ' Blocking on .Result makes the call synchronous; a failed send surfaces as an
                    ' AggregateException, which the catch below logs.
                    Dim svcResponse As HttpResponseMessage = client.SendAsync(request).Result

                    If svcResponse Is Nothing Then Throw New Exception($"No response received for {page}")

                    ' The body is read before the status check; a null Content yields an empty
                    ' string.
                    Dim respContent As String = If(svcResponse.Content?.ReadAsStringAsync().Result, String.Empty)

                    If Not svcResponse.IsSuccessStatusCode Then Throw New Exception($"Error response received for {page}")

                    ' The lazy pattern removes each script block separately, including multi-line
                    ' bodies via [\s\S]; matching is case-sensitive, so uppercase SCRIPT tags
                    ' remain.
                    respContent = System.Text.RegularExpressions.Regex.Replace(respContent, IGNORE_SCRIPTS_REGEX, String.Empty)
                    respContent = respContent.Replace(LOADING, DEFAULT_LOADING)
                    Return respContent
                End Using

            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error,
                        "Forms.ExportContent.GetHTML",
                        ex.ToString,
                        DrataVia.Monitoring.EventCodes.SystemObjectException,
                        Nothing)
                Return String.Empty

            End Try

        End Function

        Private Sub InitializeServiceManager()

            ' Replaces any existing global certificate callback with SSLResult.
            Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf SSLResult

            ' Order matters: DisableTLS1.0 overwrites the protocol set with TLS 1.1 and 1.2 only,
            ' and the two Enable settings then add flags with Or, never removing a version already
            ' allowed.
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Services.DisableTLS1.0", False) Then
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
            End If

            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS11", False) Then
                Net.ServicePointManager.SecurityProtocol = (Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls11)
            End If

            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Services.EnableTLS12", False) Then
                Net.ServicePointManager.SecurityProtocol = (Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12)
            End If

        End Sub

        Private Function SSLResult(sender As Object, c As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
            ' Accepts the server certificate only when there are no policy errors; a name
            ' mismatch, chain error or missing certificate rejects the connection.
            Return sslPolicyErrors = SslPolicyErrors.None
        End Function

    End Module

End Namespace
