' Shared UI helpers for workflow modules: one turns CRLF-separated text into lines marked with
' HTML line breaks, and the other works out the largest upload size in bytes. The upload size is
' read first from the IIS request limit in web.config and then from the ASP.NET httpRuntime limit.
' The result is kept in a module-level field, and later calls return that field unchanged.
Imports Telerik.Web.UI
Imports System.IO
Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports System.Text

Namespace WFWorkflow.Modules.UI
Public Module Tools

    ''' <summary>
    ''' Cached upload limit in bytes, shared by every caller in the process. Zero means not yet
    ''' computed, so a computed result of zero is worked out again on the next call.
    ''' </summary>
    Private _radUploadFileMaxSize As Integer

    ''' <summary>
    ''' Each row is held back one step so its break can depend on the row after it. Example: rows
    ''' "a", "b", "", "c" give "a&lt;br /&gt;", "b&lt;br /&gt;" and "c", each on its own line. The
    ''' blank row is dropped because a blank held-back row is never appended, and a row next to one
    ''' holding both "&lt;" and "&gt;" gets no break.
    ''' </summary>
    Public Function ReplaceVBCRLF(basetext As String) As String
        Dim rows As String() = basetext.Replace(vbCrLf, "τ").Split("τ"c)
        Dim result As New StringBuilder
        Dim prevRow As String = Nothing
        For Each row In rows
            If Not String.IsNullOrWhiteSpace(prevRow) Then
                If Not HasHTMLTAG(row) AndAlso Not HasHTMLTAG(prevRow) Then
                    prevRow = prevRow & "<br />"
                End If
                result.AppendLine(prevRow)
            End If

            prevRow = row
        Next

        ' The last row is appended even when blank, and never gets a break.
        result.AppendLine(prevRow)

        Return result.ToString()

    End Function

    ''' <summary>
    ''' Any text holding both "&lt;" and "&gt;", in any order or position, counts as markup.
    ''' </summary>
    Private Function HasHTMLTAG(content As String) As Boolean
        Return content.Contains("<") AndAlso content.Contains(">")
    End Function

    Public Function GetRadUploadFileMaxSize() As Integer
        If _radUploadFileMaxSize = Nothing Then

            Dim fileMaxSize As Integer = 4096000

            Dim valueChanged as Boolean = False
            Dim maxSize As Long
            ' Needs a current HTTP request, since the application path comes from
            ' HttpContext.Current.
            Dim config As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(HttpContext.Current.Request.ApplicationPath)

            If config IsNot Nothing Then
                'Tries to read from Web.Config -> System.WebServer -> Security -> RequestFilter -> RequestLimits -> maxAllowedContentLength" (IIS value)
                Dim wsSection As System.Configuration.ConfigurationSection = config.GetSection("system.webServer")

                If wsSection IsNot Nothing Then
                    Dim configSectionXml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(New System.IO.StringReader(wsSection.SectionInformation.GetRawXml()))
                    If configSectionXml IsNot Nothing Then
                        Dim sectionNode As System.Xml.Linq.XElement = configSectionXml.Element("system.webServer")
                        If sectionNode IsNot Nothing Then
                            Dim securityNode As System.Xml.Linq.XElement = sectionNode.Element("security")
                            If securityNode IsNot Nothing Then
                                Dim requestFilteringNode As System.Xml.Linq.XElement = securityNode.Element("requestFiltering")
                                If requestFilteringNode IsNot Nothing Then
                                    Dim requestLimitsNode As System.Xml.Linq.XElement = requestFilteringNode.Element("requestLimits")
                                    If requestLimitsNode IsNot Nothing Then
                                        Dim maxAllwedContentLengthAttribute = requestLimitsNode.Attribute("maxAllowedContentLength")
                                        If maxAllwedContentLengthAttribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(maxAllwedContentLengthAttribute.Value) Then
                                            ' A value that fits an Integer is taken as the limit
                                            ' in bytes, and the httpRuntime step below is skipped.
                                            If Integer.TryParse(maxAllwedContentLengthAttribute.Value, fileMaxSize) Then
                                                valueChanged = True
                                            ElseIf Long.TryParse(maxAllwedContentLengthAttribute.Value, maxSize) Then
                                                '' It gets the max value for integer
                                                fileMaxSize = 2147483647
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If

            If Not valueChanged Then
                'Tries to read from Web.Config -> system.web -> httpRuntime -> maxRequestLength
                Dim srHttpRuntime As Object = System.Configuration.ConfigurationManager.GetSection("system.web/httpRuntime")
                If srHttpRuntime IsNot Nothing Then
                    Dim srHttpRuntimeSection As System.Web.Configuration.HttpRuntimeSection = CType(srHttpRuntime, System.Web.Configuration.HttpRuntimeSection)
                    ' maxRequestLength is in kilobytes, so 4096 gives 4194304 bytes. A result
                    ' beyond the Integer range falls back to Integer.MaxValue.
                    maxSize = srHttpRuntimeSection.MaxRequestLength * 1024  ''KB to bytes
                    If Not Integer.TryParse(maxSize.ToString(), fileMaxSize) Then
                        fileMaxSize = 2147483647
                    End If
                End If
            End If

            _radUploadFileMaxSize = fileMaxSize

        End If

        Return _radUploadFileMaxSize
    End Function

End Module
End Namespace
