' Stores a submitted workflow form as attachments of its workflow item: the form data as XML, each
' sub-form's rows as XML, copies of uploaded files, and a rendered HTML or PDF snapshot of the
' form. GravaAnexosForm is the only public entry, and it reads the saved record's key and GUID
' from the event's value object. It first copies uploaded files and rewrites their paths in the
' XML and HTML. It then stores the data attachments and, last, the snapshot. Form, activity,
' workflow and module settings load lazily through private properties and stay cached on the
' instance.
Imports System.Xml
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library

Public Class FormsTools
    ''' <summary>
    ''' Apelido do formulário que está sendo manuseado
    ''' </summary>
    ''' <remarks></remarks>
    Private Property ApelidoForm As String
    ''' <summary>
    ''' ID da Atividade sendo executada pelo usuário
    ''' </summary>
    ''' <remarks></remarks>
    Private Property AtividadeId As Integer
    ''' <summary>
    ''' Item do Workflow sendo tratado
    ''' </summary>
    ''' <remarks></remarks>
    Private Property ItemProcesso As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso
    ''' <summary>
    ''' ID do subprocesso
    ''' </summary>
    ''' <remarks></remarks>
    Private Property SubprocessId As Integer
    ''' <summary>
    ''' Chave primária gerada automaticamente na tabela do formulário (Form_<apelido>).
    ''' </summary>
    ''' <remarks></remarks>
    Private Property CodigoAutomatico As Integer
    ''' <summary>
    ''' GUID of the saved form record, set in GravaAnexosForm; GetContentSubForm uses it as the
    ''' parent key when listing child rows, so it must be set before any sub-form is read.
    ''' </summary>
    Private Property ItemGUID As String
    ''' <summary>
    ''' Fixed in the constructor, so every form attachment created by one instance shares the same
    ''' inclusion time; CopyAttachmentFile uses the current time instead.
    ''' </summary>
    Private ReadOnly Property CreationDate As System.DateTime
    Private ReadOnly Property ExecUserId As Integer
    Private ReadOnly Property ExecUserName As String

    ''' <summary>
    ''' Backing caches for the lazy properties below; each one is filled on first access and reused
    ''' for the rest of this instance's life.
    ''' </summary>
    Private _ConfigForm As confFormulario
    Private _Atividade As DrataVia.WFWorkflow.Objects.Atividade = Nothing
    Private _WorkflowConfig As confFormularioWorkFlow
    Private _ItemPath As String
    Private _ModuloInfo As DrataVia.WFWorkflow.Objects.Modulo = Nothing
    Private _SubFormModuloInfo As DrataVia.WFWorkflow.Objects.Modulo = Nothing
    Private _MainAttachmentConfig As AtividadeAnexo

    Private ReadOnly Property ConfigForm As confFormulario
        Get
            ' An Id of 0 counts as not loaded, so a lookup that returns an empty record is
            ' repeated on every access instead of being cached.
            If _ConfigForm Is Nothing OrElse _ConfigForm.Id = 0 Then
                Dim bizForm As New DrataVia.SelbeRa.Management.DLFormulario
                _ConfigForm = bizForm.GetInfo_Apelido(ApelidoForm, ExecUserId)
            End If
            Return _ConfigForm
        End Get
    End Property

    Private ReadOnly Property Atividade As DrataVia.WFWorkflow.Objects.Atividade
        Get
            If _Atividade Is Nothing Then
                ' Loaded once by activity id; GravaAnexosForm throws if this comes back Nothing or
                ' without attachments.
                _Atividade = DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.GetInfo(AtividadeId)
            End If
            Return _Atividade
        End Get
    End Property

    Private ReadOnly Property WorkflowConfig As confFormularioWorkFlow
        Get
            ' Same rule as ConfigForm: a cached record with AtividadeId 0 is fetched again.
            If _WorkflowConfig Is Nothing OrElse _WorkflowConfig.AtividadeId = 0 Then
                Dim bizWorkflow As New DrataVia.SelbeRa.Management.DLFormularioWorkFlow
                _WorkflowConfig = bizWorkflow.GetInfo(AtividadeId, ExecUserId)
            End If
            Return _WorkflowConfig
        End Get
    End Property

    Private ReadOnly Property ItemPath As String
        Get
            If String.IsNullOrWhiteSpace(_ItemPath) Then
                ' Computed once; the folder is created on first access, so the PDF and HTML
                ' writers can place files there without checking for it.
                _ItemPath = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(ItemProcesso.Item, True)
                Folders.Create(_ItemPath, Nothing)
            End If
            Return _ItemPath
        End Get
    End Property

    Private ReadOnly Property ModuloInfo As DrataVia.WFWorkflow.Objects.Modulo
        Get
            If _ModuloInfo Is Nothing Then
                ' Module whose title is stamped on the form data and snapshot attachments;
                ' uploaded files copied by CopyAttachmentFile use SubFormModuloInfo instead.
                _ModuloInfo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo("3AAA48DC-9426-4270-9B3B-407C8C094769")
            End If
            Return _ModuloInfo
        End Get
    End Property

    Private ReadOnly Property SubFormModuloInfo As DrataVia.WFWorkflow.Objects.Modulo
        Get
            If _SubFormModuloInfo Is Nothing Then
                _SubFormModuloInfo = DrataVia.WFWorkflow.Services.Configuration.Modulo.GetInfo(WFFormChildModule.AddFormChildModuleGUID)
            End If
            Return _SubFormModuloInfo
        End Get
    End Property

    Private ReadOnly Property MainAttachmentAlias As String
        Get
            ' A non-zero Multiplo gives an empty alias, so MainAttachmentConfig then matches only
            ' FormularioWF attachments with a blank alias. Otherwise the workflow alias is
            ' preferred, with the form alias as fallback; for example, a blank workflow alias with
            ' form PEDIDO gives PEDIDO.
            If WorkflowConfig.Multiplo <> 0 Then
                Return String.Empty
            Else
                If Not String.IsNullOrWhiteSpace(WorkflowConfig.Apelido) Then
                    Return WorkflowConfig.Apelido
                Else
                    Return ApelidoForm
                End If
            End If
        End Get
    End Property

    Private ReadOnly Property MainAttachmentConfig As AtividadeAnexo
        Get
            If _MainAttachmentConfig Is Nothing Then
                ' Picks the first FormularioWF attachment whose alias is blank or equals
                ' MainAttachmentAlias, ignoring case. The result is cached, so UpdateControlType's
                ' changes to its FormatoAnexo are seen by later reads in the same instance.
                _MainAttachmentConfig = Atividade.Anexos.Where(Function(f) f.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.FormularioWF AndAlso (String.IsNullOrWhiteSpace(f.AliasAnexo) OrElse f.AliasAnexo.Equals(MainAttachmentAlias, StringComparison.InvariantCultureIgnoreCase))).Select(Function(f) f).FirstOrDefault
                If _MainAttachmentConfig Is Nothing Then Throw New Exception(String.Format("Configuration not found for HTML attachment in form {0}", ApelidoForm))
            End If
            Return _MainAttachmentConfig
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the FormsTools class
    ''' </summary>
    ''' <param name="apelido">Nickname of the form in the Workflow transaction</param>
    ''' <param name="idAtividade">Identitification of the activity in the Workflow process</param>
    ''' <param name="itemProcessoInfo">Workflow item identification</param>
    ''' <param name="userName">User name executing the request</param>
    ''' <param name="userId">User identification executing the request</param>
    ''' <remarks></remarks>
    Public Sub New(apelido As String, idAtividade As Integer, itemProcessoInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso, userName As String, userId As Integer, idSubprocesso As Integer)
        ' The execution user, activity, item and subprocess are fixed here and used for every
        ' attachment this instance creates.
        _ExecUserId = userId
        _ExecUserName = userName
        ApelidoForm = apelido
        AtividadeId = idAtividade
        ItemProcesso = itemProcessoInfo
        SubprocessId = idSubprocesso
        _CreationDate = System.DateTime.Now
    End Sub

    ''' <summary>
    ''' Runs the whole save for one submitted form. The Container is late-bound and must expose
    ''' IsFormsContext, IsReadOnly, Refresh and RenderControl, and also implement IFormsModel for
    ''' the XML export. The event's value object must carry CodigoAutomatico as an integer string
    ''' and a GUID. Any exception is logged and rethrown, so attachments created before the failure
    ''' stay in place.
    ''' </summary>
    Public Function GravaAnexosForm(Container As Object, e As SelbeRa.Toolbox.Web.UI.SubjectVOEventArgs) As Boolean
        Try
            CodigoAutomatico = Integer.Parse(e.ValueObject.GetProperty("CodigoAutomatico"))
            ItemGUID = e.ValueObject.GetProperty("GUID")
            ' The container is switched out of forms context and into read-only mode, then
            ' refreshed before rendering, so the HTML snapshot shows values rather than editable
            ' inputs.
            Container.IsFormsContext = False
            Dim FormsModel = TryCast(Container, SelbeRa.Toolbox.Web.UI.IFormsModel)

            Container.IsReadOnly = True
            Container.Refresh()

            Dim bformitem As New DLFormularioItemProcesso()
            ' Links the form record to the workflow item with the upper-cased alias before any
            ' attachment is written.
            bformitem.Add(ItemProcesso.Item.Id, CodigoAutomatico, ApelidoForm.ToString.ToUpper, ItemGUID, ExecUserId, SubprocessId)

            ' Checked before any XML or HTML is produced, because each later step reads
            ' Atividade.Anexos.
            If Atividade Is Nothing OrElse Atividade.Anexos Is Nothing OrElse Not Atividade.Anexos.Any Then
                Throw New Exception(String.Format("Activity information for Form Attachments was not found ! [{0}/{1}]", AtividadeId, ApelidoForm))
            End If

            Dim formXmlAttachments As String = FormsModel.GetToXml(ApelidoForm.ToString.ToUpper, ApelidoForm, CodigoAutomatico)
            Dim formHTML As String = GetFormHTML(Container)

            ' Must run before the next two calls: it rewrites both strings ByRef, replacing
            ' uploaded file paths with their copies in the item folder, so the stored XML and
            ' snapshot point at the copies.
            GravaAnexosFormPai(formXmlAttachments, formHTML, e.ValueObject)
            GravaDadosForm(formXmlAttachments)
            GravaFormAnexo(formHTML)
            Return True

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Errors, "GravaAnexosForm", ex.ToString, Monitoring.EventCodes.CoreOperations, Nothing)
            Throw
        End Try

    End Function

