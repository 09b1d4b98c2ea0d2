' Keeps workflow activities in step with the latest published version of a form.
' UpdateFormDefinitions lists the workflows bound to a form alias and sends each activity to
' UpdateWorkflowActivity. That method renames the activity and rebuilds its attachment list: one
' main form attachment, plus one extra attachment per upload or child-form field. It then deletes
' the attachments that no longer match anything and saves the activity. The main and child-form
' attachments carry an XML layout string from GetAttachmentFormat, and GetDataAttachmentFormat and
' AddElement build a variant with an ItemCount field and a selectable item path.
Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox.ControlDefinitions
Imports DrataVia.Monitoring

Namespace Workflow.Configuration
    Friend Module Tools
        ''' <summary>
        ''' Adds a child element named elementName under baseElement, holding elementvalue as a
        ''' CDATA section so markup characters in the value are stored as-is. Both nodes are created
        ''' from baseElement's own OwnerDocument, because XmlNode.AppendChild rejects nodes that
        ''' belong to another document.
        ''' </summary>
        Friend Sub AppendElement(ByVal baseElement As System.Xml.XmlElement, ByVal elementName As String, ByVal elementvalue As String)
            Dim baseDoc As System.Xml.XmlDocument = baseElement.OwnerDocument
            Dim nomeElemento As System.Xml.XmlElement = baseDoc.CreateElement(elementName)
            Dim nomeNode As System.Xml.XmlNode = baseDoc.CreateNode(System.Xml.XmlNodeType.CDATA, elementName, "")
            nomeNode.Value = elementvalue
            nomeElemento.AppendChild(nomeNode)
            baseElement.AppendChild(nomeElemento)
        End Sub

        ''' <summary>
        ''' Rebuilds atvInfo's name and attachment list from the last published version of formAlias
        ''' and saves it. The main attachment alias is attAlias when it is not blank, otherwise the
        ''' published form's Apelido. For example, title "Orders" with attAlias "ORD" gives Nome
        ''' "Orders [ORD]". With isFillOnly set, that becomes "[#]Orders [ORD]". With no attAlias,
        ''' Nome is just "Orders".
        ''' </summary>
        Friend Sub UpdateWorkflowActivity(atvInfo As Atividade, formAlias As String, Optional attAlias As String = Nothing, Optional isFillOnly As Boolean = False)
            Dim pForm As Lorvavex.Forms.Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(formAlias)
            ' When no published version exists, nothing on the activity has been changed yet.
            ' UpdateFormDefinitions catches this exception and logs it per activity.
            If pForm Is Nothing Then Throw New Exception($"No published form found for {formAlias}!")
            Dim fInfo As Formulario = FormManagement.GetInfo(pForm.FormId)

            If Not String.IsNullOrWhiteSpace(attAlias) Then
                atvInfo.Nome = $"{fInfo.Titulo} [{attAlias}]"
                atvInfo.AliasAnexo = attAlias
            Else
                atvInfo.Nome = fInfo.Titulo
                atvInfo.AliasAnexo = pForm.Apelido
            End If
            If isFillOnly Then atvInfo.Nome = $"[#]{atvInfo.Nome}"

            Dim anexos As New List(Of AtividadeAnexo)

            ' Null or empty Anexos gives an empty working list. ToList copies the items, so the
            ' removals below only reach the activity when the list is written back at the end.
            If atvInfo.Anexos?.Any Then anexos = atvInfo.Anexos.ToList()

            Dim mainAtt As String = atvInfo.AliasAnexo
            ' Holds the lower-cased, trimmed aliases of the existing attachments. Each alias that
            ' gets rebuilt is removed, so whatever is left after the field loop is stale.
            Dim anexosAlias As List(Of String) = anexos.Select(Function(a)
                                                                   Return DirectCast(a, AtividadeAnexo).AliasAnexo.ToLower.Trim()
                                                               End Function).ToList()


            'Check for and remove existing main attachment definition
            Dim currId As Integer = 0
            ' When an attachment with the main alias already exists, it is dropped and its Id is
            ' kept in currId. The new main attachment then replaces it under the same Id; currId
            ' stays 0 when there is no match.
            If anexosAlias.Contains(mainAtt.ToLower().Trim()) Then
                Dim tst As AtividadeAnexo = (From a As AtividadeAnexo In anexos
                                             Where a.AliasAnexo.Equals(mainAtt,
                                                                                                   StringComparison.OrdinalIgnoreCase)).First()
                anexosAlias.Remove(mainAtt.ToLower.Trim())
                anexos.Remove(tst)
                currId = tst.Id
            End If

            'Insert main attachment 
            anexos.Add(New AtividadeAnexo With {
                    .Id = currId,
                    .AliasAnexo = atvInfo.AliasAnexo,
                    .Atividade = atvInfo,
                    .FormatoAnexo = GetAttachmentFormat(pForm, atvInfo.AliasAnexo),
                    .Nome = atvInfo.Nome,
                    .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
                    })

            'now cover the other attachments, if any : )
            For Each fConfig As ControlConfig In From f As ControlConfig In ConfigurationManager.GetFieldsConfiguration(pForm, False)
                                                 Where GeneratesAtt(f.ModuleIdentifier) Order By f.Order
                ' GetFieldConfig returns a plain Object; the Select below casts it to the
                ' configuration type matching the field's module identifier.
                Dim info As Object = FormModule.GetModule(fConfig.ModuleIdentifier).GetFieldConfig(fConfig)
                Dim newAttach As AtividadeAnexo = Nothing

                ' Both sides are upper-cased and trimmed, so the module identifier matches
                ' regardless of case or surrounding spaces. The child-form and upload
                ' configurations go to the two GetAttachment overloads.
                Select Case fConfig.ModuleIdentifier.ToUpper.Trim
                    Case "D7BBE01D-A427-42EA-9486-9E609E33C932".ToUpper().Trim()
                        newAttach = GetAttachment(atvInfo, DirectCast(info, ZFormChild.Configuration), atvInfo.Nome, atvInfo.AliasAnexo)
                    Case "DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3".ToUpper().Trim()
                        newAttach = GetAttachment(atvInfo, DirectCast(info, ZUploadFile.Configuration), atvInfo.Nome,
                                                  atvInfo.AliasAnexo)
                End Select

                If newAttach Is Nothing Then Continue For


                'Check for and remove existing 'control' attachment
                If anexosAlias.Contains(newAttach.AliasAnexo.ToLower.Trim()) Then
                    ' Same replacement rule as for the main attachment: a rebuilt control
                    ' attachment takes over the Id of the existing one with the same alias,
                    ' compared case-insensitively.
                    Dim tst As AtividadeAnexo = (From a As AtividadeAnexo In anexos
                                                 Where a.AliasAnexo.Equals(newAttach.AliasAnexo,
                                                                                                       StringComparison.OrdinalIgnoreCase)).First()
                    anexosAlias.Remove(newAttach.AliasAnexo.ToLower.Trim())
                    anexos.Remove(tst)
                    newAttach.Id = tst.Id
                End If
                anexos.Add(newAttach)
            Next

            'Final clean-up ; erase any workflow definitions that no longer correspond to forms (form alias changed at some point?)
            If anexosAlias?.Any Then
                ' Any alias still in anexosAlias belonged to an existing attachment that matched
                ' neither the main alias nor any current field. Those entries are collected first
                ' and removed afterwards, because a List cannot be changed while it is being
                ' enumerated.
                Dim toErase() As AtividadeAnexo = (From fw As AtividadeAnexo In anexos
                                                   Where anexosAlias.Contains(fw.AliasAnexo.ToLower.Trim())).ToArray()
                For Each d As AtividadeAnexo In toErase
                    anexos.Remove(d)
                Next

            End If

            ' The rebuilt list replaces the activity's attachments, and the whole activity is
            ' persisted in one Update call.
            atvInfo.Anexos = anexos.ToArray()
            DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(atvInfo)
        End Sub

        ''' <summary>
        ''' Builds the XML layout string for a form attachment. The root element is named after
        ''' attAlias and has a fixed release attribute. Under it comes one element per field, in
        ''' field Order, carrying type, pkey, sourcepath and controltype attributes. Because
        ''' attAlias and each field's Apelido become element names, XmlDocument.CreateElement throws
        ''' an XmlException if any of them is not a valid XML name.
        ''' </summary>
        Friend Function GetAttachmentFormat(fConfig As Lorvavex.Forms.Objects.PublishedForm, attAlias As String) As String
            Dim attConfiguration As New System.Xml.XmlDocument
            Dim rootElement As System.Xml.XmlElement = attConfiguration.CreateElement(attAlias)
            rootElement.Attributes.Append(attConfiguration.CreateAttribute("release"))
            rootElement.Attributes("release").Value = "2024Q2"

            For Each c As ControlConfig In From f As ControlConfig In ConfigurationManager.GetFieldsConfiguration(fConfig, True)
                                    Order By f.Order
                Dim elemento As System.Xml.XmlElement = attConfiguration.CreateElement(c.Apelido)
                elemento.Attributes.Append(attConfiguration.CreateAttribute("type"))
                ' DBType is compared lower-cased. "datetime" and "datetimefull" map to D, "int"
                ' and "decimal" map to N, and every other type maps to A.
                Select Case c.DBType.ToLower
                    Case "datetime", "datetimefull"
                        elemento.Attributes("type").Value = "D"
                    Case "int", "decimal"
                        elemento.Attributes("type").Value = "N"
                    Case Else
                        elemento.Attributes("type").Value = "A"
                End Select
                elemento.Attributes.Append(attConfiguration.CreateAttribute("pkey"))
                If c.IsIdField() Then
                    elemento.Attributes("pkey").Value = "1"
                Else
                    elemento.Attributes("pkey").Value = "0"
                End If

                elemento.Attributes.Append(attConfiguration.CreateAttribute("sourcepath"))
                ' For example, alias "ORD" and field "Amount" give sourcepath "ORD/Item/@Amount",
                ' meaning the value is read from an attribute of the Item element.
                elemento.Attributes("sourcepath").Value = $"{attAlias}/Item/@{c.Apelido}"
                elemento.Attributes.Append(attConfiguration.CreateAttribute("controltype"))

                ' Only the module identifier that UpdateWorkflowActivity handles as an upload
                ' field is marked FILEUPLOAD. Every other field gets an empty controltype.
                If c.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase) Then
                    elemento.Attributes("controltype").Value = "FILEUPLOAD"
                Else
                    elemento.Attributes("controltype").Value = ""
                End If
                rootElement.AppendChild(elemento)
            Next

            attConfiguration.AppendChild(rootElement)

            ' OuterXml returns the root element alone, since no XML declaration was added to the
            ' document.
            Return attConfiguration.OuterXml
        End Function

        ''' <summary>
        ''' Selects the fields that produce their own attachment. The comparison ignores case but
        ''' not surrounding spaces.
        ''' </summary>
        Private Function GeneratesAtt(moduleIdentifier As String) As Boolean
            Return moduleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase) OrElse
                moduleIdentifier.Equals("D7BBE01D-A427-42EA-9486-9E609E33C932", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Builds the attachment for an upload field, named after the main alias plus the control's
        ''' Apelido in upper case. For example, "ORD" and "Photo" give "ORD_PHOTO". Nome adds the
        ''' control's Titulo, or its Apelido when the title is blank, as in "Orders [ORD]-Photo".
        ''' Its format is the fixed "&lt;FILE/&gt;" marker instead of a field layout.
        ''' </summary>
        Private Function GetAttachment(atvInfo As Atividade, config As ZUploadFile.Configuration, attName As String, attAlias As String) As AtividadeAnexo
            Return New AtividadeAnexo With {
                   .AliasAnexo = $"{atvInfo.AliasAnexo}_{config.Apelido}".ToUpper(),
                   .Atividade = atvInfo,
                   .FormatoAnexo = $"<FILE/>",
                   .Nome = $"{attName}-{If(String.IsNullOrWhiteSpace(config.Titulo), config.Apelido, config.Titulo)}",
                   .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Arquivo
                   }

        End Function

        ''' <summary>
        ''' Builds the attachment for a child-form field from the last published version of that
        ''' child form. The alias chains the main alias, the control's Apelido and the child form's
        ''' Apelido, as in "ORD_LINES_ORDERLINE". The same alias also names the root of the child
        ''' form's layout.
        ''' </summary>
        Private Function GetAttachment(atvInfo As Atividade, config As ZFormChild.Configuration, attName As String, attAlias As String) As AtividadeAnexo
            Dim pForm As Lorvavex.Forms.Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(config.ChildFormAlias)
            ' This exception leaves the field loop in UpdateWorkflowActivity before anything is
            ' saved, so the activity keeps its previous attachments.
            If pForm Is Nothing Then Throw New Exception($"No published form found for childform {config.ChildFormAlias}!")

            Dim defAtt As String = $"{atvInfo.AliasAnexo}_{config.Apelido}_{pForm.Apelido}".ToUpper()
            Return New AtividadeAnexo With {
                   .AliasAnexo = defAtt,
                   .Atividade = atvInfo,
                   .FormatoAnexo = GetAttachmentFormat(pForm, defAtt),
                   .Nome = $"{attName}-{If(String.IsNullOrWhiteSpace(config.Titulo), config.Apelido, config.Titulo)}",
                   .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
                   }
        End Function

        'ATT FORMAT

        Friend Function GetDataAttachmentFormat(fConfig As Lorvavex.Forms.Objects.PublishedForm, attAlias As String, singleItem As Boolean) As String
            ' Same layout as GetAttachmentFormat, but with an extra numeric ItemCount element
            ' first. For a list (singleItem False), each field's sourcepath points to attributes
            ' of Item/Items instead of Item.
            Dim attConfiguration As New System.Xml.XmlDocument
            Dim rootElement As System.Xml.XmlElement = attConfiguration.CreateElement(attAlias)
            rootElement.Attributes.Append(attConfiguration.CreateAttribute("release"))
            rootElement.Attributes("release").Value = "2024Q2"

            'Insert the 'control' fields
            AddElement(attConfiguration, rootElement, attAlias, "ItemCount", "N")

            For Each c As ControlConfig In From f As ControlConfig In ConfigurationManager.GetFieldsConfiguration(fConfig, True)
                                    Order By f.Order
                Dim elemento As System.Xml.XmlElement = attConfiguration.CreateElement(c.Apelido)
                elemento.Attributes.Append(attConfiguration.CreateAttribute("type"))
                Select Case c.DBType.ToLower
                    Case "datetime", "datetimefull"
                        elemento.Attributes("type").Value = "D"
                    Case "int", "decimal"
                        elemento.Attributes("type").Value = "N"
                    Case Else
                        elemento.Attributes("type").Value = "A"
                End Select
                elemento.Attributes.Append(attConfiguration.CreateAttribute("pkey"))
                If c.IsIdField() Then
                    elemento.Attributes("pkey").Value = "1"
                Else
                    elemento.Attributes("pkey").Value = "0"
                End If

                elemento.Attributes.Append(attConfiguration.CreateAttribute("sourcepath"))
                If singleItem Then
                    elemento.Attributes("sourcepath").Value = $"{attAlias}/Item/@{c.Apelido}"
                Else
                    ' For example, alias "ORD" and field "Amount" give "ORD/Item/Items/@Amount",
                    ' while ItemCount stays at "ORD/Item/@ItemCount".
                    elemento.Attributes("sourcepath").Value = $"{attAlias}/Item/Items/@{c.Apelido}"
                End If

                elemento.Attributes.Append(attConfiguration.CreateAttribute("controltype"))

                If c.ModuleIdentifier.Equals("DE8A3AAA-D888-4117-860A-7CDE4DF3F3E3", StringComparison.OrdinalIgnoreCase) Then
                    elemento.Attributes("controltype").Value = "FILEUPLOAD"
                Else
                    elemento.Attributes("controltype").Value = ""
                End If
                rootElement.AppendChild(elemento)
            Next

            attConfiguration.AppendChild(rootElement)

            Return attConfiguration.OuterXml
        End Function

        ''' <summary>
        ''' Appends one field element with the same four attributes the layout builders use. pkey is
        ''' always "0", controltype is empty, and sourcepath is the single-item path under attAlias.
        ''' </summary>
        Friend Sub AddElement(ByRef baseDoc As System.Xml.XmlDocument, ByRef rootElement As System.Xml.XmlElement, attAlias As String,
                              elementName As String, elementType As String)
            Dim elemento As System.Xml.XmlElement = baseDoc.CreateElement(elementName)
            elemento.Attributes.Append(baseDoc.CreateAttribute("type"))
            elemento.Attributes("type").Value = elementType
            elemento.Attributes.Append(baseDoc.CreateAttribute("pkey"))
            elemento.Attributes("pkey").Value = "0"
            elemento.Attributes.Append(baseDoc.CreateAttribute("sourcepath"))
            elemento.Attributes("sourcepath").Value = $"{attAlias}/Item/@{elementName}"
            elemento.Attributes.Append(baseDoc.CreateAttribute("controltype"))
            elemento.Attributes("controltype").Value = ""
            rootElement.AppendChild(elemento)
        End Sub

        ''' <summary>
        ''' Re-syncs every workflow activity bound to formAlias with the form's latest published
        ''' version. Each activity's own configuration supplies the form alias and attachment alias
        ''' to use. The outer Try only logs a failure while listing the workflows, so calling this
        ''' never throws.
        ''' </summary>
        Friend Sub UpdateFormDefinitions(formAlias As String)
            Try
                Dim fWorkflows As IEnumerable(Of Lorvavex.Forms.Objects.FormWorkflow) = Lorvavex.Forms.Management.FormWorkflow.List(formAlias)

                If fWorkflows?.Any() Then
                    For Each atvFDependency As Lorvavex.Forms.Objects.FormWorkflow In fWorkflows
                        ' A failure on one activity is logged under
                        ' "Workflow.UpdateFormDependency", and the loop moves on to the next
                        ' workflow.
                        Try
                            Dim currInfo As Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(
                        atvFDependency.ActivityId)
                            ' Each case reads the activity's own configuration type. For three of
                            ' them, UpdateWorkflowActivity receives both the form alias and the
                            ' attachment alias.
                            Select Case atvFDependency.ModuleIdentifier
                                Case "51E4341E-A2CC-4FFC-A0EA-8282C1E195B5"
                                    Dim currConfigFDependency As FormWorkflowAnConfig = LorvavexAnForm.GetAnFormConfig(currInfo)
                                    UpdateWorkflowActivity(currInfo, currConfigFDependency.FormAlias,
                                                           currConfigFDependency.AttachmentAlias)

                                Case "415973B1-A7FC-4CB1-B648-22933131141B"
                                    Dim currConfigFDependency As FormWorkflowDataConfig = LorvavexFormData.GetFormDataConfig(currInfo)
                                    UpdateWorkflowActivity(currInfo, currConfigFDependency.FormAlias,
                                                           currConfigFDependency.AttachmentAlias)
                                Case "08C0F195-D685-49D3-94BA-0FFAB06E2C1A"
                                    Dim currConfigFDependency As FormWorkflowConfig =
                                LorvavexFormFill.GetFormFillConfig(currInfo)
                                    UpdateWorkflowActivity(currInfo, currConfigFDependency.FormAlias,
                                                           currConfigFDependency.AttachmentAlias)
                                Case "0FA6FCD3-77F2-4F92-BF7C-D4748D429C24"
                                    ' This configuration yields only a form alias, so the main
                                    ' attachment alias falls back to the published form's Apelido.
                                    Dim currConfigFDependency As String = LorvavexFormSelect.GetFormSelectConfig(currInfo)
                                    UpdateWorkflowActivity(currInfo, currConfigFDependency)
                            End Select
                        Catch ex As Exception
                            Events.Raise(EventTypes.ERROR, "Workflow.UpdateFormDependency", ex.ToString(),
                            EventCodes.Dummy, Nothing)
                        End Try
                    Next
                End If
            Catch ex As Exception
                Events.Raise(EventTypes.ERROR, "Workflow.UpdateFormDefinitions", ex.ToString(), EventCodes.Dummy, Nothing)
            End Try
        End Sub
    End Module
End Namespace
