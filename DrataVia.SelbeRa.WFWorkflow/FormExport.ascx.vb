' Exports one record of a stored form as an attachment on a workflow item: a JSON document wrapped
' in an XML envelope. ExecMethod finds the record linked to the current item and passes it to
' ExportAttachment, which writes the header fields and then calls GetFormAttachment for the
' record's columns. GetFormAttachment reads the form's XML configuration to tell file-upload
' fields from child forms or grids. It then hands each child form to LoadChildren, which recurses
' through nested child forms. Upload fields are embedded as Base64 through ConvertFileToBase64,
' and the finished string becomes the content of the new attachment.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web
Imports DrataVia.WFWorkflow.Objects

Imports System.Text
Imports System.Xml
Imports DrataVia.SelbeRa.Management.DataTools
Imports DrataVia.SelbeRa.Structs

Imports DrataVia.WFWorkflow.Services
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports System.Web.Script.Serialization


''' <summary>
''' A workflow module that runs without user interaction through the blind-execution interface; its
''' configuration and lifecycle members are no-ops or fixed answers.
''' </summary>
Public Class FormExport

    Inherits System.Web.UI.UserControl
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule
    Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec

#Region " Propriedades "

    ''' <summary>
    ''' False marks the module as non-interactive, so it has no screen and only ExecMethod does
    ''' work.
    ''' </summary>
    Public ReadOnly Property IsInteractive() As Boolean Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Fixed identifier returned to the workflow engine for this module.
    ''' </summary>
    Public ReadOnly Property ModuleGuid() As String Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ModuleGuid
        Get
            Return "35E01B6F-B88C-4499-A320-A8FA2D72992F"
        End Get
    End Property
#End Region

#Region " Eventos "

    Public Event ReturnItem As DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItemEventHandler Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItem
#End Region

    ''' <summary>
    ''' Does nothing: the form id is read from the activity configuration in ExecMethod, not stored
    ''' through this call.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.GravaConfig

    End Sub

    ''' <summary>
    ''' No module-specific configuration is kept, so an empty string is returned for every activity.
    ''' </summary>
    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.RecuperaConfig

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reports no related items for any activity.
    ''' </summary>
    Public Function RelatedItems(ByVal atividadeId As Integer) As System.Collections.Generic.IEnumerable(Of RelatedItemsInfo) Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.RelatedItems
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is stored per activity, so deleting always succeeds.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.DeleteItem
        Return True
    End Function

    ''' <summary>
    ''' Always succeeds without doing anything; the export itself happens in ExecMethod.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.BlindExecute
        Return True
    End Function

    Public Sub Initialize(ByVal Item As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, ByVal ParamId As Integer) Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.Initialize



    End Sub

    ''' <summary>
    ''' Reads the activity's "formid" setting (0 when absent) and loads that form. It then looks up
    ''' the form record linked to the current workflow item and, if one exists, stores the export as
    ''' an internal attachment. When no record is linked it still returns Sucesso without attaching
    ''' anything. Any exception, including a failed attachment insert, is logged as a system error
    ''' event and turns into Falha.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As DrataVia.WFWorkflow.Objects.Execucao.ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
        Try


            Dim atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(ExecParams.ItemInfo.AtividadeId)
            Dim formid = atividade.LeConfiguracao("formid", 0)


            Dim formInfo = New DrataVia.SelbeRa.Management.DLFormulario().GetInfo_FormID(formid, 0)

            ' Lists the links between this workflow item and records of the form, filtered by the
            ' form alias.
            Dim tableFormItemProcessId = New DrataVia.SelbeRa.Management.DLFormularioItemProcesso().List(ExecParams.ItemInfo.ItemProcesso.Item.Id, 0, formInfo.Apelido, "", 0)

            Dim codautomatic = 0
            If tableFormItemProcessId.Rows.Count > 0 Then
                ' Only the first linked row is used; its auto-number is the key passed later as
                ' @CodigoAutomatico to the fd_Get_ procedure.
                codautomatic = tableFormItemProcessId.Rows(0).Item("FXI_N_FOR_N_CODAUTOMATICO")
            End If

            If codautomatic > 0 Then



                ' Armazena o formulário como anexo no processo

                Dim anexo As New AnexoItem()
                With anexo
                    .AliasAtiv = atividade.AliasAnexo
                    .AtividadeId = atividade.Id()
                    .Ativo = True
                    ' The whole JSON/XML export text becomes the attachment content; no file name
                    ' is set because nothing is written to disk.
                    .Content = ExportAttachment(ExecParams.ItemInfo.ItemProcesso.ProcessoId, ExecParams.ItemInfo.ItemProcesso.Item.Id, ExecParams.ItemInfo.SubProcessId, formInfo, codautomatic)




                    .Descricao = String.Format("Formulário {0} exportado", atividade.Nome)
                    .Inclusao = Now()
                    .Item = ExecParams.ItemInfo.ItemProcesso.Item
                    .ListaAcesso = ""
                    .Modulo = "Exportação de formulário"
                    If ExecParams.ItemInfo.SubProcessId <> 0 Then
                        ' Sub-process runs get the sub-process id in the name so their exports
                        ' stay apart, e.g. activity "Intake" id 12 in sub-process 5 gives "FORM
                        ' Intake [12/5]", and "FORM Intake [12]" without one.
                        .Nome = String.Format("FORM {0} [{1}/{2}]", atividade.Nome, atividade.Id(), ExecParams.ItemInfo.SubProcessId)
                    Else
                        .Nome = String.Format("FORM {0} [{1}]", atividade.Nome, atividade.Id())
                    End If

                    .NomeArquivo = String.Empty
                    .ProcessoId = ExecParams.ItemInfo.ItemProcesso.ProcessoId()
                    .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Interno
                    .UserId = ExecParams.UserId()
                    .SubProcessId = ExecParams.ItemInfo.SubProcessId
                End With

                ' A result below 1 means no attachment row was created; the exception is caught
                ' below and reported as Falha.
                If DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexo) < 1 Then
                    Throw New Exception("Item attachment could not be created!")
                End If
            End If

            Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Sucesso
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Erro_do_Sistema, String.Format("{0} Exec", NameOf(FormExport)), ex.ToString, Monitoring.EventCodes.Excecao_no_modulo_do_DrataVia, Nothing)
            Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Falha
        End Try

    End Function
    ''' <summary>
    ''' Builds the export text as an XML declaration and a root element named after the form alias
    ''' plus "_JSON". Inside it, a JSON object holds the process id and name, the item id, the
    ''' sub-process id (only when above 0) and the alias. Its "paramData" array is filled by
    ''' GetFormAttachment, and all values are written as JSON strings.
    ''' </summary>
    Public Function ExportAttachment(ByVal processId As Integer, ByVal itemWorkflowId As Integer, ByVal subprocessId As Integer, ByVal formInfo As confFormulario, ByVal recordId As Integer) As String


        Dim messagecontent As StringBuilder = New StringBuilder()
        messagecontent.AppendLine(
                        "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")

        messagecontent.AppendLine(
                        String.Format("<{0}_JSON><Item><EXPORTEDVALUE>", formInfo.Apelido))

        messagecontent.AppendLine("{")


        messagecontent.AppendLine(String.Format("  ""processId"": ""{0}"",", processId))

        ' The process record is read only to put its name into the header.
        Dim processInfo = DrataVia.WFWorkflow.Services.Processo.GetInfo(processId)



        messagecontent.AppendLine(String.Format("  ""processName"": ""{0}"",", processInfo.Nome))


        messagecontent.AppendLine(String.Format("  ""itemWorkflowId"": ""{0}"",", itemWorkflowId))
        ' Because of its trailing comma, this optional line can sit right before attachmentAlias,
        ' which always follows.
        If subprocessId > 0 Then
            messagecontent.AppendLine(String.Format("  ""subprocessId"": ""{0}"",", subprocessId))
        End If


        messagecontent.AppendLine(String.Format("  ""attachmentAlias"": ""{0}"",", formInfo.Apelido))

        messagecontent.AppendLine("  ""paramData"": [")

        ' Appends the field objects straight into the same builder, between the opening and
        ' closing brackets of paramData.
        GetFormAttachment(messagecontent, formInfo, recordId)
        messagecontent.AppendLine("  ]")
        messagecontent.AppendLine("}")
        messagecontent.AppendLine(
                        String.Format("</EXPORTEDVALUE></Item></{0}_JSON>", formInfo.Apelido))
        Return messagecontent.ToString()
    End Function

    ''' <summary>
    ''' Loads the record by auto-number through the form's own stored procedure, fd_Get_ plus the
    ''' alias. Each column of each row becomes one object with fieldName, fieldValue, base64 and an
    ''' empty listContent. After the columns, one object is added for every child form or grid named
    ''' in the configuration, whose listContent holds that child's rows.
    ''' </summary>
    Public Sub GetFormAttachment(ByRef messagecontent As StringBuilder, ByVal formInfo As confFormulario, ByVal recordId As Integer)

        ' Four spaces indent each field object and six indent its properties, matching the layout
        ' written by ExportAttachment.
        Dim blank = Space(4)
        Dim blank2 = Space(6)
        Dim cmd As New DrataVia.DataAccess.Controls.DACommand
        cmd.CommandText = String.Format("fd_Get_{0}", formInfo.Apelido)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@CodigoAutomatico", recordId, DrataVia.DataAccess.Controls.DATypes.Int))

        Dim table = DrataVia.DataAccess.DAContext.ExecuteDataTable(SelbeRa.Structs.Constantes.GetConnectionAlias, cmd, "")

        Dim separator = String.Empty
        Dim listfileFields = New List(Of String)
        Dim listChildrenControls = New Dictionary(Of String, String)


        ' Without a configuration, or without an Objetos node, no field is treated as an upload
        ' and no children are exported.
        Dim formConfig = DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetXmlConfig(formInfo.Apelido)

        If (formConfig IsNot Nothing) Then
            Dim objetosNodeList = formConfig.SelectNodes("*/Objetos")


            If objetosNodeList IsNot Nothing AndAlso objetosNodeList.Count > 0 Then


                ' Config nodes whose element name contains UPLOAD in any case are upload fields.
                ' Their Apelido is upper-cased so the match against column names ignores case.
                For Each fointercept In (From n As XmlNode In objetosNodeList(0).ChildNodes Where n.Name.ToUpper.Contains("UPLOAD") Select n)
                    listfileFields.Add(fointercept("Apelido").InnerText.ToUpper)
                Next

                ' Child forms and grids map Apelido to Facade; Facade is used as the child alias
                ' for fd_GetByParent_. Two nodes with the same Apelido make Dictionary.Add throw,
                ' which ExecMethod reports as Falha.
                For Each fieldtodownload In (From n As XmlNode In objetosNodeList(0).ChildNodes Where n.Name.ToUpper.Contains("CHILD") OrElse n.Name.ToUpper.Contains("FORMGRID") Select n)
                    listChildrenControls.Add(fieldtodownload("Apelido").InnerText, fieldtodownload("Facade").InnerText)
                Next
            End If
        End If

        ' Holds the GUID of the last row read; every child list below is loaded with this value as
        ' its parent key.
        Dim guid_value = String.Empty
        For Each itemrows In table.Rows


            For Each Column As DataColumn In table.Columns

                If (Column.ColumnName.ToUpper.Equals("GUID")) Then guid_value = itemrows(Column.ColumnName)
                ' The separator is empty only before the very first object and "," afterwards, so
                ' the array never gets a leading or trailing comma, even across rows.
                messagecontent.AppendLine(String.Format("{0}{1}{{", blank, separator))
                messagecontent.AppendLine(String.Format("{0}""fieldName"": ""{1}"",", blank2, Column.ColumnName))
                'We need to check if this field is a "upload" one. 
                If (listfileFields.Contains(Column.ColumnName.ToUpper)) AndAlso (Not IsDBNull(itemrows(Column.ColumnName))) AndAlso (Not String.IsNullOrWhiteSpace(itemrows(Column.ColumnName))) Then
                    ' Only non-empty upload values get here; the part after the last "/" is shown
                    ' as the value, e.g. "~/files/a/doc.pdf" gives "doc.pdf".
                    Dim filename = CStr(itemrows(Column.ColumnName))
                    filename = filename.Substring(filename.LastIndexOf("/") + 1)

                    ' The stored value is taken as a virtual path and mapped to a physical file,
                    ' so this needs a current HTTP context.
                    Dim fullfilename = HttpContext.Current.Server.MapPath(itemrows(Column.ColumnName))

                    messagecontent.AppendLine(String.Format("{0}""fieldValue"": ""{1}"",", blank2, filename))
                    messagecontent.AppendLine(String.Format("{0}""base64"": ""{1}"",", blank2, ConvertFileToBase64(fullfilename)))

                Else
                    ' Quotes are first unescaped and then the value is escaped for JSON, so a value
                    ' already holding \" is not escaped twice. For example, a\"b becomes a"b and
                    ' then a\"b again.
                    messagecontent.AppendLine(String.Format("{0}""fieldValue"": ""{1}"",", blank2, HttpUtility.JavaScriptStringEncode(itemrows(Column.ColumnName).ToString().Replace("\""", """"))))

                    messagecontent.AppendLine(String.Format("{0}""base64"": """",", blank2))

                End If
                ' Top-level fields never carry nested content; only the child entries below fill
                ' listContent.
                messagecontent.AppendLine(String.Format("{0}""listContent"": []", blank2))
                messagecontent.AppendLine(String.Format("{0}}}", blank))
                'separate items
                separator = ","
            Next
        Next

        'Loading Children
        For Each children In listChildrenControls.Keys
            messagecontent.AppendLine(String.Format("{0}{1}{{", blank, separator))
            messagecontent.AppendLine(String.Format("{0}""fieldName"": ""{1}"",", blank2, children))
            messagecontent.AppendLine(String.Format("{0}""fieldValue"": """",", blank2))
            messagecontent.AppendLine(String.Format("{0}""base64"": """",", blank2))

            messagecontent.AppendLine(String.Format("{0}""listContent"": [", blank2))
            ' Children start at nesting level 3, which sets their indent in LoadChildren and
            ' counts toward its depth limit.
            messagecontent.Append(LoadChildren(listChildrenControls(children), guid_value, 3))
            messagecontent.AppendLine(String.Format("{0}]", blank2))

            messagecontent.AppendLine(String.Format("{0}}}", blank))
            separator = ","
        Next

    End Sub
    ''' <summary>
    ''' Returns the rows of a child form whose parent is parentGUID, read through fd_GetByParent_
    ''' plus the alias, as a JSON fragment of arrays. Each row is written as a bracketed list of
    ''' field objects, followed by one object per nested child form. That object's listContent is
    ''' filled by calling this method again for the row's own GUID at the next level.
    ''' </summary>
    Public Function LoadChildren(ByVal formAlias As String, ByVal parentGUID As String, ByVal itemlevel As Integer) As String

        Dim messagecontent As StringBuilder = New StringBuilder()

        ' Depth limit: the first call uses level 3, so levels 3 to 9 are exported and anything
        ' deeper yields an empty list.
        If itemlevel > 9 Then
            Return String.Empty
        End If


        ' The indent grows with depth; level 3 gives 6 spaces for brackets and 8 for properties.
        Dim blank = Space(itemlevel * 2)
        Dim blankOpen = Space((itemlevel * 2) + 2)

        Dim cmd As New DrataVia.DataAccess.Controls.DACommand
        cmd.CommandText = String.Format("fd_GetByParent_{0}", formAlias)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("@ParentGUID", parentGUID, DrataVia.DataAccess.Controls.DATypes.Guid))

        Dim table = DrataVia.DataAccess.DAContext.ExecuteDataTable(SelbeRa.Structs.Constantes.GetConnectionAlias, cmd, "")

        Dim listfileFields = New List(Of String)
        Dim listChildrenControls = New Dictionary(Of String, String)


        ' The child form's configuration is read the same way as the top-level one, to find its
        ' upload fields and its own children.
        Dim formConfig = DrataVia.SelbeRa.Management.Tools.FormConfiguration.GetXmlConfig(formAlias)

        If formConfig IsNot Nothing Then
            Dim objetosNodeList = formConfig.SelectNodes("*/Objetos")

            If objetosNodeList IsNot Nothing AndAlso objetosNodeList.Count > 0 Then


                For Each fointercept In (From n As XmlNode In objetosNodeList(0).ChildNodes Where n.Name.ToUpper.Contains("UPLOAD") Select n)
                    listfileFields.Add(fointercept("Apelido").InnerText.ToUpper)
                Next

                For Each fieldtodownload In (From n As XmlNode In objetosNodeList(0).ChildNodes Where n.Name.ToUpper.Contains("CHILD") OrElse n.Name.ToUpper.Contains("FORMGRID") Select n)
                    listChildrenControls.Add(fieldtodownload("Apelido").InnerText, fieldtodownload("Facade").InnerText)
                Next
            End If
        End If
        Dim separator = String.Empty
        For Each itemrows In table.Rows

            ' Reset for every row, so the first object of each row array has no leading comma and
            ' the GUID comes from that row only.
            Dim guid_key = String.Empty
            Dim guid_value = String.Empty

            ' Rows are separated by commas; each row opens its own array of field objects.
            messagecontent.AppendLine(String.Format("{0}{1}[", blank, separator))
            For Each Column As DataColumn In table.Columns

                If (Column.ColumnName.ToUpper.Equals("GUID")) Then guid_value = itemrows(Column.ColumnName)
                messagecontent.AppendLine(String.Format("{0}{1}{{", blank, guid_key))
                messagecontent.AppendLine(String.Format("{0}""fieldName"": ""{1}"",", blankOpen, Column.ColumnName))
                'We need to check if this field is a "upload" one. 
                If (listfileFields.Contains(Column.ColumnName.ToUpper)) AndAlso (Not IsDBNull(itemrows(Column.ColumnName))) AndAlso (Not String.IsNullOrWhiteSpace(itemrows(Column.ColumnName))) Then
                    Dim filename = CStr(itemrows(Column.ColumnName))
                    filename = filename.Substring(filename.LastIndexOf("/") + 1)
                    Dim fullfilename As String
                    ' Files of child rows live under the form's folder, found from its portal,
                    ' area and form ids and the current user, in a subfolder named after the row
                    ' GUID.
                    Dim formInfo = New DrataVia.SelbeRa.Management.DLFormulario().GetInfo_Apelido(formAlias, 0)
                    Dim filePath As String = Ferramentas.Diretorios.GetPathName(formInfo.PortalID, formInfo.AreaID, formInfo.Id, CurrentUserId(), False)

                    Try
                        ' Path.Combine joins folder, row GUID and the stored value; e.g. folder
                        ' "/up/f", GUID "g1" and value "a.pdf" give "/up/f/g1/a.pdf" before
                        ' mapping.
                        filePath = System.IO.Path.Combine(filePath, CStr(itemrows("GUID")), CStr(itemrows(Column.ColumnName)))
                        fullfilename = HttpContext.Current.Server.MapPath(filePath)
                    Catch ex As Exception
                        Monitoring.Events.Raise(Monitoring.EventTypes.Erro_do_Sistema, String.Format("{0} Exec", NameOf(FormExport)), ex.ToString, Monitoring.EventCodes.Excecao_no_modulo_do_DrataVia, Nothing)
                        Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Falha
                    End Try

                    messagecontent.AppendLine(String.Format("{0}""fieldValue"": ""{1}"",", blankOpen, filename))
                    messagecontent.AppendLine(String.Format("{0}""base64"": ""{1}"",", blankOpen, ConvertFileToBase64(fullfilename)))

                Else
                    messagecontent.AppendLine(String.Format("{0}""fieldValue"": ""{1}"",", blankOpen, HttpUtility.JavaScriptStringEncode(itemrows(Column.ColumnName).ToString())))
                    messagecontent.AppendLine(String.Format("{0}""base64"": """",", blankOpen))

                End If
                messagecontent.AppendLine(String.Format("{0}""listContent"": []", blankOpen))
                messagecontent.AppendLine(String.Format("{0}}}", blank))

                'separate items
                guid_key = ","
            Next


            ' Nested children are placed inside the row's array after its fields, each keyed by
            ' this row's GUID.
            For Each children In listChildrenControls.Keys
                messagecontent.AppendLine(String.Format("{0}{1}{{", blank, guid_key))
                messagecontent.AppendLine(String.Format("{0}""fieldName"": ""{1}"",", blankOpen, children))
                messagecontent.AppendLine(String.Format("{0}""fieldValue"": """",", blankOpen))
                messagecontent.AppendLine(String.Format("{0}""base64"": """",", blankOpen))

                messagecontent.AppendLine(String.Format("{0}""listContent"": [", blankOpen))
                ' Recursion goes one level deeper, adding two more spaces of indent and moving
                ' closer to the depth limit.
                messagecontent.AppendLine(LoadChildren(listChildrenControls(children), guid_value, itemlevel + 1))
                messagecontent.AppendLine(String.Format("{0}]", blankOpen))
                messagecontent.AppendLine(String.Format("{0}}}", blank))
                guid_key = ","
            Next

            ' Closes this row's array; the next row gets a leading comma through separator.
            messagecontent.AppendLine(String.Format("{0}]", blank))
            'separator item level
            separator = ","

        Next

        Return messagecontent.ToString
    End Function

    ''' <summary>
    ''' Returns the whole file as a Base64 string, or an empty string when the path does not name an
    ''' existing file.
    ''' </summary>
    Public Function ConvertFileToBase64(fileName As String) As String

        Dim fileContent As String = ""

        If My.Computer.FileSystem.FileExists(fileName) Then
            Using fs As System.IO.FileStream = New System.IO.FileStream(fileName, FileMode.Open)
                Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(fs)
                ' The full file is read into memory in one call before it is encoded.
                Dim bytes As Byte() = br.ReadBytes(fs.Length)
                fileContent = Convert.ToBase64String(bytes)
                fs.Close()
            End Using
        End If
        Return fileContent
    End Function

End Class
