' Runs a non-interactive workflow step that copies the child-form rows of one parent form record
' into a data attachment on the current workflow item, and copies any uploaded files as file
' attachments. A FORMCHILD configuration is stored per activity through FormChildWorkflow.
' RecuperaConfig and GravaConfig move that configuration out and back in as a string, and
' GravaConfig remaps the source ids during import. At run time ExecMethod calls ExecItem, which
' finds the parent record's GUID in one of two ways: through the activity's automatic code, or
' through the newest parent data attachment on the item. CreateDataAttach then builds the XML from
' the activity's FormatoAnexo template, and calls CreateFileAttach for each upload column.
Imports DrataVia.SelbeRa.UI
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Services.ItemWorkflow
Imports System.IO

''' <summary>
''' IsInteractive reports False and Initialize is empty, so all the work happens in ExecMethod
''' through ExecItem.
''' </summary>
Public Class WFFormChildModule
    Inherits System.Web.UI.UserControl
    Implements IWFLModule
    Implements IWFLBlindExec
    Implements IWFLDocumentation

#Region "Constants"
    ''' <summary>
    ''' Fixed identifier that ModuleGuid returns for every instance of this module.
    ''' </summary>
    Public Shared ReadOnly Property AddFormChildModuleGUID() As String
        Get
            Return "E3DFBF27-FD95-48E1-869B-5221974E70A8"
        End Get
    End Property
#End Region

#Region "Properties"
    Public ReadOnly Property IsInteractive() As Boolean Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.IsInteractive
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As String Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ModuleGuid
        Get
            Return AddFormChildModuleGUID
        End Get
    End Property
#End Region

#Region "Documentation"
    ''' <summary>
    ''' Reads the activity's FORMCHILD and fills the glossary text "docsbformload" with the parent
    ''' alias first and the child alias second.
    ''' </summary>
    Public Function GetDescription(ByVal itemId As Integer) As String Implements Interfaces.IWFLDocumentation.GetDescription
        Dim formChild As FORMCHILD = FormChildWorkflow.GetInfo(itemId)
        Return String.Format(MngGlossary.GetText("docsbformload"), formChild.ParentFormAlias, formChild.ChildFormAlias)
    End Function

    ''' <summary>
    ''' Returns a single entry built the same way from the glossary text "docsbform".
    ''' </summary>
    Public Function GetExternalDependencies(ByVal itemId As Integer) As System.Collections.Generic.List(Of String) Implements Interfaces.IWFLDocumentation.GetExternalDependencies
        Dim formChild As FORMCHILD = FormChildWorkflow.GetInfo(itemId)
        Return New List(Of String)(New String() {String.Format(MngGlossary.GetText("docsbform"), formChild.ParentFormAlias, formChild.ChildFormAlias)})
    End Function

    Public Function GetComments(ByVal itemId As Integer) As String Implements Interfaces.IWFLDocumentation.GetComments
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reports no internal dependencies, and the result is Nothing rather than an empty list.
    ''' </summary>
    Public Function GetInternalDependencies(ByVal itemId As Integer) As List(Of String) Implements Interfaces.IWFLDocumentation.GetInternalDependencies
        Return Nothing
    End Function

#End Region

#Region "Methods"
    ''' <summary>
    ''' Any exception from the delete is swallowed and reported only as False.
    ''' </summary>
    Public Function DeleteItem(ByVal AtividadeId As Integer) As Boolean Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.DeleteItem
        Try
            FormChildWorkflow.Delete(AtividadeId)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deserializes the exported FORMCHILD and binds it to the target activity. It then rewrites
    ''' source ids in both the activity and the configuration to the imported ids, saves the
    ''' activity, and finally updates or adds the configuration.
    ''' </summary>
    Public Sub GravaConfig(ByVal importIdentifier As String, ByVal processoId As Integer, ByVal atividadeId As Integer, ByVal configuracao As String, ByVal updateValue As Boolean) Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.GravaConfig
        Dim configuration As FORMCHILD, currentId As Integer, activity As Atividade
        configuration = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(FORMCHILD), configuracao), FORMCHILD)

        ' The exported id is kept before Id is overwritten, because it is the text searched for in
        ' the activity name below.
        currentId = configuration.Id
        configuration.Id = atividadeId
        activity = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(atividadeId)
        ' The activity name carries the source id as text, so each occurrence of it that is not
        ' part of a longer number is swapped. For example, "Anexo 15" imported as activity 42
        ' becomes "Anexo 42".
        activity.Nome = System.Text.RegularExpressions.Regex.Replace(activity.Nome, String.Format("(?<!\d){0}(?!\d)", currentId), CStr(atividadeId))

        ' With a multiple parent, ParentFormActivity points at an activity of the source process,
        ' so it is mapped through the import. FormatoAnexo embeds it as _id_, matching the root
        ' name CreateDataAttach builds. For example, mapping 7 to 31 turns "_7_" into "_31_".
        If configuration.IsParentMultiple Then
            Dim currentActivityId As Integer = configuration.ParentFormActivity
            configuration.ParentFormActivity = DrataVia.WFWorkflow.Services.Processo.Import.GetMappedValue(importIdentifier, DrataVia.WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento.Atividade, configuration.ParentFormActivity)
            activity.FormatoAnexo = activity.FormatoAnexo.Replace(String.Format("_{0}_", currentActivityId), String.Format("_{0}_", configuration.ParentFormActivity))
        End If

        ' The activity is saved once, with both the name and the FormatoAnexo rewrites applied.
        DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(activity)

        ' Access list entries are remapped by the import using the same identifier.
        configuration.AccessList = DrataVia.WFWorkflow.Services.Processo.Import.ReplaceAccessList(importIdentifier, configuration.AccessList)

        ' Update is used only when the caller asks for it and a configuration already exists for
        ' the target. Otherwise Add runs, so updateValue True with no stored row still creates
        ' one.
        If updateValue AndAlso FormChildWorkflow.GetInfo(atividadeId) IsNot Nothing Then
            FormChildWorkflow.Update(configuration)
        Else
            FormChildWorkflow.Add(configuration)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of GravaConfig: it serializes the stored configuration with the library's
    ''' object-to-string conversion.
    ''' </summary>
    Public Function RecuperaConfig(ByVal atividadeId As Integer) As String Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.RecuperaConfig
        Return DrataVia.Library.Objects.ConvertObjectToString(FormChildWorkflow.GetInfo(atividadeId))
    End Function


    Public Sub Initialize(Item As Execucao.ItemParametro, ParamId As Integer) Implements Interfaces.IWFLModule.Initialize

    End Sub

    ''' <summary>
    ''' Does no work and reports success; execution goes through ExecMethod.
    ''' </summary>
    Public Function BlindExecute(AtividadeId As Integer) As Boolean Implements Interfaces.IWFLBlindExec.BlindExecute
        Return True
    End Function

    ''' <summary>
    ''' Splits AccessList on ";" and reports each non-blank entry as an access-rule destination. For
    ''' example, "12;;15;" yields two items, 12 and 15. A missing configuration or a blank list
    ''' gives Nothing.
    ''' </summary>
    Public Function RelatedItems(atividadeId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo) Implements Interfaces.IWFLModule.RelatedItems
        Dim frmChildConfig = FormChildWorkflow.GetInfo(atividadeId)

        If frmChildConfig Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(frmChildConfig.AccessList) Then
            Return Nothing
        Else
            Dim itensAcesso As New List(Of String)
            itensAcesso.AddRange(frmChildConfig.AccessList.Split(";"c))
            Dim itensRelacionados As New List(Of DrataVia.WFWorkflow.Objects.RelatedItemsInfo)

            For i As Integer = 0 To itensAcesso.Count - 1
                If Not String.IsNullOrWhiteSpace(itensAcesso(i)) Then itensRelacionados.Add(New DrataVia.WFWorkflow.Objects.RelatedItemsInfo(DrataVia.WFWorkflow.Objects.Constantes.Importacao.TipoMapeamento.RegraDeAcesso_Destino, itensAcesso(i)))
            Next
            Return itensRelacionados
        End If
    End Function
#End Region

    Public Event ReturnItem As DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItemEventHandler Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLModule.ReturnItem

    ''' <summary>
    ''' Maps ExecItem's Boolean result to Sucesso or Erro.
    ''' </summary>
    Public Function ExecMethod(ByRef ExecParams As DrataVia.WFWorkflow.Objects.Execucao.ExecParametros) As DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade Implements DrataVia.WFWorkflow.Objects.Interfaces.IWFLBlindExec.ExecMethod
        If ExecItem(ExecParams) Then
            Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Sucesso
        Else
            Return DrataVia.WFWorkflow.Objects.Constantes.RetornoAtividade.Erro
        End If
    End Function

