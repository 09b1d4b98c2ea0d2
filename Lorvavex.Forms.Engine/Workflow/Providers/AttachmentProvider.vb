' Turns content posted against a workflow item into a saved record of a published form, then links
' that record to the item. AddAttachment checks that the item exists and uses
' GetFormWorkflowConfig to find a form by matching the attachment alias against the process's
' activities. It takes that form's last published version, saves the field values with
' SaveFormData, and records the form-item link and attachments with SaveFormWorkflowData.
' SaveFormData calls itself for table rows, so child records are written under the parent's GUID
' without their own files or tables. CanAddAttachment runs the item and configuration checks
' without saving anything.
Imports System.IO
Imports System.Reflection
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Services.Processo
Imports DrataVia.WFWorkflow.Services.Processo.Configuration
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Engine.Workflow.Configuration
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox

Namespace Workflow.Providers
    Public Class AttachmentProvider
        Inherits LorvavexAttachmentProviderBase

#Region " Properties "

        ''' <summary>
        ''' Identificador do provedor
        ''' </summary>
        Public Overrides ReadOnly Property Identifier As String
            Get
                ' The setting defaults to True when absent, so unless it is switched off this
                ' provider reports the same identifier as AttViewerProvider.
                If (Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseCompatibleAttProvider", True)) Then
                    Return "ZURIFORMS"
                Else
                    Return "FORMS"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Define se o provedor está ativo ou não.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Mirrors the first checks of AddAttachment: false when the item cannot be loaded or no
        ''' activity of the process ties the alias to a form. It does not look for a published form
        ''' version, so true here does not ensure that AddAttachment returns 1.
        ''' </summary>
        Public Overrides Function CanAddAttachment(itemid As Integer, processId As Integer, attAlias As String) As Boolean
            Dim latestDataListVersion As IWItemWorkflow = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemid, Nothing)
            If (latestDataListVersion Is Nothing) Then
                Return False
            End If

            Dim fwconfig As FormWorkflowConfig = GetFormWorkflowConfig(processId, attAlias)
            If (fwconfig Is Nothing) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns 0 when a precondition fails or the form data is not saved, and 1 otherwise. The
        ''' link step logs its own errors and does not change the result.
        ''' </summary>
        Public Overrides Function AddAttachment(itemid As Integer, processId As Integer, attAlias As String, content As IEnumerable(Of ParamDetail)) As Integer

            ' Dados da Lista de Workflow
            '----------------------------------------------------------------------------------------------------------
            Dim latestDataListVersion = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemid, Nothing)
            ' The loaded item is needed later for its owner and Id, which go into the saved record
            ' and into the form-item link.
            If (DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(itemid, Nothing) Is Nothing) Then
                Return 0
            End If

            ' Dados de Configuração do FormFill
            '----------------------------------------------------------------------------------------------------------
            If String.IsNullOrWhiteSpace(attAlias) Then Return 0

            ' Dados de Configuração do FormFill
            '----------------------------------------------------------------------------------------------------------
            Dim fwconfig As FormWorkflowConfig = GetFormWorkflowConfig(processId, attAlias)
            ' Nothing here means neither a form-fill nor a form-select activity matched the alias.
            If (fwconfig Is Nothing) Then
                Return 0
            End If

            ' Dados de Produção Atual
            '----------------------------------------------------------------------------------------------------------
            Dim finfo As Lorvavex.Forms.Objects.PublishedForm = PublishedForm.GetLastPublished(fwconfig.FormAlias)
            ' Content is always mapped against the fields of the form's last published version.
            If (finfo Is Nothing) Then
                Return 0
            End If

            ' Dados do Formulário a ser salvo
            '----------------------------------------------------------------------------------------------------------
            Dim formData As IFormsDataObject = SaveFormData(finfo, content, latestDataListVersion, True)
            ' Only this top-level call passes isParentForm True, which enables file writing and
            ' table rows; Nothing means that save or one of its child rows threw and was logged.
            If (formData Is Nothing) Then
                Return 0
            End If

            ' Item
            '----------------------------------------------------------------------------------------------------------
            SaveFormWorkflowData(processId, finfo, latestDataListVersion, formData)

            Return 1

        End Function

        ''' <summary>
        ''' Scans the activities returned for the process and alias. An activity whose form-fill
        ''' configuration carries the attachment alias wins, and its whole fill configuration is
        ''' returned. Otherwise an activity whose form-select value equals the alias yields a new
        ''' config with that activity's Id. Matching is case-insensitive and the first hit wins, so
        ''' with duplicates the order from Atividade.List decides.
        ''' </summary>
        Private Function GetFormWorkflowConfig(processId As Integer, attAlias As String) As FormWorkflowConfig
            Dim activities = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.List(processId, attAlias, "", Nothing)

            ' Tenta buscar o ID da atividade que possui um preenchimento de formulário configurado
            ' a partir do Alias de Anexo.
            '------------------------------------------------------------------------------------------------
            Dim configuredFillConfig = (From a In activities
                                        Where IsEqual(LorvavexFormFill.GetAttAlias(LorvavexFormFill.GetFormFillConfig(a)), attAlias)
                                        Select a).FirstOrDefault()
            ' A form-fill match takes precedence even when a form-select match appears earlier in
            ' the list.
            If (configuredFillConfig IsNot Nothing) Then
                Return LorvavexFormFill.GetFormFillConfig(configuredFillConfig)
            End If

            ' Tenta buscar o ID da atividade que possui exibição de formulário configurado
            '------------------------------------------------------------------------------------------------
            Dim configuredSelectConfig = (From a In activities
                                          Where IsEqual(LorvavexFormSelect.GetFormSelectConfig(a), attAlias)
                                          Select a).FirstOrDefault()
            If (configuredSelectConfig IsNot Nothing) Then
                ' Only ActivityId and FormAlias are filled; the other members keep their defaults.
                Return New FormWorkflowConfig() With {
                    .ActivityId = configuredSelectConfig.Id,
                    .FormAlias = LorvavexFormSelect.GetFormSelectConfig(configuredSelectConfig)
                }
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' A null or whitespace baseStr never matches, so activities without that configuration are
        ''' skipped. A null searchStr makes Equals return false rather than throw.
        ''' </summary>
        Private Function IsEqual(baseStr As String, searchStr As String) As Boolean
            If (String.IsNullOrWhiteSpace(baseStr)) Then
                Return False
            End If
            Return (baseStr.Equals(searchStr, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Fills the data object returned by GetInfo(0) on a DataManager for the form's Id and
        ''' version, field by field from content, and saves it. For a parent form it then writes
        ''' file fields to disk and saves table rows as child records through recursion. Any
        ''' exception is logged and the result is Nothing.
        ''' </summary>
        Private Function SaveFormData(finfo As Lorvavex.Forms.Objects.PublishedForm, content As IEnumerable(Of ParamDetail), iteminfo As IWItemWorkflow, Optional ByVal isParentForm As Boolean = False, Optional ByVal parentGUID As String = Nothing) As IFormsDataObject
            Try

                ' Instancia objetos para manipulação do formulário
                '-------------------------------------------------------------------------------------
                Dim formsDataManager As New DataManager(finfo.FormId, finfo.Version)
                Dim formsData As IFormsDataObject = formsDataManager.GetInfo(0)

                ' Configuração dos campos do formulário
                '-------------------------------------------------------------------------------------
                Dim campos = ConfigurationManager.GetFieldsConfiguration(finfo, False)

                ' Mapeia e Atribui valores ao método de salvamento do objeto de dados
                ' do formulário
                '-------------------------------------------------------------------------------------
                For Each field In campos
                    ' Fields marked IsIdField or IsWorkflowSPId are never taken from content.
                    If (field.IsIdField() OrElse field.IsWorkflowSPId()) Then Continue For

                    ' Identifica campos do tipo ID e GUID e aplica valor correto a eles antes de salvar
                    '-------------------------------------------------------------------------------
                    If (field.IsGUIDField()) Then
                        ' Each call generates a fresh GUID; the file folder below is named after
                        ' it, and child rows receive it as their ParentGUID.
                        formsData.GUID = Guid.NewGuid().ToString()
                    ElseIf (field.IsUserIdField()) Then
                        ' The workflow item's owner becomes the record's user.
                        formsData.ZUserId = iteminfo.UsuOwner
                    ElseIf (field.IsWorkflowId()) Then
                        ' Looked up by reflection; if the data object has no ZWF_RequestId
                        ' property, nothing is set.
                        Dim prop = formsData.GetType.GetProperty("ZWF_RequestId")
                        If (prop IsNot Nothing) Then
                            prop.SetValue(formsData, iteminfo.Id)
                        End If
                    ElseIf (field.IsParentGUIDField()) Then
                        ' Only child rows are given a parentGUID, so the top-level record leaves
                        ' this field as loaded.
                        If (Not String.IsNullOrWhiteSpace(parentGUID)) Then
                            formsData.ParentGUID = parentGUID
                        End If
                    Else
                        ' Seta valores no objeto de dados do formulário
                        '-------------------------------------------------------------------------------
                        Dim detail As ParamDetail = (From c In content
                                                     Where c.FieldName.Equals(field.Apelido, StringComparison.OrdinalIgnoreCase)
                                                     Select c).FirstOrDefault()
                        ' Fields with no content entry keep the value the data object already had,
                        ' and content entries matching no field are ignored. Names are matched
                        ' case-insensitively and the first entry wins.
                        If (detail Is Nothing) Then
                            Continue For
                        End If

                        ' Only fields with a property of the same name on the data object are
                        ' written.
                        Dim prop = formsData.GetType.GetProperty(field.Apelido)
                        If (prop IsNot Nothing) Then

                            ' Fields of this module carry a file: the value is rewritten by
                            ' GetFileName using the field's FileName property, and the field is
                            ' left unset when no Base64 content came with it.
                            If (field.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase)) Then
                                detail.FieldValue = Toolbox.Tools.GetFileName(CStr(detail.FieldValue), field.GetPropertyValue(Of String)("FileName", String.Empty))
                                If (String.IsNullOrWhiteSpace(detail.Base64)) Then
                                    Continue For
                                End If
                            End If

                            ' Adiciona valor do campo ao formulário
                            '-------------------------------------------------------------------------------
                            ControlTools.TrySetValue(prop, formsData, detail.FieldValue, False)

                        End If

                    End If
                Next

                ' The record is saved before any files or child rows, so a later failure leaves it
                ' stored even though the method returns Nothing.
                formsDataManager.Save(formsData)

                ' Salvamento de Arquivos
                '-------------------------------------------------------------------------------
                If (isParentForm) Then

                    ' Caminho para salvamento dos anexos
                    '-------------------------------------------------------------------------------
                    Dim filePath As String = $"{FormManagement.GetFormPath(finfo.FormId, False)}{formsData.GUID}\"
                    ' Files go in a folder named after the new record's GUID under the form's
                    ' path, and the folder is created before any file is written.
                    Folders.Create(filePath, Nothing)
                    ' The resolved full path is the base that each target file is checked against
                    ' below.
                    Dim fullFilePath As String = Path.GetFullPath(filePath)

                    ' Salva Arquivos de Anexo
                    '-------------------------------------------------------------------------------
                    For Each campo As ControlConfig In (From f In campos
                                                        Where f.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase)
                                                        Select f)
                        Dim detail As ParamDetail = (From c In content
                                                     Where c.FieldName.Equals(campo.Apelido, StringComparison.OrdinalIgnoreCase)
                                                     Select c).FirstOrDefault()
                        If (detail IsNot Nothing) Then
                            If (detail.Base64 IsNot Nothing) Then
                                ' FieldValue serves as the file name. For example "a.pdf" resolves
                                ' to <folder>\a.pdf, while "..\a.pdf" resolves to the folder's
                                ' parent.
                                Dim targetFile As String = Path.GetFullPath(Path.Combine(filePath, CStr(detail.FieldValue)))
                                ' Skips any target that does not resolve strictly inside the
                                ' record's folder, including a blank name that resolves to the
                                ' folder itself.
                                If (Not targetFile.StartsWith(fullFilePath, StringComparison.OrdinalIgnoreCase) OrElse targetFile.Length <= fullFilePath.Length) Then
                                    Continue For
                                End If
                                ' Invalid Base64 throws, which reaches the catch and makes the
                                ' whole call return Nothing after the record has been saved.
                                Dim fileBytes = Convert.FromBase64String(detail.Base64)
                                ' An existing file with the same name is overwritten.
                                System.IO.File.WriteAllBytes(targetFile, fileBytes)
                            End If
                        End If
                    Next

                    ' Salva Informações de Tabela
                    '-------------------------------------------------------------------------------
                    For Each campo As ControlConfig In (From f In campos
                                                        Where f.ModuleIdentifier.Equals("D7BBE01D-A427-42EA-9486-9E609E33C932", StringComparison.OrdinalIgnoreCase)
                                                        Select f)
                        Dim detail As ParamDetail = (From c In content
                                                     Where c.FieldName.Equals(campo.Apelido, StringComparison.OrdinalIgnoreCase)
                                                     Select c).FirstOrDefault()
                        If (detail IsNot Nothing) Then
                            ' With ListContent null, the expression is Nothing, which If treats as
                            ' False, so the field is skipped.
                            If (detail.ListContent?.Any()) Then
                                ' The child form is found by the field's ChildFormAlias; if none
                                ' is published, the rows are skipped without error.
                                Dim childForm As Lorvavex.Forms.Objects.PublishedForm = PublishedForm.GetLastPublished(campo.GetPropertyValue(Of String)("ChildFormAlias", String.Empty))
                                If (childForm IsNot Nothing) Then
                                    ' Each entry of ListContent is saved as one child record of
                                    ' the last published child form.
                                    For Each row In detail.ListContent
                                        ' Child saves pass isParentForm False, so their own file
                                        ' and table fields are not processed, and parentGUID ties
                                        ' them to this record. The first failing row ends the
                                        ' call, leaving the parent and earlier rows saved.
                                        If (SaveFormData(childForm, row, iteminfo, False, formsData.GUID) Is Nothing) Then
                                            Return Nothing
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next

                End If

                Return formsData

            Catch ex As Exception
                ' Errors are logged rather than rethrown, so callers see only Nothing.
                Events.Raise(EventTypes.Error, "LorvavexForms.AttachmentProvider.LoadDataValues", ex.ToString, EventCodes.ErroInterno, Nothing)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Links the saved record to the workflow item, then passes the record to
        ''' Attachments.SaveAttachments. The config for that call uses the form alias, the activity
        ''' that Attachments.GetFormActivityId finds for the process, an empty attachment alias and
        ''' access, and no PDF. Exceptions are logged and swallowed, so a failure here, even after
        ''' the link was saved, does not reach AddAttachment.
        ''' </summary>
        Private Sub SaveFormWorkflowData(processId As Integer, finfo As Lorvavex.Forms.Objects.PublishedForm, iteminfo As IWItemWorkflow, formData As IFormsDataObject)
            Try

                ' Salva informações do formulário
                '-----------------------------------------------------------------------------------
                FormItemWorkflow.Save(finfo.Apelido, formData.Id, finfo.Version, iteminfo.Id, 0)

                ' Salva arquivos
                '-----------------------------------------------------------------------------------
                Dim attConfig As New FormWorkflowConfig() With {
                    .ActivityId = Attachments.GetFormActivityId(processId, finfo.Apelido),
                    .AttachmentAccess = String.Empty,
                    .FormAlias = finfo.Apelido,
                    .AttachmentAlias = String.Empty,
                    .SavePDFFile = False
                }
                Attachments.SaveAttachments(attConfig, finfo.Version, formData, False, iteminfo.Id, 0, processId, 0)

            Catch ex As Exception
                Events.Raise(EventTypes.Error, "LorvavexForms.AttachmentProvider.SaveFormWorkflowData", ex.ToString, EventCodes.ErroInterno, Nothing)
            End Try
        End Sub

#End Region

    End Class
End Namespace
