' Manages form-data activities, whose settings are stored as JSON under "formDataConfig", and at
' run time writes submitted form records into an XML workflow attachment. Saving the config
' renames the activity after the last published form's title and replaces its attachment list with
' one XML attachment. That attachment's layout is either a two-field JSON layout or the form's
' field layout, and the save ends by recording the form/activity link. SaveDataAttachments builds
' XML content following the same SaveAsJSON and IsSingleItem choices. It then creates the item
' attachment with base info drawn from the configured activity, its module and the current user.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.AccessManagement
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports System.IO
Imports Newtonsoft.Json
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine.Configuration
Imports System.Xml
Imports System.Reflection
Imports Lorvavex.Forms

Namespace Workflow.Configuration

    Public Module LorvavexFormData

        Public Function IsFormData(atvInfo As Atividade) As Boolean
            Return Not String.IsNullOrWhiteSpace(atvInfo.LeConfiguracao(Of String)("formDataConfig", ""))
        End Function

        ''' <summary>
        ''' Falls back to the form alias when no attachment alias is set. Example: FormAlias
        ''' "Orders" with AttachmentAlias " " gives "Orders".
        ''' </summary>
        Public Function GetAttAlias(config As FormWorkflowDataConfig) As String
            If String.IsNullOrWhiteSpace(config.AttachmentAlias) Then
                Return config.FormAlias
            End If

            Return config.AttachmentAlias
        End Function

        Public Function GetFormDataConfig(atvInfo As Atividade) As FormWorkflowDataConfig
            Dim jsonCfg = atvInfo.LeConfiguracao(Of String)("formDataConfig", "")
            ' Blank and missing settings behave alike and give a default config, matching the test
            ' in IsFormData.
            If String.IsNullOrWhiteSpace(jsonCfg) Then
                Return New FormWorkflowDataConfig
            End If

            Return JsonConvert.DeserializeObject(Of FormWorkflowDataConfig)(jsonCfg)
        End Function

        Public Sub SaveActivityConfig(atvInfo As Atividade, config As FormWorkflowDataConfig)
            atvInfo.GravaConfiguracao("formDataConfig", JsonConvert.SerializeObject(config))

            ' Runs after the JSON is written. It throws when the form has no published version,
            ' and in that case the JSON stays stored.
            UpdateWorkflowDataActivity(atvInfo, config)

            Dim frmInfo = Management.FormManagement.GetByAlias(config.FormAlias)
            Management.FormWorkflow.Save(atvInfo.Id, frmInfo.Id, frmInfo.Apelido, "415973B1-A7FC-4CB1-B648-22933131141B")
        End Sub

        Private Sub UpdateWorkflowDataActivity(atvInfo As Atividade, config As FormWorkflowDataConfig)
            Dim pubForm = Management.PublishedForm.GetLastPublished(config.FormAlias)

            If pubForm Is Nothing Then
                ' Without a published version there is no title or field layout to build the
                ' activity's name and attachment from.
                Throw New Exception($"No published form found for {config.FormAlias}!")
            End If

            Dim frmInfo = Management.FormManagement.GetInfo(pubForm.FormId)

            If Not String.IsNullOrWhiteSpace(config.AttachmentAlias) Then
                ' Example: title "Order Form" with attachment alias "ORD1" gives the activity name
                ' "Order Form [ORD1]".
                atvInfo.Nome = String.Format("{0} [{1}]", frmInfo.Titulo, config.AttachmentAlias)
                atvInfo.AliasAnexo = config.AttachmentAlias
            Else
                atvInfo.Nome = frmInfo.Titulo
                atvInfo.AliasAnexo = pubForm.Apelido
            End If

            Dim attInfo As New AtividadeAnexo
            ' An existing first attachment is reused so its other properties are kept. Any further
            ' attachments are dropped when the list is replaced below.
            If atvInfo.Anexos?.Any Then
                attInfo = atvInfo.Anexos.First
            End If

            If config.SaveAsJSON Then
                attInfo.AliasAnexo = atvInfo.AliasAnexo
                attInfo.Atividade = atvInfo
                ' JSON mode declares only the ItemCount and JSONValue fields, which are the fields
                ' SaveDataAttachments fills in that mode.
                attInfo.FormatoAnexo = GetJSONAttachmentFormat(atvInfo.AliasAnexo)
                attInfo.Nome = atvInfo.Nome
                ' Both branches use the XML attachment type; in JSON mode the JSON text is carried
                ' inside an XML element.
                attInfo.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.XML
            Else
                attInfo.AliasAnexo = atvInfo.AliasAnexo
                attInfo.Atividade = atvInfo
                attInfo.FormatoAnexo = Tools.GetDataAttachmentFormat(pubForm, atvInfo.AliasAnexo, config.IsSingleItem)
                attInfo.Nome = atvInfo.Nome
                attInfo.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.XML
            End If

            atvInfo.Anexos = New List(Of AtividadeAnexo) From {attInfo}
            ' Persists the renamed activity together with its single attachment.
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atvInfo)
        End Sub

        Private Function GetJSONAttachmentFormat(attAlias As String) As String
            Dim doc As New XmlDocument
            Dim frmXml = doc.CreateElement(attAlias)

            Tools.AddElement(doc, frmXml, attAlias, "ItemCount", "N")
            Tools.AddElement(doc, frmXml, attAlias, "JSONValue", "C")
            doc.AppendChild(frmXml)
            ' The layout is returned as XML text whose root element is named after the attachment
            ' alias.
            Return doc.OuterXml
        End Function

        ''' <summary>
        ''' Builds &lt;ALIAS&gt;&lt;Item&gt; with LorvavexFormVersion and ItemCount, then either
        ''' JSONValue or one element per field.
        ''' </summary>
        Public Sub SaveDataAttachments(config As FormWorkflowDataConfig, formVersion As Integer,
                                       resultSet As IEnumerable(Of IFormsDataObject), itInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow,
                                       subProcessId As Integer, processId As Integer, stepId As Integer)
            Dim pubForm = Management.PublishedForm.GetLastPublished(config.FormAlias)

            ' Prepare attachment info
            Dim attInfo = GetBaseAttInfo(config, itInfo, subProcessId, pubForm, processId, stepId)
            ' Maps field aliases to alternate property names. AppendItemData uses this map when a
            ' field alias is not itself a property of the record.
            Dim fieldsMapping = ConfigurationManager.GetKeyFieldsMapping(pubForm)

            ' Write attachment content
            Dim doc As New XmlDocument
            ' The root is the upper-cased alias from GetAttAlias, so "orders" becomes ORDERS.
            Dim frmXml = doc.CreateElement(attInfo.AliasAtiv.ToUpper)
            Dim itemElement = doc.CreateElement("Item")

            Dim itemCount As Integer = resultSet.Count

            ' Single-item mode caps the count at 1. Example: 3 records give ItemCount 1 and only
            ' the first record is written, while an empty set stays at 0.
            If config.IsSingleItem AndAlso itemCount > 0 Then
                itemCount = 1
            End If

            Tools.AppendElement(itemElement, "LorvavexFormVersion", pubForm.Version.ToString)
            Tools.AppendElement(itemElement, "ItemCount", itemCount.ToString)

            ' Append form data
            If config.SaveAsJSON Then
                ' An empty set still writes an empty JSONValue, so the JSON layout is always
                ' filled.
                If itemCount = 0 Then
                    Tools.AppendElement(itemElement, "JSONValue", String.Empty)
                ElseIf config.IsSingleItem Then
                    Dim formObj = resultSet.First
                    ' A single item is serialized as one object; otherwise the whole set is
                    ' serialized as a JSON array.
                    Tools.AppendElement(itemElement, "JSONValue", JsonConvert.SerializeObject(formObj))
                Else
                    Tools.AppendElement(itemElement, "JSONValue", JsonConvert.SerializeObject(resultSet))
                End If
            Else
                ' With no records in field mode, Item holds only the version and count.
                If itemCount > 0 Then
                    If config.IsSingleItem Then
                        AppendItemData(itemElement, resultSet.First, pubForm, fieldsMapping)
                    Else
                        ' Records are written in enumeration order under one Items element, with
                        ' no wrapper per record. Each record's field elements follow the previous
                        ' record's fields directly.
                        Dim itemsElement = doc.CreateElement("Items")

                        For Each formObj In resultSet
                            AppendItemData(itemsElement, formObj, pubForm, fieldsMapping)
                        Next

                        itemElement.AppendChild(itemsElement)
                    End If
                End If
            End If

            ' Save workflow attachment
            frmXml.AppendChild(itemElement)
            doc.AppendChild(frmXml)

            With attInfo
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.XML
                ' The declaration is prepended as text because this document holds no declaration
                ' node, so OuterXml does not include one.
                .Content = $"<?xml version=""1.0"" encoding=""ISO-8859-1""?>{vbCrLf}{doc.OuterXml}"
            End With

            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(attInfo)
        End Sub

        Private Sub AppendItemData(baseElement As XmlElement, formData As IFormsDataObject, fConfig As PublishedForm, fieldsMapping As Dictionary(Of String, String))
            ' Fields are written in ascending Order. The property is looked up first by field
            ' alias, then by the name mapped in fieldsMapping.
            For Each cfg In ConfigurationManager.GetFieldsConfiguration(fConfig, True).Select(Function(f) f).OrderBy(Function(f) f.Order)
                Dim info = formData.GetType.GetProperty(cfg.Apelido)

                If info Is Nothing AndAlso fieldsMapping.ContainsKey(cfg.Apelido) Then
                    info = formData.GetType.GetProperty(fieldsMapping(cfg.Apelido))
                End If

                ' When neither name matches a property, that field is skipped and the remaining
                ' fields are still written.
                If info Is Nothing Then
                    Continue For
                End If

                Dim value As String = String.Empty
                Dim propValue = info.GetValue(formData)

                If propValue IsNot Nothing Then
                    ' A Nothing value is written as an empty element, and other values use
                    ' ToString with the current culture's formatting.
                    value = propValue.ToString
                End If

                ' The element is named after the field alias even when the value came from a
                ' mapped property.
                Tools.AppendElement(baseElement, cfg.Apelido, value)
            Next
        End Sub

        Private Function GetBaseAttInfo(config As FormWorkflowDataConfig,
                                        itInfo As DrataVia.WFWorkflow.Objects.ItemWorkflow,
                                        subProcessId As Integer,
                                        fInfo As PublishedForm,
                                        processId As Integer, stepId As Integer) As AnexoItem
            Dim atvInfo = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(config.ActivityId)
            ' The title of the configured activity's module becomes the attachment's Modulo.
            Dim modEntry = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(atvInfo.ModuloId.ToString)

            ' Content and type are left for SaveDataAttachments to fill. The description embeds
            ' the published form alias and version, for example "Dados do formulário Orders v3."
            Dim attInfo As New AnexoItem With {
                .AliasAtiv = GetAttAlias(config),
                .AtividadeId = config.ActivityId,
                .Ativo = True,
                .Content = String.Empty,
                .NomeArquivo = String.Empty,
                .Descricao = $"Dados do formulário {fInfo.Apelido} v{fInfo.Version}.",
                .EtapaId = stepId,
                .Inclusao = Now,
                .Item = itInfo,
                .Modulo = modEntry.Titulo,
                .Nome = atvInfo.Nome,
                .Oculto = False,
                .ProcessoId = processId,
                .SubProcessId = subProcessId,
                .ListaAcesso = String.Empty,
                .UserId = 0
            }

            ' UserId stays 0 when there is no current user.
            If AdvancedManagement.UserBaseManager.CurrentUser IsNot Nothing Then
                attInfo.UserId = AdvancedManagement.UserBaseManager.CurrentUser.Id
            End If

            Return attInfo
        End Function
    End Module

End Namespace