#Region " Private methods "

    ''' <summary>
    ''' Renders the container to a string and drops every block between &lt;!--NOPRINT and
    ''' &lt;!--/NOPRINT--&gt;. It then wraps the rest in an HTML document so it can be saved as a
    ''' standalone file.
    ''' </summary>
    Private Function GetFormHTML(Container As Object) As String
        Try
            Dim stringBuilder As New System.Text.StringBuilder
            Dim stringWriter As New System.IO.StringWriter(stringBuilder)
            Dim htmlWriter As New System.Web.UI.HtmlTextWriter(stringWriter)
            Container.RenderControl(htmlWriter)
            Dim conteudo As String = stringBuilder.ToString()

            Dim j As Integer = 0
            While conteudo.IndexOf("<!--NOPRINT") <> -1
                ' j is one past the opening marker, so Substring(0, j - 1) keeps the text before
                ' it, and the +15 skips the whole 15-character closing marker.
                j = conteudo.IndexOf("<!--NOPRINT") + 1
                conteudo = conteudo.Substring(0, j - 1) + conteudo.Substring(conteudo.IndexOf("<!--/NOPRINT-->", j) + 15)
            End While
            ' When the markup has a link tag, the text returned by GetEnclosedContent is moved
            ' into HEAD and removed from the body. Otherwise only a BODY wrapper is added.
            If conteudo.ToLower.IndexOf("<link") <> -1 Then
                Dim headHTML = Library.Text.GetEnclosedContent(conteudo, "<link", "/>", 0, True)
                conteudo = "<HTML><HEAD>" + headHTML + "</HEAD><BODY>" + conteudo.Replace(headHTML, "") + "</BODY></HTML>"
            Else
                conteudo = "<HTML><BODY>" + conteudo + "</BODY></HTML>"
            End If
            Return conteudo
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Errors, "GetFormHTML", ex.ToString, Monitoring.EventCodes.CoreOperations, Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates one FormularioWF attachment per configured FormularioWF entry, with its XML stored
    ''' directly in Content and no file name. The main form's entry is the one with a blank alias or
    ''' an alias equal to the form alias, and it gets the HTML-decoded form XML. Every other entry
    ''' is treated as a sub-form.
    ''' </summary>
    Private Sub GravaDadosForm(xmlValues As String)

        For Each attachConfig In Atividade.Anexos.Where(Function(f) f.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.FormularioWF).Select(Function(f) f)
            If attachConfig.TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.FormularioWF Then

                Dim xmlFormData As String
                If String.IsNullOrWhiteSpace(attachConfig.AliasAnexo) OrElse attachConfig.AliasAnexo.Equals(ApelidoForm, StringComparison.InvariantCultureIgnoreCase) Then
                    xmlFormData = System.Web.HttpUtility.HtmlDecode(xmlValues)
                Else
                    xmlFormData = GetContentSubForm(attachConfig)

                    ' A sub-form with no child rows yields an empty string and gets no attachment
                    ' at all.
                    If String.IsNullOrWhiteSpace(xmlFormData) Then Continue For
                End If

                Dim inf As New AnexoItem
                With inf
                    .Content = xmlFormData
                    .Nome = attachConfig.Nome
                    .AliasAtiv = attachConfig.AliasAnexo
                    .AtividadeId = AtividadeId
                    .Ativo = True
                    .Descricao = String.Format(MngGlossary.GetText("forminfo"), attachConfig.Nome, ExecUserName)
                    .Inclusao = CreationDate
                    .Item = ItemProcesso.Item
                    .ListaAcesso = WorkflowConfig.ListaAcessoAnexo
                    .Modulo = ModuloInfo.Titulo
                    .NomeArquivo = String.Empty
                    .ProcessoId = ItemProcesso.ProcessoId
                    .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.FormularioWF
                    .UserId = ExecUserId
                    .SubProcessId = SubprocessId

                    inf.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(inf)

                    ' An Id below 1 means the attachment was not created; throwing here aborts the
                    ' save through GravaAnexosForm.
                    If inf.Id < 1 Then Throw New Exception(String.Format("Could not insert the attachment {0}/{1} form the form !", attachConfig.Nome, attachConfig.AliasAnexo))
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' When the setting Lorvavex.SalvarAnexoPDF is on, a PDF snapshot is attempted first. The HTML
    ''' snapshot is written when the setting is off or the PDF attempt returns False, so exactly one
    ''' of the two is stored per call.
    ''' </summary>
    Private Sub GravaFormAnexo(htmlContent As String)
        If Library.Settings.GetSetting(Of Boolean)("Lorvavex.SalvarAnexoPDF", False) Then
            If TryGravaPdfFormAnexo() Then
                Return
            End If
        End If

        GravaHTMLFormAnexo(htmlContent)
    End Sub

    ''' <summary>
    ''' Generates a PDF of the form through the forms viewer URL and stores it as a Formulario
    ''' attachment. It returns False, never throwing, when the process record is missing, generation
    ''' fails or any step raises, so the caller can fall back to HTML.
    ''' </summary>
    Private Function TryGravaPdfFormAnexo() As Boolean
        Dim tempPath As String = String.Empty

        Try
            ' The viewer URL needs the id of this item's record for the current process, found
            ' among all process records of the item.
            Dim itemProcessoAtual = (From i In DrataVia.WFWorkflow.Services.ItemProcesso.List(ItemProcesso.Item.Id) Where i.ProcessoId = ItemProcesso.ProcessoId Select i).FirstOrDefault()

            If itemProcessoAtual Is Nothing Then
                Return False
            End If

            Dim urlToPdf = FormsPdfHelper.MontarUrlFormsViewer(AtividadeId, ItemProcesso.Item.Id, CodigoAutomatico, itemProcessoAtual.Id, 0)
            ' The literal [ID] is kept in the temporary name and replaced once the attachment id
            ' is known. For example, PEDIDO with key 42 and attachment id 7 ends as
            ' PEDIDO_42_007.pdf.
            Dim filenameToCreate = $"{ApelidoForm}_{CodigoAutomatico}_[ID].pdf"
            tempPath = IO.Path.Combine(ItemPath, filenameToCreate)

            If Not FormsPdfHelper.GerarPdf(urlToPdf, tempPath) Then
                Return False
            End If

            Dim inf As New AnexoItem
            With inf
                .AliasAtiv = MainAttachmentAlias
                .AtividadeId = AtividadeId
                .Ativo = True
                .Content = String.Empty
                .Descricao = String.Format(MngGlossary.GetText("forminfo"), MainAttachmentConfig.Nome, ExecUserName)
                .Inclusao = CreationDate
                .Item = ItemProcesso.Item
                .ListaAcesso = WorkflowConfig.ListaAcessoAnexo
                .Modulo = ModuloInfo.Titulo
                .Nome = MainAttachmentConfig.Nome
                .NomeArquivo = filenameToCreate
                .ProcessoId = ItemProcesso.ProcessoId
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
                .UserId = ExecUserId
                .SubProcessId = SubprocessId

                inf.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(inf)
                If inf.Id < 1 Then Throw New Exception(String.Format("Could not create PDF attachment for form {0}", ApelidoForm))

                ' The id is padded to at least three digits, so 7 becomes 007 while 1234 stays
                ' 1234; the record is updated first and the file is then moved to the final name.
                Dim archiveName As String = filenameToCreate.Replace("[ID]", inf.Id.ToString("000"))
                inf.NomeArquivo = archiveName
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(inf)

                IO.File.Move(tempPath, IO.Path.Combine(ItemPath, archiveName))
            End With
            Return True
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Errors, "GravaPdfFormAnexo", ex.ToString, Monitoring.EventCodes.CoreOperations, Nothing)
            ' Cleanup of the temporary PDF is best effort; a failure to delete is ignored so the
            ' method can still return False.
            Try
                If Not String.IsNullOrWhiteSpace(tempPath) AndAlso IO.File.Exists(tempPath) Then
                    IO.File.Delete(tempPath)
                End If
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores the rendered HTML as the form's Formulario attachment and writes the file into the
    ''' item folder. Failures are logged as non-stopping events and not rethrown, so the submission
    ''' still completes without a snapshot.
    ''' </summary>
    Private Sub GravaHTMLFormAnexo(htmlContent As String)
        Try
            Dim inf As New AnexoItem
            With inf
                .AliasAtiv = MainAttachmentAlias
                .AtividadeId = AtividadeId
                .Ativo = True
                .Content = String.Empty
                .Descricao = String.Format(MngGlossary.GetText("forminfo"), MainAttachmentConfig.Nome, ExecUserName)
                .Inclusao = CreationDate
                .Item = ItemProcesso.Item
                .ListaAcesso = WorkflowConfig.ListaAcessoAnexo
                .Modulo = ModuloInfo.Titulo
                .Nome = MainAttachmentConfig.Nome
                ' Same naming rule as the PDF: PEDIDO with key 42 becomes PEDIDO_42_[ID].htm, then
                ' PEDIDO_42_007.htm once attachment 7 exists.
                .NomeArquivo = String.Format("{0}_{1}_[ID].htm", ApelidoForm, CodigoAutomatico)
                .ProcessoId = ItemProcesso.ProcessoId
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Formulario
                .UserId = ExecUserId
                .SubProcessId = SubprocessId

                inf.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(inf)
                If inf.Id < 1 Then Throw New Exception(String.Format("Could not insert the HTML attachment for {0}/{1} form the form !", MainAttachmentConfig.Nome, MainAttachmentConfig.AliasAnexo))
                inf.NomeArquivo = inf.NomeArquivo.Replace("[ID]", inf.Id.ToString("000"))
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(inf)

                ' The file is written only after the record holds its final name, so the stored
                ' name and the file on disk agree.
                SelbeRa.Toolbox.File.Write(ItemPath & inf.NomeArquivo, htmlContent, ExecUserId)
            End With
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ExceptionNoStopProcess, "GravaHTMLFormAnexo", ex.ToString, Monitoring.EventCodes.CoreOperations, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the XML for one sub-form attachment from the child rows saved under this form's GUID.
    ''' The element names come from the children of the first node of the attachment's FormatoAnexo,
    ''' and each row becomes one Item element with a CDATA field per format node. It returns an
    ''' empty string when there are no rows.
    ''' </summary>
    Private Function GetContentSubForm(attachConfig As AtividadeAnexo) As String
        Dim childFormAlias = GetChildFormAlias(attachConfig.AliasAnexo, attachConfig.Nome)
        Dim tableChildForm As DataTable = Nothing
        tableChildForm = FormChildWorkflow.ListChildItems(childFormAlias, ItemGUID)

        Dim formatXml As New XmlDocument
        formatXml.LoadXml(attachConfig.FormatoAnexo)

        If tableChildForm IsNot Nothing AndAlso tableChildForm.Rows.Count > 0 Then

            Dim xmlFormlData = String.Format("<{0}>", attachConfig.AliasAnexo)

            For Each rowChildItem As DataRow In tableChildForm.Rows

                xmlFormlData &= "<Item>"
                For Each itemFormat As XmlNode In formatXml.FirstChild.ChildNodes
                    ' Each format node name must match a column of the child table, or the row
                    ' lookup fails.
                    Dim value As String = rowChildItem(itemFormat.Name).ToString()

                    If itemFormat.Attributes("controltype") IsNot Nothing AndAlso itemFormat.Attributes("controltype").Value = "FILEUPLOAD" Then
                        ' Upload fields are copied into the item folder and the value becomes the
                        ' new file name. If the copy fails or the field is empty, the original
                        ' stored value is kept, with DBNull turned into an empty string.
                        value = CopyAttachmentFile(ItemProcesso.Item, ItemProcesso.ProcessoId, attachConfig.Atividade.Id, $"{attachConfig.AliasAnexo}.{itemFormat.Name}", childFormAlias, If(rowChildItem(itemFormat.Name).GetType() = GetType(DBNull), "", rowChildItem(itemFormat.Name).ToString), attachConfig.Atividade.Nome, rowChildItem("CodigoAutomatico"), itemFormat.Name)
                        If String.IsNullOrWhiteSpace(value) Then value = If(rowChildItem(itemFormat.Name).GetType() = GetType(DBNull), "", rowChildItem(itemFormat.Name).ToString)
                    End If

                    xmlFormlData &= String.Format("<{0}><![CDATA[{1}]]></{0}>", itemFormat.Name, value)
                Next
                xmlFormlData &= "</Item>"
            Next

            xmlFormlData &= String.Format("</{0}>", attachConfig.AliasAnexo)
            ' Emitted with an ISO-8859-1 declaration while built as a .NET string; GravaDadosForm
            ' stores it as Content unchanged.
            Return "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & xmlFormlData
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Derives the child form alias by removing a prefix built from the attachment name from the
    ''' attachment alias. Without brackets, a name of Itens-Extra gives the prefix Itens_Extra_, so
    ''' an alias of Itens_Extra_FORMX yields FORMX. With a bracketed name such as [ABC]-Itens whose
    ''' enclosed text is ABC, the name becomes _ABC_Itens and the prefix _ABC_Itens_.
    ''' </summary>
    Private Function GetChildFormAlias(attAlias As String, attName As String) As String
        If attName.StartsWith("[") AndAlso attName.Contains("-") AndAlso attName.Contains("]") Then
            Dim formAlias = DrataVia.Library.Text.GetEnclosedContent(attName, "[", "]", 0, False)

            attName = attName.Replace(String.Format("[{0}]", formAlias), String.Empty)
            attName = attName.Replace("-", String.Format("_{0}_", formAlias)).Trim()
        End If

        Return attAlias.Replace(String.Format("{0}_", attName.Replace("-", "_")), String.Empty)
    End Function

    ''' <summary>
    ''' Copies an attachment file to a new (appended) attachment item in the workflow item
    ''' </summary>
    ''' <param name="itemWorkflow">Workflow item</param>
    ''' <param name="attachAlias">Alias</param>
    ''' <param name="originalPath">Original path</param>
    ''' <returns>Item path inserted in the workflow item directory</returns>
    Private Function CopyAttachmentFile(itemWorkflow As DrataVia.WFWorkflow.Objects.ItemWorkflow, ProcessId As Integer, activityId As Integer, attachAlias As String, formAlias As String, originalPath As String, activityName As String, formRowId As Integer, fieldname As String) As String
        If String.IsNullOrWhiteSpace(originalPath) Then Return Nothing

        Try
            ' The original path is a site-relative path resolved with Server.MapPath, so this
            ' needs a live HTTP context.
            If Not Library.Files.FileExists(System.Web.HttpContext.Current.Server.MapPath(originalPath)) Then
                Throw New Exception(String.Format("Cannot add file {0} to the item. Original file not found.", originalPath))
            End If

            ' The new name keeps only the lower-cased text after the last slash. For example, form
            ' FORMX with attachment id 15 and /up/Foto.PNG gives FORMX_15_foto.png.
            Dim originalName As String = originalPath.Substring(originalPath.LastIndexOf("/") + 1).ToLower
            Dim fileName As String = String.Format("{0}_[ID]_{1}", formAlias, originalName)

            Dim attach As New AnexoItem
            With attach
                .AliasAtiv = attachAlias
                .AtividadeId = activityId
                .Ativo = True
                .Content = String.Empty
                .Descricao = String.Format(MngGlossary.GetText("fileloaded"), fieldname, activityName, formRowId)
                .Inclusao = System.DateTime.Now
                .Item = itemWorkflow
                .ListaAcesso = String.Empty
                .Modulo = SubFormModuloInfo.Titulo
                .Nome = originalName
                .NomeArquivo = fileName
                .ProcessoId = ProcessId
                .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Anexado
                .TipoAnexoInt = CInt(DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.Anexado)
                .UserId = ExecUserId

                ' Whether an existing attachment is appended to depends on the setting
                ' Lorvavex.AppendFormAttachments, defaulting to False.
                Dim attId As Integer = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(attach, Library.Settings.GetSetting(Of Boolean)("Lorvavex.AppendFormAttachments", False))
                .NomeArquivo = .NomeArquivo.Replace("_[ID]_", String.Format("_{0}_", attId))
                DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(attach)

                Dim newFilePath As String = System.IO.Path.Combine(DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemWorkflow.Id, True), attach.NomeArquivo)
                System.IO.File.Copy(System.Web.HttpContext.Current.Server.MapPath(originalPath), newFilePath)

                ' Only the file name is returned, not a path; GravaAnexosFormPai adds the item
                ' path itself.
                Return attach.NomeArquivo
            End With
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.ExceptionNoStopProcess, "Lorvavex.Form.FileAttach", ex.ToString, Monitoring.EventCodes.CoreOperations, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each FILEUPLOAD field of the main attachment format, copies the uploaded file into the
    ''' item folder. It then rewrites the references in both strings: the XML gets the item path
    ''' plus the new name, and the HTML gets the same pair made absolute. UpdateControlType runs
    ''' first, so upload fields marked only in the form's own configuration are included.
    ''' </summary>
    Private Sub GravaAnexosFormPai(ByRef xmlValues As String, ByRef htmlContent As String, formValues As SelbeRa.Toolbox.Entity.IValueObject)
        UpdateControlType()

        Dim formatXml As New XmlDocument
        formatXml.LoadXml(MainAttachmentConfig.FormatoAnexo)
        For Each itemFormat As XmlNode In formatXml.FirstChild.ChildNodes.Cast(Of Object).Where(Function(n) n.Attributes("controltype") IsNot Nothing AndAlso n.Attributes("controltype").Value = "FILEUPLOAD").Select(Function(n) n)
            ' The field's value is read from the submitted value object by the format node name;
            ' an empty value makes CopyAttachmentFile return Nothing and the field is skipped.
            Dim value As String = formValues.GetProperty(itemFormat.Name)
            Dim copyValue = CopyAttachmentFile(ItemProcesso.Item, ItemProcesso.ProcessoId, MainAttachmentConfig.Atividade.Id, $"{MainAttachmentConfig.AliasAnexo}_{itemFormat.Name}", ApelidoForm, value, MainAttachmentConfig.Atividade.Nome, CodigoAutomatico, itemFormat.Name)
            If Not String.IsNullOrWhiteSpace(copyValue) Then
                copyValue = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(ItemProcesso.Item.Id, False) & copyValue
                xmlValues = xmlValues.Replace(value, copyValue)
                ' The first character of each path is dropped before SiteURL is prefixed, so
                ' /up/a.png becomes SiteURL followed by up/a.png, matching how links appear in the
                ' rendered HTML.
                value = ValdaRex.Management.Settings.Request.SiteURL & value.Substring(1)
                copyValue = ValdaRex.Management.Settings.Request.SiteURL & copyValue.Substring(1)
                htmlContent = htmlContent.Replace(value, copyValue)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs its sync only when the format's root lacks release="201801", and stamps that value on
    ''' the root. It reads XmlConfig.xml from the form's directory and takes every Objetos child
    ''' whose Tipo is upload, ignoring case. It then marks the format node of the same name, also
    ''' ignoring case, with controltype FILEUPLOAD.
    ''' </summary>
    Private Sub UpdateControlType()
        Dim formatXml As New XmlDocument
        formatXml.LoadXml(MainAttachmentConfig.FormatoAnexo)
        If formatXml.ChildNodes(0).Attributes("release") Is Nothing OrElse formatXml.ChildNodes(0).Attributes("release").Value <> "201801" Then
            If formatXml.ChildNodes(0).Attributes("release") Is Nothing Then formatXml.ChildNodes(0).Attributes.Append(formatXml.CreateAttribute("release"))
            formatXml.ChildNodes(0).Attributes("release").Value = "201801"

            Dim xmlConf As New XmlDocument
            xmlConf.Load(Ferramentas.Diretorios.GetPathName(ConfigForm.PortalID, ConfigForm.AreaID, ConfigForm.Id, ExecUserId, True) & "XmlConfig.xml")

            Dim formFields = xmlConf.SelectSingleNode("//Objetos").ChildNodes.Cast(Of Object).Select(Function(n) CType(n, XmlNode)).Where(Function(n) n("Tipo") IsNot Nothing AndAlso n("Tipo").InnerText.Equals("upload", StringComparison.InvariantCultureIgnoreCase)).Select(Function(n) n)

            If formFields.Any Then
                Dim changedControlType As Boolean = False

                For Each formField As XmlNode In formFields
                    Dim attForm = formField("Apelido").InnerText
                    Dim attAtiv = formatXml.ChildNodes(0).ChildNodes.Cast(Of Object).Select(Function(n) CType(n, XmlNode)).Where(Function(n) n.Name.Equals(attForm, StringComparison.InvariantCultureIgnoreCase)).Select(Function(n) n).FirstOrDefault
                    If attAtiv IsNot Nothing Then
                        If attAtiv.Attributes("controltype") Is Nothing OrElse attAtiv.Attributes("controltype").Value <> "FILEUPLOAD" Then
                            If attAtiv.Attributes("controltype") Is Nothing Then
                                attAtiv.Attributes.Append(formatXml.CreateAttribute("controltype"))
                            End If
                            attAtiv.Attributes("controltype").Value = "FILEUPLOAD"
                            changedControlType = True
                        End If
                    End If
                Next

                ' The format with the stamp and new controltypes is written back only when at
                ' least one node changed; the activity is then saved, which keeps the updated
                ' format.
                If changedControlType Then
                    MainAttachmentConfig.FormatoAnexo = formatXml.InnerXml
                    DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(Atividade)
                End If
            Else
                ' With no upload fields in the form configuration, the activity is saved as it is.
                DrataVia.WFWorkflow.Services.Processo.Configuration.Atividade.Update(Atividade)
            End If
        End If
    End Sub

#End Region
End Class
