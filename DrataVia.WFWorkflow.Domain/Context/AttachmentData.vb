' Resolves a value from a workflow item's attachment: either a download link or URL for its stored
' file, or a value read from its XML content by a path expression and typed by the activity
' template's attachment format. ReadAttachmentValue first checks a context store under a key built
' from all its inputs, then asks GetItemAttachment for the attachment, which keeps its own entry
' in the same store. GetContextInfo and SaveContextInfo share that store: HttpContext.Items during
' a web request, otherwise SaveToCache/GetFromCache. WriteTraceInfo sends every trace line either
' to the request trace or to a debug event.
Imports DrataVia.Library.CacheManagement
Imports System.Web
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain.Tools
Imports DrataVia.ValdaRex.PortalCore.Handlers
Imports DrataVia.Providers
Imports DrataVia.Monitoring
Imports System.Xml
Imports DrataVia.ValdaRex.Management

Namespace Context
    Public Module AttachmentData
        ''' <summary>
        ''' Returns Nothing when the item or attachment is missing or any step throws. A link or URL
        ''' request returns a string. Otherwise it returns text, a Long, a Double or a Date,
        ''' depending on the template's type code for the path.
        ''' </summary>
        Friend Function ReadAttachmentValue(itemWorkflowId As Integer, atvIdentifier As String, subprocessId As Integer, searchXPath As String, clientActivityId As Integer) As Object

            ' The key holds every input, so a call with item 5, identifier "A", subprocess 0 and
            ' client activity 3 gets its own entry ("ReadAttachmentValue.5.A.0[3]" followed by the
            ' cleared path).
            Dim attachmentValue As String = String.Format("ReadAttachmentValue.{0}.{1}.{2}[{3}]{4}", itemWorkflowId, atvIdentifier, subprocessId, clientActivityId, Library.Text.ClearString(searchXPath))

            Dim newVal As Object = Nothing

            Try

                WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] VALOR ANEXO[{attachmentValue}]")

                ' On a hit the Finally block still runs and saves the value again. Inside a
                ' request, Items.Add then throws on the existing key, and SaveContextInfo catches
                ' that and traces it, so the first stored value stays.
                newVal = GetContextInfo(attachmentValue)
                If newVal IsNot Nothing Then
                    WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] CACHED VALUE [{attachmentValue}/{newVal}]")
                    Return newVal
                End If


                ' A null searchXPath throws inside GetItemAttachment when ToLower is called on it.
                ' The Catch below handles this and Nothing is returned.
                Dim currentAttachment As IWAnexo = GetItemAttachment(itemWorkflowId, subprocessId, atvIdentifier, searchXPath, clientActivityId)

                ' Nothing here means the Finally block traces "VALUE NOT FOUND" and stores
                ' nothing, so the next call looks the attachment up again.
                If currentAttachment Is Nothing Then Return Nothing

                Dim action As String

                ' The match ignores case, so "DownloadLink" and "DOWNLOADLINK" also take this
                ' branch.
                If (searchXPath.ToLower() = "downloadlink") Then

                    ' An attachment with no stored file name has nothing to download, so an empty
                    ' string is returned instead of a link.
                    If String.IsNullOrWhiteSpace(currentAttachment.NomeArquivo) Then

                        Return String.Empty

                    Else
                        ' The same origin GUID goes both to GetLink and into the source context,
                        ' so the link and its context agree.
                        Dim moduleOrigin As Guid = Listagens.Anexos.GetOriginModuleGuid(currentAttachment.AtividadeId)

                        ' The href and the download name are attribute-encoded and the visible
                        ' text is HTML-encoded, so quotes or angle brackets in the attachment name
                        ' cannot break the markup.
                        Return String.Format("<a href=""{0}"" target=""_blank"" download=""{1}"">{2}</a>", _
                                         HttpUtility.HtmlAttributeEncode(DownloadHandler.GetLink(Tools.Dados.GetItemPath(itemWorkflowId, False) & currentAttachment.NomeArquivo, _
                                                                 moduleOrigin, New FileDownloadSourceContext() With {
                                                                  .ProcessId = currentAttachment.ProcessoId,
                                                                   .ActivityId = currentAttachment.AtividadeId,
                                                                    .ItemId = itemWorkflowId,
                                                                     .OriginModuleGuid = moduleOrigin},
                                                                    Tools.Dados.GetDownloadExpireDate(),
                                                                    currentAttachment.ListaAcesso)),
                                                                    HttpUtility.HtmlAttributeEncode(currentAttachment.Nome),
                                                                    HttpUtility.HtmlEncode(currentAttachment.Nome))

                    End If

                ElseIf searchXPath.ToLower() = "downloadurl" Then

                    If String.IsNullOrWhiteSpace(currentAttachment.NomeArquivo) Then

                        Return String.Empty

                    Else

                        Dim moduleOrigin As Guid = Listagens.Anexos.GetOriginModuleGuid(currentAttachment.AtividadeId)
                        ' RelativeOrAbsolute lets SiteURL be either form without throwing when the
                        ' Uri is constructed.
                        Dim baseUri As New Uri(Settings.Request.SiteURL,
                                               UriKind.RelativeOrAbsolute)

                        ' The second argument is already prefixed with SiteURL. When that string
                        ' is absolute, the combined Uri resolves to it rather than to a path under
                        ' baseUri.
                        Return New Uri(baseUri,
                                       (Settings.Request.SiteURL &
                                       DownloadHandler.GetLink(Tools.Dados.GetItemPath(itemWorkflowId, False) &
                                                               currentAttachment.NomeArquivo,
                                                               moduleOrigin,
                                                               New FileDownloadSourceContext() With {
                                                                .ProcessId = currentAttachment.ProcessoId,
                                                                 .ActivityId = currentAttachment.AtividadeId,
                                                                  .ItemId = itemWorkflowId,
                                                                   .OriginModuleGuid = moduleOrigin},
                                                                  Tools.Dados.GetDownloadExpireDate(),
                                                                  currentAttachment.ListaAcesso))).ToString

                    End If


                Else

                    '1. First check if we already have the content of the attachment in the database
                    Dim vDoc As New XmlDocument
                    ' The action is the type code from the template format. "N" is handled as
                    ' numeric and "D" as a date. Any other code, including the "S" fallback, is
                    ' treated as text.
                    action = Nothing

                    ' Bare ampersands would make LoadXml fail, so they are swapped for a
                    ' placeholder and restored just before returning. File-loaded content gets no
                    ' such swap.
                    If Not String.IsNullOrWhiteSpace(currentAttachment.Content) Then
                        'Attachment value is stored in the database

                        vDoc.LoadXml(currentAttachment.Content.Replace("&", "#ampersand#"))

                        WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] LOAD CONTENT {currentAttachment.Content}")

                    Else
                        'Attachment value is stored in a file

                        vDoc.Load(Tools.Dados.GetItemPath(itemWorkflowId, True) & currentAttachment.NomeArquivo)

                    End If


                    ' The activity template supplies the attachment format, which decides how the
                    ' found value is typed.
                    Dim act As Objects.Atividade = Atividade.GetInfo(currentAttachment.AtividadeId)

                    Dim attachmentInfo As AtividadeAnexo

                    If act IsNot Nothing AndAlso
                       act.Anexos IsNot Nothing AndAlso
                       act.Anexos IsNot Nothing AndAlso
                       act.Anexos.Count > 0 Then
                        'Load information from the attachment of the template

                        attachmentInfo = (From a As AtividadeAnexo In act.Anexos Where a.AliasAnexo.Equals(atvIdentifier, StringComparison.InvariantCultureIgnoreCase) Select a).FirstOrDefault

                        ' Fallback order: first an alias match ignoring case, then an entry with a
                        ' blank alias, then the first entry. Because Count > 0, the last step
                        ' always finds one.
                        If attachmentInfo Is Nothing Then attachmentInfo = (From a As AtividadeAnexo In act.Anexos Where String.IsNullOrWhiteSpace(a.AliasAnexo) Select a).FirstOrDefault

                        If attachmentInfo Is Nothing Then attachmentInfo = (From a As AtividadeAnexo In act.Anexos Select a).FirstOrDefault

                        If Not String.IsNullOrWhiteSpace(attachmentInfo.FormatoAnexo) Then

                            Dim formatViewDoc As New XmlDocument
                            ' The format is XML whose first element's children each carry
                            ' "sourcepath" and "type" attributes. A child without "sourcepath"
                            ' throws, which ends in the Catch and a Nothing result.
                            formatViewDoc.LoadXml(attachmentInfo.FormatoAnexo)

                            Dim currentNode As XmlNode =
                                (From n As Object In formatViewDoc.ChildNodes(0).ChildNodes
                                 Where DirectCast(n, XmlNode).Attributes("sourcepath").Value = searchXPath
                                 Select n).FirstOrDefault


                            ' The sourcepath must equal searchXPath exactly, including case,
                            ' before its type is used.
                            If currentNode Is Nothing Then
                                'Keep current datatype
                                action = "S" 'Ignore
                            Else
                                action = currentNode.Attributes("type").Value
                            End If


                        Else
                            action = "S"
                        End If


                    Else
                        action = "S"

                    End If

                    WriteTraceInfo($"DATATYPE: {action}")

                    ' Path shorthand: "::" becomes a step and "%%" an attribute step. For example,
                    ' "Form::Field%%VALUE" becomes "Form/Field/@VALUE".
                    Dim xpathSearch As String = searchXPath.Replace("::", "/")
                    xpathSearch = xpathSearch.Replace("%%", "/@")


                    Dim indexSearch As Integer = 0

                    ' When the first child is the XML declaration, the real root element is the
                    ' second child.
                    If vDoc.ChildNodes(indexSearch).Name.ToString.ToLower = "xml" Then indexSearch = 1


                    ' The first step is replaced with the document's actual root name. With root
                    ' "Dados", "Form/Field/@VALUE" becomes "Dados/Field/@VALUE". A path without
                    ' "/" is left unchanged.
                    If xpathSearch.IndexOf("/") > -1 Then xpathSearch = vDoc.ChildNodes(indexSearch).Name & xpathSearch.Substring(xpathSearch.IndexOf("/"), xpathSearch.Length - xpathSearch.IndexOf("/"))

                    WriteTraceInfo($"SEARCHSTRING: {xpathSearch}")

                    Dim nodes As XPath.XPathNodeIterator = vDoc.CreateNavigator().Select(xpathSearch)

                    ' Retrying without "@" lets a value stored as a child element match too, e.g.
                    ' "Dados/Field/VALUE".
                    If nodes.Count = 0 Then nodes = vDoc.CreateNavigator().Select(xpathSearch.Replace("@", ""))

                    ' xpathSearch still holds the "@" form here. Dropping the last step,
                    ' "Dados/Field/@VALUE" becomes "Dados/Field", and the element's own text is
                    ' used.
                    If nodes.Count = 0 AndAlso xpathSearch.EndsWith("@VALUE") Then

                        xpathSearch = xpathSearch.Substring(0, xpathSearch.LastIndexOf("/"))

                        nodes = vDoc.CreateNavigator().Select(xpathSearch)

                    End If


                    Dim multipleValues As Boolean = False

                    ' Several matches are always joined as text, because a number or date cannot
                    ' hold a list.
                    If nodes.Count > 1 Then

                        'Force action 'S'

                        action = "S"

                        multipleValues = True

                    End If

                    While nodes.MoveNext

                        Dim rawVal As String = nodes.Current.Value

                        ' Values with this prefix are passed through Library.Encryption.Decrypt
                        ' before typing.
                        If rawVal.ToString.StartsWith("!@9!") Then rawVal = Library.Encryption.Decrypt(rawVal.ToString)


                        Select Case action
                            ' Each node overwrites newVal in the numeric and date cases. That can
                            ' only happen for a single match, since more than one forces "S".
                            Case "N"

                                If IsNumeric(rawVal) Then

                                    If IsNumeric(rawVal) = False Then

                                        newVal = 0

                                    Else
                                        Try
                                            ' Mod on the string relies on implicit conversion.
                                            ' "12.5" yields a Double. "12.0" has no fraction but
                                            ' contains a separator, so it stays the string "12.0".
                                            ' "12" yields the Long 12. A conversion failure gives
                                            ' 0.
                                            If rawVal Mod 1 <> 0 Then
                                                newVal = CDbl(rawVal)
                                            ElseIf rawVal.Contains(",") OrElse rawVal.Contains(".") Then
                                                newVal = rawVal
                                            Else
                                                newVal = CLng(rawVal)
                                            End If
                                        Catch ex As Exception
                                            newVal = 0
                                        End Try
                                    End If
                                Else
                                    newVal = 0
                                End If

                            Case "D"

                                ' A value that is not a date leaves newVal unset, and it later
                                ' becomes an empty string.
                                If IsDate(rawVal) Then
                                    newVal = CDate(rawVal)
                                End If

                            Case Else
                                ' o tipo do objeto a ser adicionado para a coleção depende a ser adicionado no retorno 
                                Dim displayValue As String = If(multipleValues, HttpUtility.HtmlEncode(rawVal), rawVal)

                                ' In a list, an empty entry becomes "&nbsp;", so it still takes up
                                ' a line instead of being dropped.
                                If multipleValues AndAlso String.IsNullOrEmpty(displayValue) Then displayValue = "&nbsp;"

                                ' With values "a", "" and "b" across three matches, the result is
                                ' "a<br />&nbsp;<br />b". Blank entries are dropped only for
                                ' single values after the first, which cannot occur.
                                If String.IsNullOrWhiteSpace(newVal) Then
                                    'primeiro item a ser adicionado... seta o valor
                                    newVal = displayValue
                                Else

                                    'não é o primeiro item na collection... incrementa

                                    'descartar valores nulos apenas se não for o primeiro

                                    If Not String.IsNullOrWhiteSpace(displayValue) Then

                                        newVal = $"{newVal}<br />{displayValue}"

                                    End If

                                End If

                        End Select

                    End While

                    ' An empty string is not Nothing, so a path that matched nothing is still
                    ' cached by the Finally block.
                    If newVal Is Nothing Then newVal = String.Empty

                    ' Only a list that really was joined gets the "childitems" span wrapper. A
                    ' single value is left bare.
                    If nodes.Count > 1 AndAlso
                       newVal.ToString.Contains("<br />") Then

                        newVal = $"<span class=""childitems"">{newVal}</span>"

                    End If

                    ' This restores the ampersands swapped out before LoadXml, including inside
                    ' HTML-encoded list entries.
                    newVal = newVal?.ToString()?.Replace("#ampersand#", "&")
                    Return newVal
                End If


            Catch ex As Exception
                ' The error is raised as an event and Nothing is returned. The Finally block then
                ' stores nothing, so a later call tries again.
                Events.Raise(EventTypes.Error, "ReadAttachmentValue", ex.ToString, EventCodes.ERRDEVL, Nothing)
                newVal = Nothing
                Return newVal

            Finally

                ' Every non-Nothing result is stored under the full key, so later calls in the
                ' same request, or in the same cache when there is no request, skip the lookup.
                If newVal Is Nothing Then
                    WriteTraceInfo($"VALUE NOT FOUND : {attachmentValue}")
                Else
                    WriteTraceInfo($"RETURN VALUE: {attachmentValue} : {newVal}")
                    SaveContextInfo(attachmentValue, newVal)
                End If


            End Try

        End Function

        ''' <summary>
        ''' The flag is passed on as "Not saveFile" and is part of the key, so link/URL requests and
        ''' value requests for the same attachment are cached and loaded separately.
        ''' </summary>
        Friend Function GetItemAttachment(itemWorkflowId As Integer, subProcessId As Integer, atvIdentifier As String, searchXPath As String, clientActivityId As Integer) As IWAnexo

            Dim saveFile As Boolean = (searchXPath.ToLower() = "downloadlink" OrElse searchXPath.ToLower() = "downloadurl")

            Dim attachmentKey As String = $"Lorvavex.FileAttachmentRead.{itemWorkflowId}.{subProcessId}.{atvIdentifier}.{saveFile}[{clientActivityId}]"

            Dim contextAttachment As Object = GetContextInfo(attachmentKey)

            If contextAttachment IsNot Nothing Then

                WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] ATTACHMENT READ FROM CACHE ({attachmentKey})")

                Return contextAttachment

            End If

            Dim currentAttachment As IWAnexo


            Dim item As IWItemWorkflow = ItemWorkflow.GetInfo(itemWorkflowId, Nothing)

            ' A missing item returns Nothing without caching, so the lookup runs again on the next
            ' call.
            If item Is Nothing Then Return Nothing

            Dim EmFinalizado As Boolean = item.DataFim.HasValue


            WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] LOAD ATTACHMENT [{atvIdentifier}]")

            ' A finished item (DataFim set) reads from AnexoFinalizado. An active item reads from
            ' AnexoItem, with the same arguments.
            If EmFinalizado Then
                currentAttachment = AnexoFinalizado.GetInfo(itemWorkflowId, atvIdentifier, subProcessId, Not saveFile, True)
            Else
                currentAttachment = AnexoItem.GetInfo(itemWorkflowId, atvIdentifier, subProcessId, Not saveFile, True)
            End If


            If currentAttachment IsNot Nothing Then
                WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] ATTACHMENT FOUND")
                ' Only found attachments are stored. Misses are looked up again on every call.
                SaveContextInfo(attachmentKey, currentAttachment)
            Else
                WriteTraceInfo($"ReadAttachmentValue ID[{itemWorkflowId}] ATTACHMENT NOT FOUND")
            End If


            Return currentAttachment

        End Function


        ''' <summary>
        ''' Errors are traced and swallowed, so a failed save never changes the caller's result.
        ''' </summary>
        Private Sub SaveContextInfo(cacheKey As String, info As Object)

            Try

                ' The setting defaults to True when absent. When it is disabled nothing is stored,
                ' but GetContextInfo still reads, so existing entries can still be returned.
                If Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.Workflow.ContextDataCacheEnabled",
                                                       True) Then
                    Return
                End If


                ' Inside a request, entries live only in HttpContext.Items for that request.
                ' Outside one, SaveToCache receives 60 and Nothing.
                If HttpContext.Current Is Nothing Then
                    SaveToCache(cacheKey, info, 60, Nothing)
                Else
                    ' Add throws if the key already exists. The Catch below traces this, and the
                    ' earlier entry stays.
                    HttpContext.Current.Items.Add(cacheKey, info)
                End If

            Catch ex As Exception
                WriteTraceInfo("SAVECONTEXT:" & ex.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Reads from the same store SaveContextInfo writes to. Any failure is traced and returns
        ''' Nothing, which callers treat as a miss.
        ''' </summary>
        Private Function GetContextInfo(cacheKey As String) As Object

            Try
                If HttpContext.Current Is Nothing Then
                    Return GetFromCache(cacheKey)

                ElseIf HttpContext.Current.Items Is Nothing Then

                    Return Nothing

                Else
                    Return HttpContext.Current.Items(cacheKey)

                End If


            Catch ex As Exception

                WriteTraceInfo("GETCONTEXT:" & ex.ToString)
                Return Nothing

            End Try

        End Function


        Public Sub WriteTraceInfo(Mensagem As String)

            ' Outside a request, or without a request trace, the message becomes a Debug event
            ' with code ERRDEVL. Otherwise it is written to the request trace under
            ' "Lorvavex.EXEC".
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Trace Is Nothing Then
                Events.Raise(EventTypes.Debug, "Lorvavex.EXEC", Mensagem, EventCodes.ERRDEVL, Nothing)
            Else
                HttpContext.Current.Trace.Write("Lorvavex.EXEC", Mensagem)
            End If


        End Sub

    End Module
End Namespace
