' Builds links to a read-only form view of a workflow attachment and turns those links back into a
' popup configuration. GetAttachmentURL packs five attachment fields into one '|' separated string
' run through EncQueryStr. GetViewConfig runs DecQueryStr and reads the fields back by position,
' so both methods must keep the same field order. Both GetViewConfig and GetSerializedData end in
' GetSerializedValue, which maps the attachment's XML onto a form data object and returns it as
' JSON.
Imports System.Web
Imports System.Collections.Generic
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

Namespace Workflow.Configuration
    Public Module WorkflowAttViewer

        ''' <summary>
        ''' Field order is Id, ItemWorkflowId, SubProcessId, AtividadeId, history flag;
        ''' GetViewConfig reads indexes 0 to 4 in exactly this order.
        ''' </summary>
        Public Function GetAttachmentURL(attInfo As DrataVia.WFWorkflow.Objects.Listagem.Anexo, isHistoryMode As Boolean) As String
            Return String.Format("/WFControls/LorvavexForms/ZFFormContainer.aspx?WFLPARAMS={0}", DrataVia.Library.Encryption.EncQueryStr(String.Format("{0}|{1}|{2}|{3}|{4}", {attInfo.Id, attInfo.ItemWorkflowId, attInfo.SubProcessId, attInfo.AtividadeId, isHistoryMode})))
        End Function

        ''' <summary>
        ''' Any exception, including a malformed parameter string or a failed lookup, is logged and
        ''' turns into a Nothing result, so callers must handle Nothing.
        ''' </summary>
        Public Function GetViewConfig(ByVal params As String) As Lorvavex.Forms.Engine.Configuration.FormPopupControl.FormOpenConfiguration
            Try
                Dim attId, atividadeId, aWorkflowId, aSubprocessId As Integer
                Dim decFromParams As String = DrataVia.Library.Encryption.DecQueryStr(params)
                Dim paramsArr As String() = decFromParams.Split("|"c)

                attId = CInt(paramsArr(0))
                aWorkflowId = CInt(paramsArr(1))
                aSubprocessId = CInt(paramsArr(2))
                atividadeId = CInt(paramsArr(3))

                Dim isHistoryMode As Boolean = CBool(paramsArr(4))

                Dim aInfo As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
                Dim formFillConfig = LorvavexFormFill.GetFormFillConfig(aInfo)

                Dim publishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(formFillConfig.FormAlias)
                ' A workflow item with an end date counts as closed, and this changes which
                ' attachment lookup is used below.
                Dim hasAlreadyClosedWork As Boolean = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(aWorkflowId, New List(Of String)).DataFim.HasValue

                Dim authAttInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo

                If isHistoryMode Then
                    authAttInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(attId, hasAlreadyClosedWork)
                    ' Content shaped like "REF[57]" points to another attachment, so the id
                    ' between the brackets replaces attId and that attachment is loaded instead.
                    If authAttInfo.Content.StartsWith("REF[") Then
                        attId = CInt(DrataVia.Library.Text.GetEnclosedContent(authAttInfo.Content, "[", "]", 0, False))

                        If hasAlreadyClosedWork Then
                            authAttInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfobyActiveId(attId)
                        Else
                            authAttInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetInfo(attId, hasAlreadyClosedWork)
                        End If
                    Else
                        ' For non-reference content, picks the newest attachment of the same
                        ' activity whose Id is below the requested one. For example, requested id
                        ' 40 with candidates 12, 31 and 45 gives 31. First throws when nothing
                        ' qualifies, and the catch then returns Nothing.
                        authAttInfo = (From att In DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(authAttInfo.ItemWorkflowId, authAttInfo.ProcessoId, authAttInfo.SubProcessId, False, True)
                            Where att.AtividadeId = atividadeId
                            Where att.Id < attId
                            Order By att.Id Descending
                            Select att).First
                    End If

                    Dim shwDivs As IEnumerable(Of String) = Nothing

                    ' A blank ShowDivs leaves shwDivs as Nothing; otherwise "a;b" gives two
                    ' section names.
                    If Not String.IsNullOrWhiteSpace(formFillConfig.ShowDivs) Then
                        shwDivs = formFillConfig.ShowDivs.Split(";"c)
                    End If

                    Return New Lorvavex.Forms.Engine.Configuration.FormPopupControl.FormOpenConfiguration With {.Enabled = False, .FormAlias = publishedForm.Apelido, .FormId = publishedForm.FormId, .FormVersion = publishedForm.Version, .HideButtons = True, .SerializedValues = GetSerializedValue(authAttInfo.Content, publishedForm, aInfo.AliasAnexo), .ShowSections = shwDivs}
                Else
                    ' Outside history mode, only the item's current attachment for the activity's
                    ' alias is shown, and no sections are limited.
                    authAttInfo = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetItemAttachment(aWorkflowId, aInfo.AliasAnexo, aSubprocessId, True)

                    Return New Lorvavex.Forms.Engine.Configuration.FormPopupControl.FormOpenConfiguration With {.Enabled = False, .FormAlias = publishedForm.Apelido, .FormId = publishedForm.FormId, .FormVersion = publishedForm.Version, .HideButtons = True, .SerializedValues = GetSerializedValue(authAttInfo.Content, publishedForm, aInfo.AliasAnexo)}
                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Erro, "SelbeRa.WorkflowViewer", ex.ToString, DrataVia.Monitoring.EventCodes.Unknown, Nothing)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike GetViewConfig, this method has no Try block, so XML or lookup errors reach the
        ''' caller.
        ''' </summary>
        Public Function GetSerializedData(ByVal attAlias As String, ByVal fInfo As Lorvavex.Forms.Objects.PublishedForm, ByVal itemWorkflowId As Integer, ByVal subprocessId As Integer) As String
            Return GetSerializedValue(DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.GetItemAttachment(itemWorkflowId, attAlias, subprocessId, True).Content, fInfo, attAlias)
        End Function

        ''' <summary>
        ''' Starts from the empty object returned by GetItem(0) and fills it only from XML child
        ''' nodes that match a property. Any other node is ignored.
        ''' </summary>
        Private Function GetSerializedValue(ByVal XMLValues As String, ByVal fInfo As Lorvavex.Forms.Objects.PublishedForm, ByVal attAlias As String) As String
            Dim keyFields = Lorvavex.Forms.Engine.Configuration.ConfigurationManager.GetKeyFieldsMapping(fInfo)

            Dim dataMan As New Lorvavex.Forms.Engine.FormControl.DataManager(fInfo.FormId, fInfo.Version)
            Dim formsDataObjectInstance = dataMan.DataCRUDClass.GetItem(0)

            Dim xDoc As New System.Xml.XmlDocument
            xDoc.LoadXml(XMLValues)

            ' Tries the exact path first. For example, with alias "Pedido" and root element
            ' "PEDIDO", this returns Nothing and the loop below retries.
            Dim itemNode = xDoc.SelectSingleNode(String.Format("/{0}/Item", attAlias))

            If itemNode Is Nothing Then
                ' Scans only top-level nodes and adopts the first name that matches the alias
                ' while ignoring case, then repeats the lookup with that spelling.
                For Each c As System.Xml.XmlNode In xDoc.ChildNodes
                    If Not String.IsNullOrWhiteSpace(c.Name) AndAlso c.Name.Equals(attAlias, StringComparison.OrdinalIgnoreCase) Then
                        attAlias = c.Name

                        itemNode = xDoc.SelectSingleNode(String.Format("/{0}/Item", attAlias))
                        Exit For
                    End If
                Next
            End If

            ' When no Item node exists, the unchanged empty object is still serialized.
            If itemNode IsNot Nothing Then
                Dim objType As Type = formsDataObjectInstance.GetType
                For Each itmotherNode As System.Xml.XmlNode In itemNode.ChildNodes

                    Dim objProp As System.Reflection.PropertyInfo = objType.GetProperty(itmotherNode.Name)

                    ' A node name that is not a property can still be mapped through the form's
                    ' key-field table to a property name.
                    If objProp Is Nothing AndAlso keyFields.ContainsKey(itmotherNode.Name) Then
                        objProp = objType.GetProperty(keyFields(itmotherNode.Name))
                    End If

                    If objProp IsNot Nothing Then
                        Lorvavex.Forms.Engine.FormControl.ControlTools.TrySetValue(objProp, formsDataObjectInstance, itmotherNode.InnerText, False)
                    End If
                Next
            End If

            ' TypeNameHandling.Objects writes type names into the JSON, so the reader must
            ' deserialize with matching type settings.
            Return Newtonsoft.Json.JsonConvert.SerializeObject(formsDataObjectInstance, New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Objects})
        End Function
    End Module

End Namespace
