' Builds Alvitix form definitions for workflow activities and stores submitted form data back into
' the workflow. GetFormDefinition and SaveFormData both call CreateLorvavexContext first, which
' places the current user and an ItemParametro into the per-request HttpContext items. A
' submission reaches SaveFormData through either ProcessFormReturn or ExecOfflineSync.
' SaveFormData turns uploaded file fields into item attachments, saves the record, links it to the
' workflow item through a FormItemWorkflow row, attaches an XML copy of the record and deletes
' pending offline forms. ProcessFormReturn then picks workflow exits from the pressed button,
' while ExecOfflineSync runs the workflow and depends on a thread-static flag that its completion
' handler sets.
Imports System.Data
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DrataVia.Api
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Services
Imports SELVILOR.Alvitix.Lorvavex.Objects
Imports SELVILOR.Alvitix.Lorvavex.Services
Imports FNExecution = SELVILOR.Alvitix.Services.Execution
Imports FNForms = SELVILOR.Alvitix.Services.Management.FormInfo
Imports NZManagement = SELVILOR.Alvitix.Lorvavex.Management
Imports WFObjects = DrataVia.WFWorkflow.Objects
Imports WFServices = DrataVia.WFWorkflow.Services

Namespace Services
''' <summary>
''' Module-level state; the run flag below is held per thread rather than shared by every call.
''' </summary>
Public Module LorvavexForm
    ''' <summary>
    ''' Shape of an uploaded file value inside the submitted "data" object, filled by
    ''' JToken.ToObject in ProcessFileUploads; this code reads only Name and Content.
    ''' </summary>
    Private Class AlvitixFileUploadInfo
        Public Property Name As String
        Public Property Type As String
        Public Property Content As String
        Public Property Url As String

    End Class

    ''' <summary>
    ''' ExecOfflineSync resets this flag and checks it after running the workflow, and only
    ''' ProcessamentoFinalizado sets it to True. Because it is thread-static, the check sees True
    ''' only if the handler ran on the thread that called ExecWorkflow.
    ''' </summary>
    <ThreadStatic>
    Private _execCompleteOK As Boolean

    ''' <summary>
    ''' The activity alias is the form's table name passed through ClearString, and it is used as
    ''' the alias of the form's XML attachment.
    ''' </summary>
    Public Function GetActivityAlias(formInfo As SELVILOR.Alvitix.Objects.Form) As String

        Return DrataVia.Library.Text.ClearString(formInfo.TableName)

    End Function

    ''' <summary>
    ''' Upload attachments get the activity alias plus "_" and the field name, so each file field
    ''' has its own alias, distinct from the form's XML attachment.
    ''' </summary>
    Friend Function GetAttachmentAlias(formInfo As SELVILOR.Alvitix.Objects.Form, fieldname As String) As String

        Return $"{GetActivityAlias(formInfo)}_{fieldname}"

    End Function


    ''' <summary>
    ''' Formats a button caption and value, for example "Approve" and "1" give "Approve [1]".
    ''' </summary>
    Public Function GetTriggerButtonValue(fieldTitle As String, fieldValue As String) As String

        Return $"{fieldTitle} [{fieldValue}]"

    End Function

    ''' <summary>
    ''' When showEmpty is False and an item workflow is given, the definition is filled from the
    ''' item's most recent saved record; otherwise formPkId stays 0 and the fields come back
    ''' unfilled.
    ''' </summary>
    Public Function GetFormDefinition(activityId As Integer, formGuid As String, dataSources As IEnumerable(Of DataSourceInfo), Optional itemWorkflowId As Integer = 0, Optional stepItemId As Integer = 0, Optional itemProcessId As Integer = 0, Optional processId As Integer = 0, Optional showEmpty As Boolean = False) As ApiFormDefinition
        'Modificação ID 204274


        Dim formInfo = FNForms.GetInfobyGuid(formGuid)
        ' Zero means no existing record, so GetFormFields is asked for an empty form.
        Dim formPkId As Integer = 0
        Dim formFields As IEnumerable(Of FormField)

        ' A caller that knows only the step item gets the process item from it, so the context and
        ' the out-of-range URL below can use it.
        If itemProcessId = 0 And stepItemId > 0 Then
            Dim stepItemInfo As WFObjects.EtapaItem = WFServices.ItemProcesso.EtapaItem.GetInfo(stepItemId, Nothing)
            If stepItemInfo IsNot Nothing Then
                itemProcessId = stepItemInfo.ItemProcessoId
            End If
        End If

        ' Must run before the fields are read, since it fills the request items for the current
        ' user, activity and item.
        CreateLorvavexContext(itemWorkflowId, itemProcessId, processId, activityId, stepItemId)

        If Not showEmpty Then
            If itemWorkflowId > 0 Then
                ' With several records for the same item and table, the last one listed is taken.
                Dim itemWorkflowForm As FormItemWorkflow = NZManagement.FormItemWorkflow.List(itemWorkflowId, formInfo.TableName).LastOrDefault
                If itemWorkflowForm IsNot Nothing Then formPkId = itemWorkflowForm.FormPkId
            End If
        End If

        formFields = FNExecution.GetFormFields(formGuid, formPkId)

        ' Add entrada_ and saida_ Fields
        AddDefaultValues(formFields)

        If Not formFields Is Nothing Then
            ' The URL needs a real form, process item and activity; if any of them is 0,
            ' LocationField.RangeURL is left as GetFormFields returned it.
            If formInfo.Id > 0 AndAlso itemProcessId > 0 AndAlso activityId > 0 Then
                Dim outOfRangeUrl As String = ZallavanAppLoader.ApiUrl(String.Format("alvitix/forms/{0}/process-items/{1}/activities/{2}/outofrange/", formInfo.Id, itemProcessId, activityId))
                For Each field In formFields
                    If TypeOf field Is LocationField Then
                        DirectCast(field, LocationField).RangeURL = outOfRangeUrl
                    End If
                Next

            End If
        End If


        ' GetDataSources returns Nothing when there is no item workflow or no mapped source, and
        ' LoadDataSources then receives Nothing.
        FNExecution.LoadDataSources(formFields, GetDataSources(itemWorkflowId, dataSources), False)
        Dim sourcesUrl As String = String.Empty
        ' The sources URL is only built for an existing item and stays empty for a blank form.
        If itemWorkflowId > 0 Then
            sourcesUrl = ZallavanAppLoader.ApiUrl($"alvitix/forms/{formInfo.Id}/items/{itemWorkflowId}/sources/")
        End If

        Return FNExecution.GetFormDefinition(formInfo.Id, formFields, sourcesUrl)

    End Function

    ''' <summary>
    ''' Reads each mapped source from an XML attachment on the item and returns its table keyed by
    ''' DataSourceId. A duplicate DataSourceId makes Dictionary.Add throw, and sources with no
    ''' attachment, blank content or no tables are left out.
    ''' </summary>
    Friend Function GetDataSources(itemWorkflowId As Integer, dataSources As IEnumerable(Of DataSourceInfo)) As Dictionary(Of Integer, DataTable)
        If itemWorkflowId = 0 OrElse dataSources Is Nothing OrElse dataSources.Count = 0 Then Return Nothing

        Dim result As New Dictionary(Of Integer, DataTable)
        For Each source In dataSources
            Dim attachment As IWAnexo
            ' A numeric identifier such as "12" is looked up as an attachment id, and any other
            ' text is looked up by name through the string overload.
            If IsNumeric(source.SourceIdentifier) Then
                attachment = WFServices.ItemWorkflow.Anexo.GetItemAttachment(itemWorkflowId, CInt(source.SourceIdentifier), True)
            Else
                attachment = WFServices.ItemWorkflow.Anexo.GetItemAttachment(itemWorkflowId, source.SourceIdentifier, True)
            End If
            If Not attachment Is Nothing Then
                If Not String.IsNullOrWhiteSpace(attachment.Content) Then
                    Using stringReader As New IO.StringReader(attachment.Content)
                        Dim ds As New DataSet()
                        ds.ReadXml(stringReader)
                        ' A single table is taken as it is. With several tables, the second one
                        ' (index 1) is used; for example, tables "root" and "row" give "row".
                        If ds.Tables.Count = 1 Then
                            'first column content
                            result.Add(source.DataSourceId, ds.Tables(0))
                        ElseIf ds.Tables.Count > 1 Then
                            result.Add(source.DataSourceId, ds.Tables(1))
                        End If
                    End Using
                End If
            End If
        Next

        Return result
    End Function

    Private Sub AddDefaultValues(formFields As IEnumerable(Of FormField))
    End Sub

    ''' <summary>
    ''' Saves first and then picks exits, so the record exists before the workflow moves on.
    ''' stepItemId must refer to an existing step item, because stepItem is read without a Nothing
    ''' check.
    ''' </summary>
    Public Function ProcessFormReturn(activityId As Integer, stepItemId As Integer, execData As JObject) As IEnumerable(Of Integer)

        Dim activityInfo = NZManagement.FormProcessConfig.GetInfo(activityId)
        Dim stepItem As WFObjects.EtapaItem = WFServices.ItemProcesso.EtapaItem.GetInfo(stepItemId, Nothing)
        ' The form id, the multiple flag and the access list come from the activity's form
        ' configuration. The sub-process comes from the step item.
        SaveFormData(activityInfo.FormId, stepItem.ItemProcessoId, activityInfo.IsMultiple, execData, activityId, activityInfo.AccessList, stepItem.Id, stepItem.SubProcessId)

        ' Nothing means no specific exit was chosen, either because OK was pressed or because no
        ' exit matched.
        Return GetActivityExits(activityId, execData)

    End Function

    Friend Sub CreateLorvavexAttachment(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, formItemInfo As DBBaseObject)
        ' Turns the loaded record into XML with GetXMLData and passes it to the overload that
        ' stores it as the attachment content.
        CreateLorvavexAttachment(activityId, formId, subProcessId, itemProcessInfo, accessList, formInfo, FNExecution.GetXMLData(formId, formItemInfo))

    End Sub

    ''' <summary>
    ''' Creates one form-XML attachment on the item. Its description is the "ninkimform" glossary
    ''' text with the form title filled in, and it is owned by the current user.
    ''' </summary>
    Friend Sub CreateLorvavexAttachment(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, attachment As String)
        Dim anexoInfo As New AnexoItem

        With anexoInfo
            .AliasAtiv = GetActivityAlias(formInfo)
            .AtividadeId = activityId
            .Ativo = True
            .Content = attachment
            .Descricao = String.Format(NZManagement.MngGlossary.GetText("ninkimform"), formInfo.Title)
            .SubProcessId = subProcessId
            .Inclusao = Now
            .Item = itemProcessInfo.Item
            .ListaAcesso = accessList
            .Modulo = NZManagement.MngGlossary.GetText("mobileform")
            .Nome = formInfo.Title
            .ProcessoId = itemProcessInfo.ProcessoId
            .TipoAnexo = Constantes.TipoAnexo.eTipoAnexoFormXml
            .UserId = UserInfoManager.CurrentUser.Id

        End With
        WFServices.ItemWorkflow.Anexo.Create(anexoInfo)

    End Sub

    ''' <summary>
    ''' The attachment record is created before the final file name is known, because that name
    ''' includes the new attachment's Id. It returns the virtual path of the file inside the item's
    ''' folder.
    ''' </summary>
    Private Function CreateAttachmentForFormUploadedFile(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, fieldname As String, fieldTitle As String, filename As String) As String

        ' Removes any directory part the client sent, so "C:\tmp\photo.jpg" becomes "photo.jpg".
        filename = IO.Path.GetFileName(filename)
        Dim anexoInfo As New AnexoItem() With {
            .AliasAtiv = GetAttachmentAlias(formInfo, fieldname),
            .AtividadeId = activityId,
            .Ativo = True,
            .Descricao = String.Format(NZManagement.MngGlossary.GetText("ninkimattachment"), filename, fieldTitle, formInfo.Title),
            .SubProcessId = subProcessId,
            .Inclusao = Now,
            .Item = itemProcessInfo.Item,
            .ListaAcesso = accessList,
            .Modulo = NZManagement.MngGlossary.GetText("mobileform"),
            .Nome = filename,
            .NomeArquivo = filename,
            .Content = String.Empty,
            .ProcessoId = itemProcessInfo.ProcessoId,
            .TipoAnexo = Constantes.TipoAnexo.eTipoAnexoArquivo,
            .UserId = UserInfoManager.CurrentUser.Id
        }

        ' The Id read on the next lines is taken from anexoInfo after Create, and Update then
        ' stores the renamed file name.
        WFServices.ItemWorkflow.Anexo.Create(anexoInfo)

        'We change the file name, to be similar to the other attachments.
        filename = String.Format("{0}_{1}{2}", IO.Path.GetFileNameWithoutExtension(filename), anexoInfo.Id, IO.Path.GetExtension(filename))
        anexoInfo.NomeArquivo = filename
        WFServices.ItemWorkflow.Anexo.Update(anexoInfo)
        ' For example, "photo.jpg" with attachment Id 57 becomes "photo_57.jpg" inside the item's
        ' path.
        Return IO.Path.Combine(WFServices.ItemWorkflow.GetItemPath(itemProcessInfo.Item.Id, False), filename)

    End Function

    ''' <summary>
    ''' Moves a file that is already on the server from its virtual path into the item folder. The
    ''' new virtual path is returned even when the folder could not be created and nothing was
    ''' moved.
    ''' </summary>
    Friend Function AddFormUploadedFileAsLorvavexAttachment(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, fieldname As String, title As String, originalfile As String) As String
        Dim filename As String = CreateAttachmentForFormUploadedFile(activityId, formId, subProcessId, itemProcessInfo, accessList, formInfo, fieldname, title, originalfile)
        originalfile = System.Web.Hosting.HostingEnvironment.MapPath(originalfile)
        Dim newfile As String = System.Web.Hosting.HostingEnvironment.MapPath(filename)
        If DrataVia.Library.Folders.Create(IO.Path.GetDirectoryName(newfile), Nothing) Then
            IO.File.Move(originalfile, newfile)
        End If
        Return filename

    End Function

    ''' <summary>
    ''' Writes an in-memory upload into the item folder. A Nothing stream returns Nothing without
    ''' creating an attachment, and ProcessFileUploads then removes the field.
    ''' </summary>
    Private Function AddFormUploadedFileAsLorvavexAttachment(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, fieldname As String, title As String, filename As String, filestream As IO.Stream) As String
        If Not filestream Is Nothing Then
            filename = CreateAttachmentForFormUploadedFile(activityId, formId, subProcessId, itemProcessInfo, accessList, formInfo, fieldname, title, filename)
            Dim newfile As String = System.Web.Hosting.HostingEnvironment.MapPath(filename)
            ' The attachment record already exists at this point, so a failed folder creation
            ' leaves a record with no file behind it while still returning its path.
            If DrataVia.Library.Folders.Create(IO.Path.GetDirectoryName(newfile), Nothing) Then
                'rewind filestream
                filestream.Seek(0, System.IO.SeekOrigin.Begin)
                'save to destination file
                Using destinationFile As IO.FileStream = IO.File.Create(newfile)
                    filestream.CopyTo(destinationFile)
                End Using
            End If
            Return filename
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' execData must hold a "trigger" entry naming a field, and a "data" object containing that
    ''' field; a missing key throws KeyNotFoundException.
    ''' </summary>
    Private Function GetActivityExits(activityId As Integer, execData As JObject) As IEnumerable(Of Integer)

        Dim response As Dictionary(Of String, Object) = execData.ToObject(Of Dictionary(Of String, Object))()

        Dim triggerFieldName As String = response("trigger")
        Dim dataa As Dictionary(Of String, Object) = CType(response("data"), JObject).ToObject(Of Dictionary(Of String, Object))()

        Dim triggerValue As String = dataa(triggerFieldName)

        ' The plain OK button selects no exit, so the workflow's default routing decides.
        If triggerValue = Defaults.OKButtonValue Then Return Nothing

        Dim allExits = WFServices.Processo.Configuration.Atividade.ListSaidas(activityId)
        ' Exits match by exact value. For example, exits 3 and 7 both with Valor "Reject" and the
        ' trigger value "Reject" give {3, 7}.
        Dim selectedExits = allExits.Where(Function(e) e.Valor = triggerValue)

        If selectedExits.Select(Function(e) e).Any Then
            Dim exits As New List(Of Integer)
            exits.AddRange(allExits.Where(Function(e) e.Valor = triggerValue).Select(Function(e) e.Id))
            Return exits
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' A missing offline record means the item was already handled, because SaveFormData deletes
    ''' the offline forms it has processed. The sync is then logged and skipped instead of being
    ''' saved twice.
    ''' </summary>
    Public Sub ExecOfflineSync(offlineId As Integer, execData As JObject)
        Dim offlineFormInfo As OfflineForm = NZManagement.OfflineForm.GetInfo(offlineId)
        If offlineFormInfo Is Nothing Then
            Events.Raise(EventTypes.INF, "MobileOfflineSync", $"Item already processed. Execution Skipped : Id:{offlineId} / Data: {execData.ToString}", EventCodes.OfflineFormAlreadyProcessed, Nothing)
        Else
            Dim offlineFormConfig As OfflineFormConfig = NZManagement.OfflineFormConfig.GetInfo(offlineFormInfo.ActivityId)
            ' Offline saves always update the single record for the item, with no step item or
            ' sub-process, and they use the access list from the offline configuration.
            SaveFormData(offlineFormInfo.FormId, offlineFormInfo.ItemProcessId, False, execData, offlineFormInfo.ActivityId, offlineFormConfig.AccessList, 0, 0)

            Dim wfManager As New DrataVia.WFWorkflow.Services.Manager(UserInfoManager.CurrentUser.Id, Constantes.InterfaceType.Alvitix)
            Dim itemProcess As WFObjects.ItemProcesso = WFServices.ItemProcesso.GetInfo(offlineFormInfo.ItemProcessId)
            ' The item is queued at the configured entry point before ExecWorkflow runs it.
            wfManager.AddItem(itemProcess, offlineFormConfig.EntryPointId)

            AddHandler wfManager.ProcessamentoFinalizado, AddressOf ProcessamentoFinalizado
            ' Reset before every run, so a success left over from an earlier call on this thread
            ' is not counted.
            _execCompleteOK = False
            wfManager.ExecWorkflow()
            ' Throws when the handler never reported a success, which includes a run where every
            ' count is zero.
            If Not _execCompleteOK Then Throw New Exception("Error processing offline sync. The execution cannot be completed!")
        End If

    End Sub

    ''' <summary>
    ''' Parses the workflow's return message into a RetornoProcessamento. Any cancelled, failed or
    ''' interface-failed item throws, and the flag is set only when at least one item succeeded.
    ''' </summary>
    Private Sub ProcessamentoFinalizado(ByVal ReturnMessage As String)
        Dim retorno As RetornoProcessamento = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage), RetornoProcessamento)
        If retorno.CancelledItemCount > 0 OrElse retorno.ErrorItemCount > 0 OrElse retorno.InterfaceErrorItemCount > 0 Then
            Throw New Exception("Error processing offline sync:" & ReturnMessage)
        ElseIf retorno.SuccessItemCount > 0 Then
            _execCompleteOK = True
        End If

    End Sub

    ''' <summary>
    ''' Replaces each attachment field's value in execData("data") with the stored file's virtual
    ''' path, so the record saves a path instead of file content. It changes execData in place.
    ''' </summary>
    Private Sub ProcessFileUploads(activityId As Integer, formId As Integer, subProcessId As Integer, itemProcessInfo As IWItemProcesso, accessList As String, formInfo As SELVILOR.Alvitix.Objects.Form, fields As IEnumerable(Of FormField), execData As JObject)
        If Not fields Is Nothing AndAlso fields.Any Then
            Dim fileFields As AttachmentField() = fields.Where(Function(f) TypeOf (f) Is AttachmentField).Select(Function(f) TryCast(f, AttachmentField)).ToArray
            If Not fileFields Is Nothing AndAlso fileFields.Any Then
                For Each field In fileFields
                    ' Fields with no entry in the submitted data are skipped and keep their
                    ' current stored value.
                    Dim fileUploaded As JToken = execData("data")(field.Name)
                    If Not fileUploaded Is Nothing Then
                        Dim attachment_name As String = Nothing
                        Try
                            Dim fileUploadedInfo As AlvitixFileUploadInfo = fileUploaded.ToObject(Of AlvitixFileUploadInfo)()
                            If Not String.IsNullOrWhiteSpace(fileUploadedInfo?.Name) AndAlso Not String.IsNullOrWhiteSpace(fileUploadedInfo?.Content) Then
                                Dim filename As String = AttachmentField.GetFileName(fileUploadedInfo.Name, field.KeepOriginalName, field.NewFileName, field.Name)
                                Using filestream As IO.Stream = ReadUploadedFile(fileUploadedInfo)
                                    attachment_name = AddFormUploadedFileAsLorvavexAttachment(activityId, formId, subProcessId, itemProcessInfo, accessList, formInfo, field.Name,
                                                                                        field.Title, filename, filestream)
                                End Using
                            End If
                        Catch ex As JsonSerializationException
                            ' A value that cannot be read as an upload object, such as a plain
                            ' string path sent again unchanged, is kept as its text.
                            attachment_name = fileUploaded.ToString
                        Catch ex As Exception
                            Throw
                        End Try
                        ' A blank name or content, or an unreadable file leaves this Nothing, and
                        ' the field is removed from the submitted data.
                        If attachment_name Is Nothing Then
                            DirectCast(execData("data"), JObject).Remove(field.Name)
                        Else
                            execData("data")(field.Name) = attachment_name
                        End If
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns Nothing when the content is empty or no trailing run of allowed characters matches.
    ''' </summary>
    Private Function ReadUploadedFile(info As AlvitixFileUploadInfo) As IO.Stream
        Dim result As IO.Stream = Nothing
        If Not String.IsNullOrEmpty(info?.Content) Then
            ' Takes the trailing run of allowed characters up to the end, so a prefix ending in a
            ' character outside the class is dropped. For example,
            ' "data:image/png;base64,iVBOR..." yields "iVBOR...". The characters '.', '_' and '-'
            ' pass the pattern, but FromBase64String throws on them, and the caller's general
            ' catch then rethrows the error.
            Dim b64Regex As New System.Text.RegularExpressions.Regex("(?i)[a-z0-9/+._-]+={0,3}$")
            Dim content As System.Text.RegularExpressions.Match = b64Regex.Match(info.Content)
            If content.Success Then
                Return New System.IO.MemoryStream(Convert.FromBase64String(content.Value))
            End If
        End If
        Return result

    End Function

    ''' <summary>
    ''' Order matters here. Uploads are replaced by paths before GetLoadedObject reads execData, the
    ''' record is saved before its key is linked and written back, and the XML attachment is built
    ''' last so that it carries the key.
    ''' </summary>
    Private Sub SaveFormData(formId As Integer, itemProcessId As Integer, multipleForm As Boolean, execData As JObject, activityId As Integer, attachmentAccessList As String, stepItemId As Integer, subProcessId As Integer)

        CreateLorvavexContext(0, itemProcessId, 0, activityId, stepItemId)
        Dim dataObject As DBBaseObject
        Dim formInfo As SELVILOR.Alvitix.Objects.Form = FNForms.GetInfo(formId)
        Dim formFields As IEnumerable(Of FormField) = FNForms.GetPublishedFields(formInfo.Id, 0)
        Dim itemProcessInfo As IWItemProcesso = WFServices.ItemProcesso.GetInfo(itemProcessId)

        Dim activityInfo = NZManagement.FormProcessConfig.GetInfo(activityId)

        Dim dataObjectId As Integer = 0
        Dim formItemWorkflowInfo As FormItemWorkflow = Nothing
        ' A single form reuses the item's last saved record, while a multiple form always starts
        ' at 0 and so inserts a new record on each submission.
        If Not multipleForm Then
            formItemWorkflowInfo = NZManagement.FormItemWorkflow.List(itemProcessInfo.Item.Id, formInfo.TableName).LastOrDefault
            If formItemWorkflowInfo IsNot Nothing Then dataObjectId = formItemWorkflowInfo.FormPkId
        End If

        ' Upload attachments use the activity's access list, while the form XML attachment uses
        ' attachmentAccessList from the caller.
        ProcessFileUploads(activityId, formId, subProcessId, itemProcessInfo, activityInfo.AccessList, formInfo, formFields, execData)


        dataObject = FNExecution.GetLoadedObject(formId, dataObjectId, formFields, execData)

        'Update RelatedId from ItemWorkflow
        FNExecution.SetObjectValue(formId, dataObject, Defaults.RelatedIdFieldName.ToUpper, itemProcessInfo.Item.Id)
        If Not (UserInfoManager.CurrentUser Is Nothing) Then
            FNExecution.SetObjectValue(formId, dataObject, Defaults.GetUserIdFieldName(formInfo.CompatibleFormat).ToUpper, UserInfoManager.CurrentUser.Id.ToString)
        End If
        '' Set Default Values
        Dim updatedForms As Integer = 0

        ' Only fields with exactly one data field, and that one hidden, get their non-blank
        ' DefaultValue written, because the values are never submitted by the client.
        For Each newFormField In formFields.Where(Function(f) f.DataFields.Count = 1 AndAlso f.DataFields(0).IsHiddenField).Select(Function(f) f)
            If Not String.IsNullOrWhiteSpace(newFormField.DefaultValue) Then
                FNExecution.SetObjectValue(formId, dataObject, String.Format(newFormField.DataFields(0).FieldFormat, newFormField.Name).ToUpper, newFormField.DefaultValue)
            End If
        Next

        ' Properties whose value is still a placeholder such as "%%NAME%%" are overwritten with
        ' the matching field's DefaultValue after the data sources have been loaded; a placeholder
        ' with no field of that name is left unchanged.
        If dataObject.UpdatedProperties.Where(Function(f) IsContextValue(formId, dataObject, f)).Select(Function(f) f).Any Then
            'check for context vars
            FNExecution.LoadDataSources(formFields, GetDataSources(itemProcessInfo.Item.Id, activityInfo.MappedDataSources), False)
            For Each contextField As String In dataObject.UpdatedProperties.Where(Function(f) IsContextValue(formId, dataObject, f)).Select(Function(f) f)
                Dim formfield As FormField = formFields.Where(Function(j) j.Name.Equals(contextField, StringComparison.InvariantCultureIgnoreCase)).Select(Function(j) j).FirstOrDefault
                If Not formfield Is Nothing Then
                    FNExecution.SetObjectValue(formId, dataObject, contextField, formfield.DefaultValue)
                End If
            Next
        End If
        ' The returned value is treated as the saved record's primary key and is used for the link
        ' row and the attachment below.
        updatedForms = FNExecution.SaveFormData(formId, formInfo.CompatibleFormat, dataObject)


        ' An existing link is updated only when the key changed. Otherwise a new link row ties the
        ' form table and GUID to the item.
        If Not formItemWorkflowInfo Is Nothing Then
            If formItemWorkflowInfo.FormPkId <> updatedForms Then
                formItemWorkflowInfo.FormPkId = updatedForms
                NZManagement.FormItemWorkflow.Update(formItemWorkflowInfo)
            End If
        Else
            formItemWorkflowInfo = New FormItemWorkflow()
            formItemWorkflowInfo.FormAlias = formInfo.TableName
            formItemWorkflowInfo.FormGuid = formInfo.GUID
            formItemWorkflowInfo.FormPkId = updatedForms
            formItemWorkflowInfo.ItemWorkflowId = itemProcessInfo.Item.Id
            NZManagement.FormItemWorkflow.Create(formItemWorkflowInfo)
        End If

        ' Puts the key on the object so the XML attachment built next includes it, even for a
        ' newly inserted record.
        FNExecution.SetObjectValue(formId, dataObject, Defaults.GetPKFieldName(formInfo.CompatibleFormat).ToUpper, updatedForms)

        CreateLorvavexAttachment(activityId, formInfo.Id, subProcessId, itemProcessInfo, attachmentAccessList, formInfo, dataObject)

        ' Removes every pending offline copy of this form for the item, which later makes
        ' ExecOfflineSync skip those copies.
        DeleteOfflineForms(itemProcessInfo.Item.Id, formInfo.TableName)

    End Sub

    ''' <summary>
    ''' True only for a non-blank value starting with "%%" or "%@"; for example,
    ''' "%%LORVAVEX_ITEMID%%" gives True and "50%" gives False.
    ''' </summary>
    Private Function IsContextValue(formId As Integer, formDataObject As DBBaseObject, propertyName As String) As Boolean
        Dim contextValue As Object = FNExecution.GetObjectValue(formId, formDataObject, propertyName)
        If contextValue Is Nothing Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(contextValue) Then
            Return False
        Else
            Dim test As String = CType(contextValue, String)
            Return (test.StartsWith("%%") OrElse test.StartsWith("%@"))
        End If

    End Function

    ''' <summary>
    ''' Lists offline forms by form alias and item workflow id, and deletes each one by its Id.
    ''' </summary>
    Friend Sub DeleteOfflineForms(itemWorkflowId As Integer, formAlias As String)
        Dim offLineForms As IEnumerable(Of OfflineForm) = NZManagement.OfflineForm.List(0, formAlias, 0, itemWorkflowId)
        If Not (offLineForms Is Nothing) AndAlso offLineForms.Count <> 0 Then

            For Each offlineFormId In offLineForms.Select(Function(f) f.Id)
                NZManagement.OfflineForm.Delete(offlineFormId)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Needs a live HttpContext. The "WFUser" entry is added once per request, while "WFLParams" is
    ''' rebuilt on each call on top of the previous parameters.
    ''' </summary>
    Friend Sub CreateLorvavexContext(Optional itemWorkflowId As Integer = 0, Optional itemProcessoId As Integer = 0,
                                 Optional processId As Integer = 0,
                                 Optional activityId As Integer = 0,
                                 Optional stepItemId As Integer = 0)

        If Not UserInfoManager.CurrentUser Is Nothing Then
            If Not HttpContext.Current.Items.Contains("WFUser") Then
                HttpContext.Current.Items.Add("WFUser", UserInfoManager.CurrentUser)
            End If
        End If

        Dim itemParameters As New ItemParametro
        ' The old entry is taken and removed first, so the Add at the end does not fail on a key
        ' that is already there.
        If HttpContext.Current.Items.Contains("WFLParams") Then
            itemParameters = DirectCast(HttpContext.Current.Items("WFLParams"), ItemParametro)
            HttpContext.Current.Items.Remove("WFLParams")
        End If

        If activityId <> 0 Then
            itemParameters.AtividadeId = activityId
            ' A missing process id is read from the activity's configuration, so the related
            ' process item can be found below.
            If processId = 0 Then
                processId = WFServices.Processo.Configuration.Atividade.GetInfo(activityId).ProcessoId
            End If
        End If

        ' A process item id takes precedence over an item workflow id. Either way,
        ' "%%LORVAVEX_ITEMID%%" receives the workflow item's id.
        If itemProcessoId <> 0 Then
            itemParameters.ItemProcesso = WFServices.ItemProcesso.GetInfo(itemProcessoId)
            DrataVia.Library.Context.SetContextValue("%%LORVAVEX_ITEMID%%", itemParameters.ItemProcesso.Item.Id)
        ElseIf itemWorkflowId <> 0 Then
            DrataVia.Library.Context.SetContextValue("%%LORVAVEX_ITEMID%%", itemWorkflowId)

            Dim itemInfo As WFObjects.ItemWorkflow = WFServices.ItemWorkflow.GetInfo(itemWorkflowId, Nothing)
            ' With a known process, the item's related process item is looked up; without one, a
            ' bare ItemProcesso only wraps the workflow item.
            If processId <> 0 Then
                itemParameters.ItemProcesso = WFServices.ItemProcesso.GetItemRelacionado(itemInfo, processId, True)
            Else
                itemParameters.ItemProcesso = New WFObjects.ItemProcesso()
                itemParameters.ItemProcesso.Item = itemInfo
            End If
        End If

        If stepItemId <> 0 Then
            itemParameters.EtapaItem = WFServices.ItemProcesso.EtapaItem.GetInfo(stepItemId, Nothing)
        End If

        HttpContext.Current.Items.Add("WFLParams", itemParameters)

    End Sub

End Module
End Namespace
