' Exports a workflow item's form data as a workflow attachment and keeps the export settings on a
' workflow activity. The settings live as JSON in the activity's "formExportConfig" setting.
' SaveActivityConfig writes that JSON and rebuilds the activity's attachment definition, and
' GetFormExportConfig and IsFormExport read it back. ExportFormData builds the attachment record
' with GetBaseAttInfo and fills its content with ExportAttachment, which wraps a JSON object in
' XML elements named after the attachment alias. The field values come from GetFormDataCollection,
' which reads properties by reflection through TryGetPropertyValue and goes one level down into
' child forms.
Imports System.IO
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports Lorvavex.Forms.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Engine.Exceptions
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.Configuration
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement.AdvancedManagement
Namespace Workflow.Configuration
Public Module LorvavexFormExport

    Public Function IsFormExport(ByVal atvInfo As Atividade) As Boolean
        ' Any non-blank text in the setting counts as an export activity; the JSON itself is not
        ' parsed or checked here.
        Return Not String.IsNullOrWhiteSpace(atvInfo.LeConfiguracao(Of String)("formExportConfig", ""))
    End Function

    Public Function GetPKAttachmentPath(ByVal config As FormWorkflowExportConfig) As String
        Dim fields = ConfigurationManager.GetFieldsConfiguration(Lorvavex.Forms.Management.PublishedForm.GetLastPublished(config.FormAlias), False)
        Return $"{GetAttAlias(config)}/Item/@{fields.GetIdConfig().Apelido}"
    End Function

    Public Function GetAttAlias(ByVal config As FormWorkflowExportConfig) As String

        ' With no attachment alias configured, the form alias plus "_JSON" is used, so "ORDERS"
        ' becomes "ORDERS_JSON". ExportFormData and GetPKAttachmentPath both name the attachment
        ' through this function.
        If String.IsNullOrWhiteSpace(config.AttachmentAlias) Then
            Return $"{config.FormAlias}_JSON"
        End If

        Return config.AttachmentAlias

    End Function

    Public Function GetFormExportConfig(ByVal atvInfo As Atividade) As FormWorkflowExportConfig

        Dim sConfig As String = atvInfo.LeConfiguracao(Of String)("formExportConfig", "")

        ' A blank or missing setting yields a default-constructed config rather than Nothing, so
        ' callers can read its properties without a null check.
        If String.IsNullOrWhiteSpace(sConfig) Then
            Return New FormWorkflowExportConfig
        End If

        Return JsonConvert.DeserializeObject(Of FormWorkflowExportConfig)(sConfig)

    End Function

    Public Sub SaveActivityConfig(ByVal atvInfo As Atividade, ByVal config As FormWorkflowExportConfig)

        ' The setting is written before the activity update runs, so an exception thrown by
        ' UpdateWorkflowDataActivity happens after GravaConfiguracao has already been called.
        atvInfo.GravaConfiguracao("formExportConfig", JsonConvert.SerializeObject(config))

        UpdateWorkflowDataActivity(atvInfo, config)

    End Sub

    ''' <summary>
    ''' Renames the activity and replaces its attachment list with a single TXT attachment whose
    ''' format describes one EXPORTEDVALUE element. It stops with an exception before changing
    ''' anything if the form has no published version.
    ''' </summary>
    Private Sub UpdateWorkflowDataActivity(ByVal atvInfo As Atividade, ByVal config As FormWorkflowExportConfig)

        ' Verifica se formulário está publicado
        Dim fInfo As PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(config.FormAlias)

        If fInfo Is Nothing Then
            Throw New Exception($"No published form found for {config.FormAlias}!")
        End If

        ' Atualiza informações de processo
        atvInfo.Nome = config.Name
        ' The configured alias is copied as is, without the "_JSON" fallback that GetAttAlias
        ' applies.
        atvInfo.AliasAnexo = config.AttachmentAlias

        Dim actAtt As New AtividadeAnexo
        ' The first existing attachment object is reused so that properties not set below keep
        ' their values; any other attachments are dropped when the list is replaced.
        If atvInfo.Anexos?.Any Then
            actAtt = atvInfo.Anexos.First
        End If

        actAtt.AliasAnexo = atvInfo.AliasAnexo
        actAtt.Atividade = atvInfo
        ' The sourcepath has the same alias/Item/@field shape that ExportAttachment writes. For
        ' example, alias "ORDERS_JSON" gives "ORDERS_JSON/Item/@EXPORTEDVALUE", matching the
        ' <Item><EXPORTEDVALUE> nesting of the content.
        actAtt.FormatoAnexo = $"<{atvInfo.AliasAnexo}><EXPORTEDVALUE type=""A"" pkey=""0"" sourcepath=""{atvInfo.AliasAnexo}/Item/@EXPORTEDVALUE"" /></{atvInfo.AliasAnexo}>"
        actAtt.Nome = atvInfo.Nome
        actAtt.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.TXT

        atvInfo.Anexos = New List(Of AtividadeAnexo) From {actAtt}

        DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atvInfo)

    End Sub

    Public Sub ExportFormData(ByVal config As FormWorkflowExportConfig, ByVal formVersion As Integer, ByVal formData As IFormsDataObject, ByVal itInfo As ItemWorkflow, ByVal subProcessId As Integer, ByVal processId As Integer, ByVal stepId As Integer)

        ' The content is built against the last published version of the form, looked up once and
        ' shared by the metadata and the content steps.
        Dim fInfo As PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(config.FormAlias)
        Dim attInfo As AnexoItem = GetBaseAttInfo(config, itInfo, subProcessId, fInfo, processId, stepId)

        attInfo.Content = ExportAttachment(config, processId, itInfo.Id, subProcessId, formData, fInfo, GetAttAlias(config))

        DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(attInfo)

    End Sub

    Private Function GetBaseAttInfo(ByVal config As FormWorkflowExportConfig, ByVal itInfo As ItemWorkflow, ByVal subProcessId As Integer, ByVal fInfo As PublishedForm, ByVal processId As Integer, ByVal stepId As Integer) As AnexoItem

        ' The attachment's name and module title come from the activity named in the config, not
        ' from the step given by stepId.
        Dim atvInfo As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(config.ActivityId)
        Dim mInfo As Modulo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(atvInfo.ModuloId.ToString)

        Dim attAlias As String = GetAttAlias(config)

        ' Cria informações necessárias para exportacao
        Dim toRet As AnexoItem = New AnexoItem With {
                .AliasAtiv = attAlias,
                .AtividadeId = config.ActivityId,
                .Ativo = True,
                .Content = String.Empty,
                .NomeArquivo = String.Empty,
                .Descricao = $"Registro exportado de {fInfo.Apelido} v{fInfo.Version}.",
                .EtapaId = stepId,
                .Inclusao = Now,
                .Item = itInfo,
                .Modulo = mInfo.Titulo,
                .Nome = atvInfo.Nome,
                .Oculto = False,
                .ProcessoId = processId,
                .SubProcessId = subProcessId,
                .ListaAcesso = String.Empty,
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.TXT,
                .UserId = 0
            }

        ' UserId stays 0 when there is no current user.
        If UserBaseManager.CurrentUser IsNot Nothing Then
            toRet.UserId = UserBaseManager.CurrentUser.Id
        End If

        Return toRet

    End Function

    Private Function ExportAttachment(ByVal config As FormWorkflowExportConfig, ByVal processId As Integer, ByVal itemWorkflowId As Integer, ByVal subprocessId As Integer, ByVal formData As IFormsDataObject, ByVal fInfo As PublishedForm, ByVal attAlias As String) As String

        ' The XML declaration, the wrapper elements and the JSON keys are written by hand; only
        ' the paramData array goes through the serializer.
        Dim strAtt As New StringBuilder

        strAtt.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        strAtt.AppendLine($"<{attAlias}><Item><EXPORTEDVALUE>")
        strAtt.AppendLine("{")
        strAtt.AppendLine($"  ""processId"": ""{processId}"",")
        strAtt.AppendLine($"  ""processName"": ""{DrataVia.WFWorkflow.Services.Processo.GetInfo(processId).Nome}"",")
        strAtt.AppendLine($"  ""itemWorkflowId"": ""{itemWorkflowId}"",")

        ' Every key line before paramData ends with a comma and paramData has none, so leaving out
        ' the optional subprocessId line still gives well-formed JSON. A subprocessId of 0 or less
        ' omits the key.
        If subprocessId > 0 Then
            strAtt.AppendLine($"  ""subprocessId"": ""{subprocessId}"",")
        End If

        strAtt.AppendLine($"  ""attachmentAlias"": ""{fInfo.Apelido}"",")

        Dim paramCollection As IEnumerable(Of FormDataValue)
        ' When formData is Nothing, the output becomes "paramData": [].
        If formData IsNot Nothing Then
            paramCollection = GetFormDataCollection(formData, fInfo, config.IncludeChildren, config.AddFileContent)
        Else
            paramCollection = New List(Of FormDataValue)
        End If

        strAtt.AppendLine($"  ""paramData"": {JsonConvert.SerializeObject(paramCollection)}")

        strAtt.AppendLine("}")

        strAtt.AppendLine($"</EXPORTEDVALUE></Item></{attAlias}>")

        Return strAtt.ToString

    End Function

    ''' <summary>
    ''' Returns one FormDataValue for each configured field, in Order. With appendChild set, it also
    ''' adds the child-form fields and reads the document key used to list child records. The
    ''' recursive call passes False, so only one level of children is expanded.
    ''' </summary>
    Private Function GetFormDataCollection(ByVal formData As IFormsDataObject, ByVal fInfo As PublishedForm, ByVal appendChild As Boolean, ByVal addFileContent As Boolean) As IEnumerable(Of FormDataValue)

        Dim docPK As String = String.Empty
        Dim keyMapping As Dictionary(Of String, String) = ConfigurationManager.GetKeyFieldsMapping(fInfo)
        Dim fieldCfgCollection As List(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(fInfo, True).ToList

        ' Tenta obter valor de ID do objeto de dados
        If appendChild Then

            ' Fields with this module identifier are the ones treated as child-form fields in the
            ' loop below.
            Dim childFields As IEnumerable(Of ControlConfig) = From f As ControlConfig In
                                                               ConfigurationManager.GetFieldsConfiguration(fInfo, False)
                                                               Where f.ModuleIdentifier = "D7BBE01D-A427-42EA-9486-9E609E33C932"
                                                               Select f

            If childFields?.Any Then
                fieldCfgCollection.AddRange(childFields)
            End If

            ' First throws when no field has IsGUIDField set. That field's value becomes docPK,
            ' which is the key passed to ListChildren.
            Dim childPropName As ControlConfig = (From f As ControlConfig In fieldCfgCollection
                                                  Where f.IsGUIDField
                                                  Select f).First

            docPK = TryGetPropertyValue(formData, childPropName.Apelido, keyMapping)

        End If

        Dim toRet As New List(Of FormDataValue)
        ' Holds the alias of the field being processed so the error event can name it.
        Dim fInside As String = "N/A"

        ' Monta coleção de FormDataValue
        For Each fieldCfg As ControlConfig In fieldCfgCollection.OrderBy(Function(f) f.Order)

            ' A failure on one field is logged and that field is left out of the result; the
            ' remaining fields are still exported.
            Try

                fInside = fieldCfg.Apelido

                Dim fdv As New FormDataValue
                fdv.fieldName = fieldCfg.Apelido

                ' Verifica se deve obter valor de data
                If fieldCfg.ModuleIdentifier <> "D7BBE01D-A427-42EA-9486-9E609E33C932" Then
                    fdv.fieldValue = TryGetPropertyValue(formData, fieldCfg.Apelido, keyMapping)
                    If fieldCfg.ModuleIdentifier = "DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3" Then
                        'tratamento para valor de arquivos
                        Dim sFileName As String = fdv.fieldValue
                        ' For example, "/uploads/a/report.pdf" becomes "report.pdf". A value with
                        ' no "/" gives LastIndexOf -1, so Substring(0) keeps the whole string.
                        sFileName = sFileName.Substring(sFileName.LastIndexOf("/") + 1) 'remove path da url
                        If addFileContent Then
                            ' MapPath gets the original URL, before it is replaced by the bare
                            ' file name. It needs a current HTTP request.
                            Dim sFilePath As String = HttpContext.Current.Server.MapPath(fdv.fieldValue) ' get filepath to upload directory
                            fdv.base64 = ConvertFileToBase64(sFilePath)
                        End If
                        fdv.fieldValue = sFileName ' Substitui valor de arquivo, para não gravar somente uma URL de arquivos no json
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(docPK) Then

                    Dim childFormAlias As String = fieldCfg.GetPropertyValue(Of String)("ChildFormAlias", "")

                    ' A child-form field without a ChildFormAlias is skipped entirely and does not
                    ' appear in the output.
                    If String.IsNullOrEmpty(childFormAlias) Then
                        Continue For
                    End If

                    Dim child As PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(childFormAlias)

                    Dim dm As New DataManager(child.FormId, child.Version)
                    Dim childData As IEnumerable(Of IFormsDataObject) = dm.ListChildren(docPK)

                    If childData?.Any Then
                        For Each cd As IFormsDataObject In childData
                            ' Each child record becomes its own inner list in listContent, built
                            ' from the child form's last published fields.
                            fdv.listContent.Add(GetFormDataCollection(cd, child, False, addFileContent))
                        Next
                    End If

                End If

                toRet.Add(fdv)

            Catch ex As Exception
                ' Registra evento de erro
                Events.Raise(EventTypes.Fatal, $"Export.GetFormDataCollection {fInfo.Apelido}/{fInside}/{formData.Id}]", ex.ToString, 111000, Nothing)
            End Try

        Next

        Return toRet

    End Function

    ''' <summary>
    ''' Looks up the property by the given name first, then by the name from the key mapping. It
    ''' returns an empty string when neither exists. For example, field "ID" with mapping
    ''' "ID"-&gt;"Id" reads the Id property.
    ''' </summary>
    Private Function TryGetPropertyValue(ByVal formData As IFormsDataObject, ByVal propertyName As String, ByVal mapping As Dictionary(Of String, String)) As String

        Dim propInfo As PropertyInfo = formData.GetType.GetProperty(propertyName)

        If propInfo Is Nothing AndAlso mapping.ContainsKey(propertyName) Then
            propInfo = formData.GetType.GetProperty(mapping(propertyName))
        End If

        If propInfo IsNot Nothing Then
            Return CStr(propInfo.GetValue(formData))
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Returns an empty string when the file does not exist. Otherwise the whole file is read in a
    ''' single ReadBytes call, with its length converted to Integer.
    ''' </summary>
    Public Function ConvertFileToBase64(ByVal fileName As String) As String

        Dim toRet As String = ""

        If My.Computer.FileSystem.FileExists(fileName) Then
            Using fs As New FileStream(fileName, FileMode.Open)
                Dim binaryReader As New BinaryReader(fs)
                Dim fileBytes() As Byte = binaryReader.ReadBytes(CInt(fs.Length))
                toRet = System.Convert.ToBase64String(fileBytes)
                fs.Close()
            End Using
        End If
        Return toRet

    End Function

#Region "Classes auxiliares"

    ''' <summary>
    ''' Serialized into paramData under the property names as written (fieldName, fieldValue,
    ''' base64, listContent). listContent holds one inner list for each child record.
    ''' </summary>
    <Serializable>
    Public Class FormDataValue

        Public Property fieldName As String = String.Empty
        Public Property fieldValue As String = String.Empty
        Public Property base64 As String = String.Empty
        Public Property listContent As New List(Of IEnumerable(Of FormDataValue))

    End Class

#End Region

End Module
End Namespace