#Region "Execution"
    ''' <summary>
    ''' Any exception, including invalid FormatoAnexo XML or a template column missing from the
    ''' child rows, is logged and returns False. Finding no parent data is not an error and returns
    ''' True.
    ''' </summary>
    Private Function ExecItem(execParams As DrataVia.WFWorkflow.Objects.Execucao.ExecParametros) As Boolean
        Try
            Dim frmChildConfig As FORMCHILD
            frmChildConfig = FormChildWorkflow.GetInfo(execParams.ItemInfo.AtividadeId)
            ' An Id of 0 is treated the same as having no configuration.
            If frmChildConfig Is Nothing OrElse frmChildConfig.Id = 0 Then Return False

            Dim activity = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(execParams.ItemInfo.AtividadeId)
            If activity Is Nothing Then Return False

            ' The activity's CodigoAutomatico setting is resolved against the current item. When
            ' it is non-empty, the parent record is looked up directly by code. Otherwise the
            ' parent GUID is read from a data attachment already on the item.
            Dim codigoAutomatico As String = DrataVia.WFWorkflow.Services.Tools.TrataCamposDinamicos(activity.LeConfiguracao("CodigoAutomatico", String.Empty), execParams.ItemInfo)

            ' Anexando dados gerados da atividade WFFormChildModule, foi necessário gerar deste modo porque o formulário
            ' pai pode utilizar registros sem feixo do workflow, ex.: Multimídia.
            Dim xmlFormatoAnexo As New System.Xml.XmlDocument()
            ' The children of the template's first element name the columns copied for each child
            ' row.
            xmlFormatoAnexo.LoadXml(activity.FormatoAnexo)

            If Not String.IsNullOrWhiteSpace(codigoAutomatico) Then
                ' A non-numeric code leaves intCodAuto at 0, so the query then filters on
                ' CODIGOAUTOMATICO = 0.
                Dim intCodAuto = 0
                Integer.TryParse(codigoAutomatico, intCodAuto)
                Dim strSql = String.Format("SELECT * FROM {0} P INNER JOIN {1} F ON F.PARENTGUID = P.GUID WHERE P.CODIGOAUTOMATICO = {2}", frmChildConfig.ParentFormAlias, frmChildConfig.ChildFormAlias, intCodAuto)
                Dim cmd As New DataAccess.Controls.DACommand(strSql)
                Dim data As DataTable = DataAccess.DAContext.ExecuteDataTable("SelbeRa", cmd, String.Empty)

                ' Only the first row's GUID is used as the parent GUID. No matching row means no
                ' attachment is created, yet the method still returns True.
                If data IsNot Nothing AndAlso data.Rows.Count > 0 AndAlso data.Rows(0).Item("GUID") IsNot Nothing Then
                    Dim parentGuid As String = data.Rows(0).Item("GUID").ToString()
                    CreateDataAttach(parentGuid, frmChildConfig, xmlFormatoAnexo, execParams.ItemInfo, activity)
                End If
            Else
                Dim parentAttachments As IEnumerable(Of DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo) = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.List(execParams.ItemInfo.ItemProcesso.Item.Id, execParams.ItemInfo.ItemProcesso.ProcessoId, True, True)

                ' An item without attachments has no parent data to copy, and this counts as
                ' success.
                If parentAttachments Is Nothing OrElse parentAttachments.Any = False Then Return True

                Dim parentAttachment As DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo

                ' For a single parent, the newest data attachment whose AliasAtiv equals
                ' ParentFormAlias is chosen. For a multiple parent, it is the newest one from
                ' ParentFormActivity with a blank AliasAtiv. Both searches are limited to the
                ' current item, and the highest Id wins.
                If frmChildConfig.IsParentMultiple = False Then
                    parentAttachment = (From x As DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo In parentAttachments
                                        Where x.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Dados AndAlso
                                                String.IsNullOrWhiteSpace(x.AliasAtiv) = False AndAlso
                                                x.AliasAtiv.Equals(frmChildConfig.ParentFormAlias) AndAlso
                                                x.ItemWorkflowId = execParams.ItemInfo.ItemProcesso.Item.Id
                                        Order By x.Id Descending).FirstOrDefault
                Else
                    parentAttachment = (From x As DrataVia.WFWorkflow.Objects.Interfaces.IWAnexo In parentAttachments
                                        Where x.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Dados AndAlso
                                                x.AtividadeId = frmChildConfig.ParentFormActivity AndAlso
                                                String.IsNullOrWhiteSpace(x.AliasAtiv) AndAlso
                                                x.ItemWorkflowId = execParams.ItemInfo.ItemProcesso.Item.Id
                                        Order By x.Id Descending).FirstOrDefault
                End If

                ' A missing or empty parent attachment ends the step as a success, with nothing
                ' attached.
                If parentAttachment Is Nothing OrElse parentAttachment.Id <= 0 OrElse
                        String.IsNullOrWhiteSpace(parentAttachment.Content) Then Return True

                Dim parentAttachmentXml As New System.Xml.XmlDocument
                parentAttachmentXml.LoadXml(parentAttachment.Content)
                Dim parentGuid As String = String.Empty
                ' Takes the first top-level node that has an Item/GUID path, so only the first
                ' Item's GUID is used. If none is found, parentGuid stays empty and
                ' CreateDataAttach creates nothing.
                For Each xmlNode As System.Xml.XmlNode In parentAttachmentXml.ChildNodes
                    If xmlNode.SelectSingleNode("Item/GUID") IsNot Nothing Then
                        parentGuid = xmlNode.SelectSingleNode("Item/GUID").InnerText
                        Exit For
                    End If
                Next

                CreateDataAttach(parentGuid, frmChildConfig, xmlFormatoAnexo, execParams.ItemInfo, activity)
            End If

            Return True

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Error, "WFFormChildModule.ExecItem()", ex.ToString, Monitoring.EventCodes.WFWorkflowModuleGenericException, Nothing)
            Return False
        End Try
    End Function
#End Region

#Region "Create Data Attach"
    ''' <summary>
    ''' Builds one XML element per child row, holding the template's columns, and stores the result
    ''' as a data attachment. Nothing is created when the GUID is blank or the parent has no child
    ''' rows.
    ''' </summary>
    Private Sub CreateDataAttach(parentGuid As String, fChildConfig As FORMCHILD, xmlFormatoAnexo As System.Xml.XmlDocument, itemInfo As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, activity As DrataVia.WFWorkflow.Objects.Atividade)
        Dim dataChildItems As DataTable = Nothing
        If Not String.IsNullOrWhiteSpace(parentGuid) Then
            dataChildItems = FormChildWorkflow.ListChildItems(fChildConfig.ChildFormAlias, parentGuid)
        End If

        ' For example, alias "Pedido", activity 31, control "grd" and child "Itens" give the root
        ' element <Pedido_31_grd_Itens>. This is the _31_ form that GravaConfig rewrites on
        ' import.
        Dim strRootName As String = fChildConfig.ParentFormAlias

        If fChildConfig.ParentFormActivity <> 0 Then
            strRootName &= String.Concat("_", fChildConfig.ParentFormActivity)
        End If

        If dataChildItems IsNot Nothing AndAlso dataChildItems.Rows.Count > 0 Then
            Dim xmlImput As String = String.Format("<{0}_{1}_{2}>", strRootName, fChildConfig.ParentControlName, fChildConfig.ChildFormAlias)

            For Each rowItem As DataRow In dataChildItems.Rows
                xmlImput &= "<Item>"
                For Each xmlNode As System.Xml.XmlNode In xmlFormatoAnexo.FirstChild.ChildNodes
                    ' Each template node name must be a column of the child rows, or this lookup
                    ' throws and ExecItem returns False.
                    Dim itemValue As String = rowItem(xmlNode.Name).ToString()

                    ' The stored value is replaced by the new file name from CreateFileAttach. If
                    ' that comes back empty, the original value is kept, with DBNull written as an
                    ' empty string.
                    If xmlNode.Attributes("controltype") IsNot Nothing AndAlso xmlNode.Attributes("controltype").Value = "FILEUPLOAD" Then
                        ' Criando cópia de arquivos físicos e atualizando nome dele no item.
                        itemValue = CreateFileAttach(fChildConfig.Id, fChildConfig.AttachAlias, rowItem("CodigoAutomatico").ToString(), rowItem("GUID").ToString(), fChildConfig.ChildFormAlias, itemInfo, If(rowItem(xmlNode.Name).GetType Is GetType(DBNull), "", rowItem(xmlNode.Name).ToString()))
                        If String.IsNullOrWhiteSpace(itemValue) Then
                            itemValue = If(rowItem(xmlNode.Name).GetType Is GetType(DBNull), "", rowItem(xmlNode.Name).ToString())
                        End If
                    End If

                    ' Values are wrapped in CDATA, while node names are written unchanged as
                    ' element names.
                    xmlImput &= String.Format("<{0}><![CDATA[{1}]]></{0}>", xmlNode.Name, itemValue)
                Next
                xmlImput &= "</Item>"
            Next
            xmlImput &= String.Format("</{0}_{1}_{2}>", strRootName, fChildConfig.ParentControlName, fChildConfig.ChildFormAlias)

            ' AtividadeId is the configuration Id, which GravaConfig set to the activity id, and
            ' Nome is taken from the activity name.
            Dim anexoAtual As New DrataVia.WFWorkflow.Objects.AnexoItem
            With anexoAtual
                .AliasAtiv = fChildConfig.AttachAlias
                .AtividadeId = fChildConfig.Id
                .Ativo = True
                ' The declaration is prepended here because xmlImput holds only the element
                ' content.
                .Content = "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & xmlImput
                .Descricao = "Dados gerados a partir da atividade WFFormChildModule"
                .Inclusao = DateTime.Now
                .Item = itemInfo.ItemProcesso.Item
                .ListaAcesso = String.Empty
                .Modulo = "Anexa SubFormulario"
                .Nome = activity.Nome
                .NomeArquivo = String.Empty
                .ProcessoId = itemInfo.Processo.Id
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Dados
                .TipoAnexoInt = 3
                .UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
                .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(itemInfo)
            End With
            DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoAtual)
        End If
    End Sub

    ''' <summary>
    ''' Creates a file attachment record, names the file using the record's new Id, and copies the
    ''' uploaded file from the form's storage folder into the item's folder. It returns the new file
    ''' name, or an empty string when no file name was given.
    ''' </summary>
    Private Function CreateFileAttach(activityId As Integer, attachAlias As String, codigoAutomatico As String, guid As String, formAlias As String, itemInfo As DrataVia.WFWorkflow.Objects.Execucao.ItemParametro, fileName As String) As String
        If Not String.IsNullOrWhiteSpace(fileName) Then
            Dim anexoAtual As New DrataVia.WFWorkflow.Objects.AnexoItem
            Try

                Dim temp As String = fileName
                Dim formulario As Structs.ValueObjects.Formulario

                ' Builds a format pattern with braces doubled so that they survive String.Format.
                ' For example, "Foto.jpg" with alias "Anx" becomes "Anx_Foto_{0}.jpg". A name
                ' without a dot gets {0} at its end instead.
                If fileName.LastIndexOf(".") > -1 Then
                    Dim Ext As String = fileName.Substring(fileName.LastIndexOf(".")).Replace("{", "{{").Replace("}", "}}")
                    fileName = String.Format("{0}_{1}_", attachAlias, fileName.Substring(0, fileName.LastIndexOf(".")).Replace("{", "{{").Replace("}", "}}"))
                    fileName = fileName & "{0}" & Ext
                Else
                    fileName = String.Format("{0}_{1}_", attachAlias, fileName.Replace("{", "{{").Replace("}", "}}"))
                    fileName = fileName & "{0}"
                End If

                With anexoAtual
                    .AliasAtiv = attachAlias
                    .AtividadeId = activityId
                    .Ativo = True
                    .Content = String.Empty
                    .Descricao = String.Format("Arquivo {0} carregado através da atividade {1}", temp, attachAlias)
                    .Inclusao = DateTime.Now
                    .Item = itemInfo.ItemProcesso.Item
                    .ListaAcesso = String.Empty
                    .Modulo = "Anexa SubFormulario"
                    ' Nome uses only the automatic code, so code 105 gives "Anx_Foto_105.jpg".
                    .Nome = String.Format(fileName, codigoAutomatico)
                    .NomeArquivo = String.Empty
                    .ProcessoId = itemInfo.Processo.Id
                    .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Arquivo
                    .TipoAnexoInt = 1
                    .UserId = DrataVia.ValdaRex.Management.Settings.CurrentUser.Id
                    .SubProcessId = DrataVia.WFWorkflow.Services.ItemProcesso.SubProcess.GetSubProcessId(itemInfo)
                End With
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(anexoAtual)

                ' NomeArquivo reads anexoAtual.Id after Create, so the record must be created
                ' first and then saved again. For example, Id 880 gives "Anx_Foto_105_880.jpg".
                anexoAtual.NomeArquivo = String.Format(fileName, String.Concat(codigoAutomatico, "_", anexoAtual.Id))
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(anexoAtual)

                ' Obtendo formulário que se utiliza dos arquivos.
                formulario = DrataVia.SelbeRa.Management.ORMForm.GetInfobyAlias(formAlias)

                ' Informações dos arquivos a serem copiados.
                temp = Path.Combine(DrataVia.SelbeRa.Management.Ferramentas.Diretorios.GetPathName(formulario.PortalId, formulario.AreaId, formulario.Id, DrataVia.SelbeRa.Management.DataTools.CurrentUserId(), True), guid, temp)
                fileName = Path.Combine(DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemInfo.ItemProcesso.Item.Id, True), anexoAtual.NomeArquivo)

                ' Caso tenha sido anexado um arquivo, copiar para o diretório do processo
                If File.Exists(temp) Then
                    File.Copy(temp, fileName)
                End If

                Return anexoAtual.NomeArquivo
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "SelbeRaChildModule.CreateFileAttach()", ex.ToString(), Monitoring.EventCodes.WFWorkflowModuleWarning, Nothing)
                Return anexoAtual.NomeArquivo
            End Try
        Else
            Return String.Empty
        End If
    End Function
#End Region

End Class
