' Takes a JSON POST describing a form fill, writes its values into a form item, and copies any
' files it references or carries as base64 into the item's folder and onto the workflow item as
' attachments. Page_Load reads the body through ReadExecuteParams and hands the parsed parameters
' to UpdateFormFields. That method loads the form's prototype control for its facade and value
' object, then loads or creates the item. It splits the parameters with GetParams into plain and
' file fields and moves files through SaveFile and UpdateFileValues. It then saves the item,
' attaches the fields and copied files, and links new items to the workflow.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Newtonsoft.Json
Imports DrataVia.SelbeRa.Engine
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.Ferramentas
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Toolbox
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.Library
Imports DrataVia.Monitoring

Public Class FormFillerService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The status is set to 400 first, so a request with no usable body ends as 400; 204 is set
    ''' only after UpdateFormFields returns. Clear and End then send an empty body.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim data = ReadExecuteParams(Me.Context)

        Response.StatusCode = 400

        If Not String.IsNullOrWhiteSpace(data) Then
            Dim execItem = JsonConvert.DeserializeObject(Of FormFiller1.SerialItemParametro)(data)
            UpdateFormFields(Tools.GetExecParams(Nothing, execItem.GetItemParametro, False))

            Response.StatusCode = 204
        End If

        Response.Clear()
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns Nothing unless the request is a POST whose content type contains application/json;
    ''' otherwise returns the whole raw body.
    ''' </summary>
    Private Shared Function ReadExecuteParams(ByVal context As HttpContext) As String
        Dim method = context.Request.HttpMethod
        Dim type = context.Request.ContentType?.ToLowerInvariant
        Dim body As String

        If method.Equals("POST", StringComparison.OrdinalIgnoreCase) AndAlso type.Contains("application/json") Then
            Using sr As New StreamReader(context.Request.InputStream)
                ' Rewinding to position 0 makes the read start at the beginning even if the input
                ' stream was already consumed earlier in the request.
                sr.BaseStream.Seek(0, SeekOrigin.Begin)
                body = sr.ReadToEnd
            End Using
        Else
            body = Nothing
        End If

        Return body
    End Function

    ''' <summary>
    ''' The origin control is used only to call LoadControl; when none is given, a fresh Page stands
    ''' in.
    ''' </summary>
    Friend Shared Sub UpdateFormFields(ByVal exParams As FormExecParams, Optional origin As TemplateControl = Nothing)
        origin = If(origin, New System.Web.UI.Page())

        Dim frmConfig As confFormulario = Tools.GetFormConfig(exParams.FormId)
        Dim localPath As String = Diretorios.GetPathName(frmConfig.PortalID, frmConfig.AreaID, frmConfig.Id, DataTools.CurrentUserId(), False)
        ' The control is held as Object, so CloneFacade and CloneValueObject are resolved late, at
        ' run time, against the loaded prototype.
        Dim lt As Object = origin.LoadControl(String.Format("{0}{1}ProtoType.ascx", localPath, frmConfig.Apelido))

        Dim vFacade As Facade = lt.CloneFacade
        Dim vItem As ValueObject = lt.CloneValueObject
        Dim allFileFields = Tools.GetFileFields(vItem)
        vItem.SetProperty("CodigoAutomatico", exParams.ItemId)
        Dim isNewItem As Boolean = True
        Dim newGuid = Guid.NewGuid.ToString()

        ' An ItemId of 0 means a new item with a freshly generated GUID. Otherwise the existing
        ' record is loaded and its own GUID replaces newGuid, so copied files land in that item's
        ' existing folder.
        If (exParams.ItemId = 0) Then
            vItem.SetProperty("GUID", newGuid)
        Else
            vFacade.GetByPK(vItem)
            newGuid = vItem.GetProperty("GUID")
            isNewItem = False
        End If

        ' Plain fields are applied first; file fields are handled in the loop below because their
        ' values must be copied before being stored.
        For Each kp In GetParams(exParams.Params, allFileFields, False)
            vItem.SetProperty(kp.Key, kp.Value)
        Next

        ' --------------- transfere os arquivos to form
        Dim fileParams = GetParams(exParams.Params, allFileFields, True)
        ' Keeps only the first attachable value per field. Keys "foto" and "foto-BASE64" both map
        ' to field "foto": the property ends with the later value, but only one attachment is
        ' made.
        Dim copiedFiles As New Dictionary(Of String, String)

        For Each kp In fileParams
            Dim currFileValue As String = kp.Value
            Dim fileField As String = String.Empty

            ' A key equal to a file property holds a path to copy. A "-BASE64" key holds content
            ' that is decoded into a temp file named by the matching "-FILENAME" key, or
            ' LOADEDCONTENT.BIN. Bare "-FILENAME" keys leave fileField empty and are skipped.
            If (allFileFields.Contains(kp.Key)) Then
                currFileValue = UpdateFileValues(kp.Value, localPath, newGuid, exParams.ItemWorkflowId)
                fileField = kp.Key
            ElseIf (kp.Key.EndsWith("-BASE64")) Then

                Dim fNameField As String = kp.Key.Replace("-BASE64", "-FILENAME")
                Dim fName As String = "LOADEDCONTENT.BIN"

                If (fileParams.ContainsKey(fNameField)) Then
                    fName = fileParams(fNameField)
                End If

                fName = SaveFile(HttpContext.Current.Server.MapPath(localPath), fName, kp.Value)

                currFileValue = UpdateFileValues(fName, localPath, newGuid, exParams.ItemWorkflowId)

                ' The temporary decoded file is removed once UpdateFileValues has copied it into
                ' the item's folder.
                System.IO.File.Delete(fName)
                fileField = kp.Key.Replace("-BASE64", "")
            End If

            If Not String.IsNullOrWhiteSpace(fileField) Then
                vItem.SetProperty(fileField, currFileValue)

                If (Not copiedFiles.ContainsKey(fileField)) AndAlso IsAttachableFile(currFileValue) Then
                    copiedFiles.Add(fileField, currFileValue)
                End If
            End If
        Next
        ' --------------- final da transferência de arquivos

        vFacade.Save(vItem)

        ' The id is read back after Save so that exParams carries the stored item's id into the
        ' attach and link calls below.
        exParams.ItemId = CInt(vItem.GetProperty("CodigoAutomatico"))

        Tools.AttachFormFields(exParams, MngGlossary.GetText("fillform"), FormFiller1.FormModuleGUID, True, True)

        For Each attKey As String In copiedFiles.Keys
            AddFileAttachment(exParams, frmConfig.Apelido, attKey, copiedFiles.Item(attKey))
        Next

        ' Only new items get a workflow link record; existing ones are already linked.
        If (isNewItem) Then
            Dim ligacaoChaves As SelbeRa.Management.DLFormularioItemProcesso = New SelbeRa.Management.DLFormularioItemProcesso()
            ligacaoChaves.Add(exParams.ItemWorkflowId, exParams.ItemId, frmConfig.Apelido, vItem.GetProperty("GUID"), exParams.UserId, exParams.SubprocessId)
        End If
    End Sub

#Region "Functions for Field Update"
    ''' <summary>
    ''' False for blanks, the %%EMPTY%% marker, or a path that fails to map or does not exist on
    ''' disk; MapPath errors are swallowed.
    ''' </summary>
    Private Shared Function IsAttachableFile(ByVal fileValue As String) As Boolean
        If String.IsNullOrWhiteSpace(fileValue) Then
            Return False
        End If

        If (fileValue.Equals("%%EMPTY%%", StringComparison.InvariantCultureIgnoreCase)) Then
            Return False
        End If

        Try
            Return System.IO.File.Exists(HttpContext.Current.Server.MapPath(fileValue))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decodes the base64 content into basePath\TEMP\fileName, creating the folder if needed, and
    ''' returns that physical path. Invalid base64 makes FromBase64String throw to the caller.
    ''' </summary>
    Private Shared Function SaveFile(ByVal basePath As String, ByVal fileName As String, ByVal fileContent As String) As String
        Dim directoryPath As String = Path.Combine(basePath, "TEMP")
        Folders.Create(directoryPath, Nothing)

        Dim filePath As String = Path.Combine(directoryPath, fileName)

        System.IO.File.WriteAllBytes(filePath, System.Convert.FromBase64String(fileContent))

        Return filePath
    End Function

    ''' <summary>
    ''' Values marked %%SKIP%% are dropped. Suffixes are stripped before matching file properties.
    ''' With file properties {"foto"} and keys "nome", "foto-BASE64" and "foto-FILENAME", passing
    ''' True returns the two foto keys and passing False returns "nome".
    ''' </summary>
    Private Shared Function GetParams(baseList As Dictionary(Of String, String), fileProperties As List(Of String), fileFields As Boolean) As Dictionary(Of String, String)
        Dim toRet As New Dictionary(Of String, String)

        If (baseList Is Nothing OrElse baseList.Count = 0) Then
            Return toRet
        End If

        For Each orKey As String In baseList.Keys
            Dim orValue As String = baseList.Item(orKey)

            If (orValue.Equals("%%SKIP%%", StringComparison.InvariantCultureIgnoreCase)) Then
                Continue For
            End If

            ' valor de arquivo será armazenado como "propriedade-field" ou "propriedade-BASE64" ou "propriedade-FILENAME" ou "propriedade"
            Dim realFieldName As String = orKey.Replace("-BASE64", "").Replace("-FILENAME", "")
            Dim isFileField As Boolean = fileProperties.Contains(realFieldName)

            If (fileFields = isFileField) Then
                toRet.Add(orKey, orValue)
            End If
        Next

        Return toRet
    End Function

    ''' <summary>
    ''' The source is treated as a physical path if its first three characters contain ":", such as
    ''' "C:\x". It is a virtual path to map if it contains "/". Otherwise it is a bare name inside
    ''' the workflow item's folder. Short, missing or failing inputs return baseValue unchanged;
    ''' failures are also logged as warnings.
    ''' </summary>
    Private Shared Function UpdateFileValues(ByVal baseValue As String, formPath As String, ByVal newGUID As String, ByVal itemWorkflowId As Int32) As String
        Try
            If (String.IsNullOrWhiteSpace(baseValue) OrElse baseValue.Length < 3) Then
                Return baseValue
            End If

            ' -- identifica o caminho file system para o arquivo no item de processo; sempre inicia o processo de persistência no formulário com CANONICAL PATH
            Dim originPath As String = String.Empty

            If (baseValue.Substring(0, 3).Contains(":")) Then
                originPath = baseValue
            ElseIf (baseValue.Contains("/")) Then
                originPath = HttpContext.Current.Server.MapPath(baseValue)
            Else
                originPath = Path.Combine(DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(itemWorkflowId, True), baseValue)
            End If

            If (Not System.IO.File.Exists(originPath)) Then
                Return baseValue
            End If

            ' -- (pre)cria ou garante cameinho para a cópia no Server
            Dim targetPath As String = String.Format("{0}{1}", formPath, newGUID)
            Folders.Create(HttpContext.Current.Server.MapPath(targetPath), Nothing)
            ' The substring keeps the leading backslash. Form path "/forms/a/", GUID g and source
            ' "C:\in\doc.pdf" give "/forms/a/g\doc.pdf", returned as "/forms/a/g/doc.pdf".
            ' File.Copy does not overwrite, so an existing target throws and the original value is
            ' returned.
            targetPath = String.Format("{0}{1}", targetPath, originPath.Substring(originPath.LastIndexOf("\")))

            System.IO.File.Copy(originPath, HttpContext.Current.Server.MapPath(targetPath))

            Return targetPath.Replace("\", "/")
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.WarningEvent,
                                                                  "FormFiller.UpdateFileValues",
                                                                  ex.ToString, EventCodes.BuildProcData, Nothing)

            Return baseValue
        End Try

    End Function

    ''' <summary>
    ''' Creates the attachment record with an "[ID]" placeholder name, then swaps in the id that
    ''' Create assigned and updates the record. For alias "Cadastro", value "/x/g/doc.pdf" and id
    ''' 57, the stored file name becomes "Cadastro_57_doc.pdf".
    ''' </summary>
    Private Shared Sub AddFileAttachment(ByVal exParams As FormExecParams, ByVal formAlias As String, ByVal fileField As String, ByVal fileValue As String)
        Dim purFileName As String = fileValue.Substring(fileValue.LastIndexOf("/"c) + 1)
        ' 150317 - uso do token [ID] para viabilizar correção de atividade anterior sem acúmulo de anexos
        Dim persistName As String = $"{formAlias}_[ID]_{purFileName}"
        Dim vw As DrataVia.WFWorkflow.Objects.Interfaces.IWItemWorkflow = DrataVia.WFWorkflow.Services.ItemWorkflow.GetInfo(exParams.ItemWorkflowId, New List(Of String)())
        Dim ItemPath As String = DrataVia.WFWorkflow.Services.ItemWorkflow.GetItemPath(vw, True)

        Folders.Create(ItemPath, Nothing)
        Dim ei As EtapaItem = DrataVia.WFWorkflow.Services.ItemProcesso.EtapaItem.GetInfo(exParams.EtapaItemId, Nothing)
        Dim EtapaId As Integer = 0
        ' EtapaId stays 0 when the step item cannot be found.
        If Not ei Is Nothing Then EtapaId = ei.EtapaId

        Dim novoAnexo As AnexoItem = New AnexoItem() With {
            .AliasAtiv = $"{formAlias}_{fileField}",
            .AtividadeId = exParams.ActivityId,
            .Ativo = True,
            .Descricao = String.Format(MngGlossary.GetText("uploadedfile"), fileField, formAlias),
            .Inclusao = Now(),
            .Item = vw,
            .ListaAcesso = String.Empty,
            .Modulo = "Preenche formulário",
            .Nome = purFileName,
            .NomeArquivo = persistName,
            .ProcessoId = exParams.ProcessId,
            .SubProcessId = 0,
            .TipoAnexo = DrataVia.WFWorkflow.Objects.Constantes.TipoAnexo.AnexoPrincipal,
            .UserId = DataTools.CurrentUserId(),
            .EtapaId = EtapaId
        }
        ' 15031 - parametrização da não anexação de novas versões do mesmo arquivo
        novoAnexo.Id = DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Create(novoAnexo, Settings.GetSetting(Of Boolean)("Lorvavex.AppendFormAttachments", False))
        novoAnexo.NomeArquivo = novoAnexo.NomeArquivo.Replace("_[ID]_", $"_{novoAnexo.Id}_")
        DrataVia.WFWorkflow.Services.ItemWorkflow.Anexo.Update(novoAnexo)
        ' The copy happens after Update, so the file on disk carries the final id-bearing name
        ' stored in the record.
        System.IO.File.Copy(HttpContext.Current.Server.MapPath(fileValue), Path.Combine(ItemPath, novoAnexo.NomeArquivo))
    End Sub
#End Region

End Class
