' Works out the URL that a workflow attachment viewer opens for a form attachment. GetViewerURL
' finds the item-process of the attachment's workflow item that matches its process, then passes
' it to GetFormURL. GetFormURL returns one of several results: an item-folder path, a PDF path or
' download link, Nothing, or a FormsViewer.aspx link. The FormsViewer link is used when
' GetFormPKId reads a non-zero codigoautomatico value from the attachment's XML content.
' GetViewerURL then adds encrypted attachment and item-process ids and a display mode to
' FormsViewer links only.
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.Management
Imports DrataVia.SelbeRa.Structs.ValueObjects.Formulario
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Web.UI
Imports DrataVia.SelbeRa.UI.Formularios
Imports System.Web
Imports System.Web.UI
Imports Telerik.Web.UI
Imports DrataVia.SelbeRa.Toolbox.File
Imports System.Xml
Imports DrataVia.SelbeRa.Toolbox.Web


Public Class AttViewerProvider
    Inherits DrataVia.WFWorkflow.Objects.ModuleAttachmentViewer

    Public Overrides ReadOnly Property Identifier As String
        Get
            Return "FORMS"
        End Get
    End Property

    Public Overrides ReadOnly Property GetViewerURL(attInfo As DrataVia.WFWorkflow.Objects.Listagem.Anexo, isHistoryMode As Boolean) As String
        Get
            ' Takes the first item-process whose ProcessoId matches the attachment's process; the
            ' Select is an identity projection.
            Dim itemProcess = DrataVia.WFWorkflow.Services.ItemProcesso.List(attInfo.ItemWorkflowId).Where(Function(i As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso) i.ProcessoId = attInfo.ProcessoId).Select(Function(i As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso) i).FirstOrDefault
            ' With no match, attInfo is left untouched.
            If itemProcess Is Nothing Then Return Nothing
            ' The result overwrites attInfo.FileName in place, so the caller's attachment object
            ' carries the URL afterwards, which may be Nothing.
            attInfo.FileName = GetFormURL(attInfo, attInfo.FileName, attInfo.FileNameClean, itemProcess)

            If Not String.IsNullOrEmpty(attInfo.FileName) AndAlso attInfo.FileName.ToLower.Contains("formsviewer.aspx") Then
                'é um formulário e é pra mostrar no visualizador
                attInfo.FileName += String.Format("&ANEXOID={0}&ITEMPROCESSID={1}", Encryption.EncNumber(attInfo.Id), Encryption.EncNumber(itemProcess.Id))

                ' HISTORY or LAST is chosen only from isHistoryMode.
                If isHistoryMode Then
                    attInfo.FileName += "&DIVMODE=HISTORY"
                Else
                    attInfo.FileName += "&DIVMODE=LAST"
                End If
            End If

            Return attInfo.FileName
        End Get
    End Property

    Private Function GetFormURL(attInfo As DrataVia.WFWorkflow.Objects.Listagem.Anexo, OriginalURL As String, CleanURL As String, itemProcessInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso) As String
        ' With this setting on, every attachment resolves to the item folder path plus the clean
        ' file name, and none of the PDF, .htm or form checks below run.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("WFWorkflow.UseHTMLForm", False) Then
            Return DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemProcessInfo.Item, False) & CleanURL
        Else
            If CleanURL.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                Dim ItemBasePath As String = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemProcessInfo.Item, False) & CleanURL

                ' With this setting on, the PDF path is wrapped in a download-handler link that
                ' carries the process, activity and item ids and an expiry date from
                ' GetDownloadExpireDate.
                If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Attachment.SendPDFToDownload", False) Then
                    Dim URLContext = New DrataVia.Providers.FileDownloadSourceContext With {
                        .ProcessId = itemProcessInfo.ProcessoId,
                        .ActivityId = attInfo.AtividadeId,
                        .ItemId = itemProcessInfo.Item.Id
                    }
                    Return DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(ItemBasePath, New Guid("3AAA48DC-9426-4270-9B3B-407C8C094769"), URLContext, DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetDownloadExpireDate(), "")
                Else
                    Return ItemBasePath
                End If
            End If

            ' For an .htm file, Nothing is returned when the item folder holds a PDF with the same
            ' prefix up to the last underscore. For example, "Pedido_12.htm" searches
            ' "Pedido_*.pdf", and any hit returns Nothing.
            If CleanURL.EndsWith(".htm", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim ItemPath As String = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemProcessInfo.Item, True)
                    If Not String.IsNullOrWhiteSpace(ItemPath) AndAlso IO.Directory.Exists(ItemPath) Then
                        Dim ind As Integer = CleanURL.LastIndexOf("_"c)
                        ' Requiring ind > 0 skips names with no underscore (-1) and names that
                        ' start with one (0).
                        If ind > 0 Then
                            Dim patternSearch As String = CleanURL.Substring(0, ind + 1)
                            Dim rgF() As String = IO.Directory.GetFiles(ItemPath, patternSearch & "*.pdf")
                            If rgF IsNot Nothing AndAlso rgF.Length > 0 Then
                                Return Nothing
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

            Dim FormId As Integer = GetFormPKId(itemProcessInfo.Id, attInfo.ActivityIdentifier, False, attInfo.Inclusao, attInfo.SubProcessId)

            ' Zero means no attachment content or no codigoautomatico element, so the original URL
            ' is returned.
            If FormId = 0 Then
                Return OriginalURL
            Else
                ' The modules base path is prefixed, and the activity, item and form ids are each
                ' passed through EncNumber.
                Return String.Format(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Modules & "WFWorkflow/Modules/FormsViewer.aspx?ATIVIDADEID={0}&ITEMID={1}&CODIGOID={2}", Encryption.EncNumber(attInfo.AtividadeId), Encryption.EncNumber(itemProcessInfo.Item.Id), Encryption.EncNumber(FormId))
            End If
        End If
    End Function

    Private Function GetFormPKId(itemProcessoId As Integer, AtividadeId As String, activeOnly As Boolean, attachDateTime As Date, subProcessId As Integer) As Integer
        Dim content = ""
        Dim attachInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(itemProcessoId, AtividadeId, subProcessId, True, activeOnly, attachDateTime)
        If attachInfo IsNot Nothing AndAlso attachInfo.Id > 0 Then
            content = attachInfo.Content
        End If
        ' A missing attachment record, an Id of zero or less, or empty content all give 0.
        If String.IsNullOrEmpty(content) Then Return 0

        Dim xDoc As New XmlDocument()
        xDoc.LoadXml(content)

        ' Reads the children of the first child of the document's second top-level node, for
        ' example the root element after an XML declaration.
        For Each xmlNodo As XmlNode In xDoc.ChildNodes(1).ChildNodes(0).ChildNodes
            ' The name is matched case-insensitively by lowercasing, and the first match's text is
            ' returned as an Integer.
            If xmlNodo.Name.ToLower = "codigoautomatico" Then
                Return Integer.Parse(xmlNodo.InnerText)
            End If
        Next

        Return 0
    End Function

End Class
