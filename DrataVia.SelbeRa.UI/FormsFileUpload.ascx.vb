' A form-embedded user control that lets a user upload one file into a folder tied to the hosting
' form and record, then shows the stored file as an icon plus a download link that can be removed.
' Page_Load reads this control's settings (allowed extensions, sensitive flag, required flag) from
' the hosting form's XML configuration and applies permissions. PreRender points the upload widget
' at folders derived from BaseURL, TempURL and FileURL. The FileUploaded handler saves and
' optionally encrypts the file, then hands its URL to LoadFileInfo, which records UploadedFileName
' and builds the link. State survives postbacks in ViewState, and a data source exchanges the
' stored path through Update and GetControlValue.
Imports ASP = System.Web.UI
Imports System.Security.Cryptography
Imports System.IO

Imports DrataVia.ValdaRex.Management

Imports DrataVia.Library
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Toolbox.Web.UI

Namespace DrataVia.SelbeRa.UI
Public Class FormsFileUpload
    Inherits System.Web.UI.UserControl
    Implements DrataVia.SelbeRa.Toolbox.Web.UI.IObserver, DrataVia.SelbeRa.Toolbox.Web.UI.IControleDiretorios

    ''' <summary>
    ''' Holds the hosting form's XML configuration. It is loaded in Page_Load from the FormsControl
    ''' named FormsControl1. If that control is not found, the document stays empty, so every
    ''' SelectSingleNode lookup returns Nothing and the defaults apply.
    ''' </summary>
    Dim objXmlConfig As System.Xml.XmlDocument

    ''' <summary>
    ''' These three caches are plain fields rather than ViewState, so each request recomputes them
    ''' on first read and creates the folders again if they are missing.
    ''' </summary>
    Private _FileURL As String
    Private _BaseURL As String
    Private _TempURL As String
    Private _Validator As String

#Region "Properties"

    ''' <summary>
    ''' Holds the HTML anchor markup built by LoadFileInfo. Appending "" turns a missing ViewState
    ''' entry into an empty string instead of Nothing.
    ''' </summary>
    Public Property FileLink As String
        Get
            Return Me.ViewState("FileLink" & Me.ClientID) & ""
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FileLink" & Me.ClientID, value)
        End Set
    End Property

    Public Property ToolTip As String
        Get
            Return Me.ViewState("ToolTip" & Me.ClientID) & ""
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("ToolTip" & Me.ClientID, value)
        End Set
    End Property

    ''' <summary>
    ''' An optional name to save uploads under. Only the part before its last dot is kept, and the
    ''' uploaded file's own extension is appended to it.
    ''' </summary>
    Public Property FileName As String
        Get
            Return Me.ViewState("FileName" & Me.ClientID) & ""
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("FileName" & Me.ClientID, value)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the label's text rather than ViewState. Page_Load hides the label on every load.
    ''' </summary>
    Public Property DataSourceFileName As String
        Get
            Return lblConcatName.Text
        End Get
        Set(ByVal value As String)
            lblConcatName.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Disabling hides both the delete button and the upload panel. Enabling shows the upload panel
    ''' again but leaves the delete button as it was.
    ''' </summary>
    Public Property Enabled As Boolean Implements SelbeRa.Toolbox.Web.UI.IControleDiretorios.Enabled, IObserver.Enabled
        Get
            Return asyncUpload.Enabled
        End Get
        Set(value As Boolean)
            Me.ViewState.Add("UploadEnabled" & Me.ClientID, value)
            If Not value Then Me.btnExcluir.Visible = False
            Me.asyncUpload.Enabled = value
            Me.pnlUpload.Visible = value
        End Set
    End Property

    Public WriteOnly Property CssClass As String
        Set(value As String)
            Me.pnlUpload.CssClass = value
            Me.pnlFile.CssClass = value
        End Set
    End Property

    ''' <summary>
    ''' The app-relative URL of the stored file. LoadFileInfo sets it only once the file exists on
    ''' disk, and GetControlValue hands it to the data source.
    ''' </summary>
    Public Property UploadedFileName As String
        Get
            Return Me.ViewState("UploadedFileName" & Me.ClientID) & ""
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("UploadedFileName" & Me.ClientID, value)
        End Set
    End Property

    ''' <summary>
    ''' Built as BaseURL followed by the container's GUID and a slash, so base "/x/" with GUID "g1"
    ''' gives "/x/g1/". Because it ends in a slash, Path.Combine in the upload handler can append a
    ''' file name directly.
    ''' </summary>
    Public ReadOnly Property FileURL As String
        Get
            If Not _FileURL Is Nothing Then Return _FileURL

            Dim sb As New System.Text.StringBuilder(BaseURL)

            sb.Append(GetGUID())
            sb.Append("/")

            _FileURL = sb.ToString

            'Cria o diretório caso não exista
            Library.Folders.Create(Server.MapPath(Me._FileURL), Nothing)

            Return _FileURL
        End Get
    End Property

    ''' <summary>
    ''' Uses -1 and 1 as the portal and area when the form record is not found, and 0 as the
    ''' registration. The trailing slash is guaranteed so later appends never run two path segments
    ''' together.
    ''' </summary>
    Private ReadOnly Property BaseURL As String
        Get
            If Not _BaseURL Is Nothing Then Return _BaseURL
            Dim PortalID As Integer = -1
            Dim AreaID As Integer = 1
            Dim RegistrationID As Integer = 0
            Dim theForm As ValueObjects.Formulario = Management.ORMForm.GetInfo(Me.GetFormID)
            If Not theForm Is Nothing Then
                PortalID = theForm.PortalId
                AreaID = theForm.AreaId
            End If

            Dim sb As New System.Text.StringBuilder()
            sb.Append(Ferramentas.Diretorios.GetPathName(PortalID, AreaID, Me.GetFormID, RegistrationID, False))
            If Not sb.ToString.EndsWith("/") Then sb.Append("/")

            _BaseURL = sb.ToString

            Return _BaseURL
        End Get
    End Property

    ''' <summary>
    ''' An "UPLOADTEMP/" folder under BaseURL. Unlike FileURL, it is shared by every record of the
    ''' form, and it serves as the upload widget's temporary folder.
    ''' </summary>
    Public ReadOnly Property TempURL As String
        Get
            If Not _TempURL Is Nothing Then Return _TempURL

            Dim sb As New System.Text.StringBuilder(BaseURL)
            sb.Append("UPLOADTEMP/")

            _TempURL = sb.ToString

            'Cria o diretório caso não exista
            Library.Folders.Create(Server.MapPath(Me._TempURL), Nothing)

            Return _TempURL
        End Get
    End Property

    ''' <summary>
    ''' Kept only in a field, so the value must be set again on every request.
    ''' </summary>
    Public Property Validator As String
        Get
            Return _Validator
        End Get
        Set(ByVal Value As String)
            _Validator = Value
        End Set
    End Property

#End Region

#Region " Observer "

    Public Property DataSourceProperty As String Implements IObserver.DataSourceProperty
    ''' <summary>
    ''' Value must not be Nothing, because ToString is called on it. A value starting with "/" or
    ''' "\" is treated as a full path, while anything else is taken as relative to FileURL, so
    ''' "a.pdf" becomes FileURL &amp; "a.pdf".
    ''' </summary>
    Public Sub Update(ByVal Value As Object) Implements IObserver.Update
        If Value.ToString.StartsWith("/") OrElse Value.ToString.StartsWith("\") Then
            Me.LoadFileInfo(Value)
        Else
            Me.LoadFileInfo(Me.FileURL & Value)
        End If
    End Sub

    Public Sub Update(Value As Object, isValueFromDB As Boolean) Implements IObserver.Update
        ' The isValueFromDB flag is ignored. Null or blank values are skipped, so they never clear
        ' a file that is already shown.
        If Not String.IsNullOrWhiteSpace(Value) Then Update(Value)
    End Sub

    Public Function GetControlValue() As Object Implements IObserver.GetControlValue
        Return Me.UploadedFileName
    End Function

    Public Property IsLinkableRefresh As Boolean Implements IObserver.IsLinkableRefresh
    Public Sub Refresh(Optional dependenciesOnly As Boolean = False) Implements IObserver.Refresh
        ' Feeds the current UploadedFileName back through Update and ignores dependenciesOnly. An
        ' empty name resolves to the FileURL folder itself, which FileInfo does not report as an
        ' existing file, so nothing is shown.
        Update(GetControlValue())
    End Sub

#End Region

    'controla se página já foi carregada
    Public Property Initialized As Boolean Implements SelbeRa.Toolbox.Web.UI.IControleDiretorios.Initialized
        Get
            ' When the key is missing, the getter stores False through the setter and then ends
            ' without a Return, which yields the Boolean default of False.
            If Me.ViewState("Initialized") Is Nothing Then
                Initialized = False
            Else
                Return Me.ViewState("Initialized")
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("Initialized", value)
        End Set
    End Property

    ''' <summary>
    ''' A semicolon-separated list taken from the Extensoes node. Empty means GetReaderExtensions
    ''' falls back to the registered readers.
    ''' </summary>
    Private Property AllowedExtentions As String
        Get
            Return Me.ViewState("AllowedExtentions")
        End Get
        Set(ByVal value As String)
            Me.ViewState.Add("AllowedExtentions", value)
        End Set
    End Property

    ''' <summary>
    ''' Taken from the Sensivel node. When True, each upload is encrypted right after it is saved.
    ''' </summary>
    Private Property IsSensibleData As Boolean
        Get
            If Me.ViewState("IsSensibleData") Is Nothing Then
                IsSensibleData = False
            Else
                Return Me.ViewState("IsSensibleData")
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState.Add("IsSensibleData", value)
        End Set
    End Property

    ''' <summary>
    ''' The reader definitions, looked up by file extension in GetReaderInfo. They supply the upload
    ''' icon and the extensions that may be uploaded.
    ''' </summary>
    Private _loadedReaders As Dictionary(Of String, ValdaRex.ValueObjects.Reader) = ValdaRex.Management.Settings.Readers.GetReaders()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The concatenated-name label is never displayed, even though DataSourceFileName reads and
        ' writes it.
        Me.lblConcatName.Visible = False

        'Efetuando a amarração do link de download na propriedade de tela
        If Not String.IsNullOrWhiteSpace(FileLink) Then
            ' Controls added at runtime are not rebuilt on postback, so the link literal is added
            ' again from ViewState on every load.
            phFileLink.Controls.Add(New ASP.LiteralControl(FileLink))
        End If

        If objXmlConfig Is Nothing Then
            objXmlConfig = New System.Xml.XmlDocument()
            ' Finds the nearest FormsControl ancestor, then searches inside it for the child named
            ' FormsControl1, whose XmlConfig holds the per-control settings.
            Dim master = Library.Objects.FindParentObject(Of DrataVia.SelbeRa.Toolbox.Web.UI.FormsControl)(Me, String.Empty)
            Dim formscontrol As SelbeRa.Toolbox.Web.UI.FormsControl = Library.Objects.FindChildObject(Of SelbeRa.Toolbox.Web.UI.FormsControl)(master, "FormsControl1")
            If Not formscontrol Is Nothing Then objXmlConfig.LoadXml(formscontrol.XmlConfig)
        End If

        ' Extensions and the sensitive flag are read once and then kept in ViewState for later
        ' postbacks, as long as Initialized stays False.
        If Not Me.Initialized Then

            'Pegando do XML as extensões suportadas e definindo se o dado é sensível
            If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Extensoes") IsNot Nothing _
                               AndAlso Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Extensoes").InnerText) Then

                AllowedExtentions = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Extensoes").InnerText

            Else

                AllowedExtentions = String.Empty 'Total

            End If

            If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Sensivel") IsNot Nothing _
                               AndAlso Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Sensivel").InnerText) Then

                ' CBool accepts "True", "False" or numeric text. Any other non-blank text throws
                ' here.
                IsSensibleData = CBool(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Sensivel").InnerText)

            Else

                IsSensibleData = False

            End If

        End If

        ' Permission checks can only turn an enabled control off, never turn it back on. The
        ' permission check runs before the enclosing DIV's state is applied.
        If Me.Enabled Then Me.Enabled = ControlPermission.EnableVerify(Me)
        Me.Visible = ControlPermission.AccessVerify(Me)
        Dim pnt As Object = Me.Parent
        ' pnt is typed as Object so that the DIV's Enabled property is read late-bound. An enabled
        ' control inside a DIV copies the DIV's Enabled value.
        If pnt.GetType Is GetType(DIV) AndAlso Me.Enabled Then
            Me.Enabled = pnt.Enabled
        End If

        If Library.Settings.GetSetting(Of Boolean)("SelbeRa.EnableJavascriptControlValidation", False) Then
            'Verificação para caso o componente seja obrigatório, setar a classe wfRequiredUpl.
            If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio") IsNot Nothing Then
                If CBool(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Obrigatorio").InnerText) Then
                    ' The Contains guard stops the wfRequiredUpl class from being prefixed again
                    ' on each postback.
                    If Not Me.asyncUpload.CssClass.Contains("wfRequiredUpl") Then
                        Me.asyncUpload.CssClass = "wfRequiredUpl " & Me.asyncUpload.CssClass

                        ' The required message falls back from ObrigatorioMsg to ToolTip to
                        ' Apelido and may end up empty. It is exposed to client script through the
                        ' reqText attribute.
                        Dim erromessage As String = String.Empty
                        If objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg") IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText) Then
                            erromessage = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ObrigatorioMsg").InnerText
                        End If
                        If String.IsNullOrWhiteSpace(erromessage) AndAlso
                           objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip") IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText) Then
                            erromessage = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/ToolTip").InnerText
                        End If
                        If String.IsNullOrWhiteSpace(erromessage) AndAlso
                           objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido") IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText) Then
                            erromessage = objXmlConfig.SelectSingleNode("*/Objetos/" & Me.ID & "/Apelido").InnerText
                        End If

                        Me.asyncUpload.Attributes.Add("reqText", erromessage)
                    End If
                End If
            End If
        End If


        If Me.IsPostBack AndAlso Not String.IsNullOrWhiteSpace(Me.UploadedFileName) Then
            ' Rebuilds the panels and link on postback. If the file has since vanished from disk,
            ' LoadFileInfo clears UploadedFileName.
            Me.LoadFileInfo(Me.UploadedFileName)
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' The widget is configured only while its panel is visible. Event handlers that run after
        ' Load, such as FileUploaded, may already have hidden the panel by loading a file.
        If Me.pnlUpload.Visible And Me.Enabled Then Me.PrepareAsyncUpload()
    End Sub

    Private Sub btnExcluir_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnExcluir.Click
        ' Only the control's state is cleared, so the file on disk is left untouched and the
        ' upload panel comes back.
        Me.pnlUpload.Visible = True
        Me.pnlFile.Visible = False
        Me.FileLink = String.Empty
        Me.DataSourceFileName = String.Empty
        Me.UploadedFileName = String.Empty
        Me.hidFileName.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Turns a file URL into the "file present" view. It resets UploadedFileName first, so any
    ''' early return leaves the control with no file recorded.
    ''' </summary>
    Private Sub LoadFileInfo(ByVal fileName As String)
        Dim fileURL As String = String.Empty
        Try
            If Not fileName Is Nothing Then
                Me.UploadedFileName = String.Empty

                'Caso ultimo caractere seja / deve ser removido
                If fileName.EndsWith("/") Then fileName = fileName.Remove(fileName.LastIndexOf("/"), 1)

                If String.IsNullOrWhiteSpace(fileName) Then Return

                Dim fi As New FileInfo(Me.MapPath(fileName))

                ' A missing file returns here with the panels unchanged and UploadedFileName
                ' empty.
                If Not fi.Exists Then Return


                Me.UploadedFileName = fileName
                Me.pnlUpload.Visible = False
                Me.pnlFile.Visible = True
                Me.lnkIcon.ImageUrl = Me.GetFileIconURL()
                Me.lnkIcon.Target = "_blank"
                Me.hidFileName.Text = fileName

                Dim downloadLink As String = "#"
                ' Names ending in "encrypted" get a decryption link tied to the current user's
                ' name. All other files get a DownloadHandler link that expires 15 minutes from
                ' now.
                If fileName.ToLower.EndsWith("encrypted") Then
                    downloadLink = Library.Encryption.GetDecryptFileURL(fileName, System.Web.HttpContext.Current.User.Identity.Name)
                Else
                    downloadLink = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(fileName, New Guid("3AAA48DC-9426-4270-9B3B-407C8C094769"), Nothing, Now.AddMinutes(15), "")
                End If

                ' The display name is the text after the last "/", with ".encrypted" (10
                ' characters) trimmed off, so "/f/doc.pdf.encrypted" shows as "doc.pdf".
                Dim name As String = fileName.Substring(fileName.LastIndexOf("/") + 1)
                If name.EndsWith(".encrypted") Then
                    name = name.Substring(0, name.Length - 10)
                End If
                ' Both the URL and the name are encoded, so quotes or angle brackets in a file
                ' name cannot break the markup.
                FileLink = String.Format("<a href=""{0}"" target=""_blank"">{1}</a>", _
                                             System.Web.HttpUtility.HtmlAttributeEncode(downloadLink), _
                                             System.Web.HttpUtility.HtmlEncode(name))

                Me.lnkIcon.NavigateUrl = downloadLink

                Me.phFileLink.Controls.Clear()
                Me.phFileLink.Controls.Add(New ASP.LiteralControl(FileLink))
            End If
        Catch ex As Exception
            ex.ToString()
        End Try
    End Sub

    ''' <summary>
    ''' Picks an icon by extension, looking past ".encrypted", so "a.pdf.encrypted" uses the "pdf"
    ''' reader. An unknown extension gets the generic tile, and any error returns an empty string.
    ''' </summary>
    Private Function GetFileIconURL() As String

        Try

            If String.IsNullOrWhiteSpace(Me.UploadedFileName) Then Return String.Format("{0}WFResources/Common/Readers/filetile.gif", ValdaRex.Management.Settings.AppSettings.Paths.Root)

            ' With no dot in the name, LastIndexOf returns -1, so the whole name is used as the
            ' extension.
            Dim extension As String = Me.UploadedFileName.Substring(Me.UploadedFileName.LastIndexOf(".") + 1)
            If extension.Equals("encrypted", StringComparison.InvariantCultureIgnoreCase) Then
                Dim tempName = Me.UploadedFileName.Substring(0, Me.UploadedFileName.LastIndexOf("."))
                extension = tempName.Substring(tempName.LastIndexOf(".") + 1)
            End If

            Dim fileReader As ValdaRex.ValueObjects.Reader = GetReaderInfo(extension)

            If fileReader Is Nothing Then Return String.Format("{0}WFResources/Common/Readers/filetile.gif", ValdaRex.Management.Settings.AppSettings.Paths.Root)

            Return String.Format("{0}WFResources/Common/Readers/{1}", ValdaRex.Management.Settings.AppSettings.Paths.Root, fileReader.Icon)

        Catch ex As Exception

            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Reading TempURL and FileURL here also creates those folders on disk before the widget uses
    ''' them.
    ''' </summary>
    Private Sub PrepareAsyncUpload()

        Me.asyncUpload.Localization.Cancel = "Cancelar"
        Me.asyncUpload.Localization.Remove = "Remover"
        Me.asyncUpload.Localization.Select = "Selecionar"

        'Extensões permitidas do RadAsyncUpload
        Me.asyncUpload.AllowedFileExtensions = GetReaderExtensions()

        'Diretório temporário do RadAsyncUpload
        Me.asyncUpload.TemporaryFolder = Me.Server.MapPath(Me.TempURL)

        'Diretório destino de arquivos
        Me.asyncUpload.TargetFolder = Me.Server.MapPath(Me.FileURL)

        ' The size cap applies unless the RemoveAttachmentSizeLimit setting is True.
        If Not Library.Settings.GetSetting(Of Boolean)("Lorvavex.RemoveAttachmentSizeLimit", False) Then
            'CUSTOMIZAÇÃO
            Me.asyncUpload.MaxFileSize = Constantes.RadUploadFileMaxSize
        End If

    End Sub

    Private Sub asyncUpload_FileUploaded(ByVal sender As System.Object, ByVal e As Telerik.Web.UI.FileUploadedEventArgs) Handles asyncUpload.FileUploaded

        If Not String.IsNullOrWhiteSpace(e.File.FileName) Then

            Dim fileRename As String
            Dim fileName As String
            Dim fileURL As String

            'Salva o arquivo via RadAsyncUplod
            If Not String.IsNullOrWhiteSpace(Me.FileName) Then

                'Retirar os Acentos, caracteres especiais e subistituir os espaços em branco dos anexos - comportamento para os anexo
                Dim extensao As String = If(e.File.FileName.Contains("."), e.File.FileName.Substring(e.File.FileName.LastIndexOf(".")), String.Empty)
                Dim lCount = Me.FileName
                If Me.FileName.Contains(".") Then
                    lCount = Me.FileName.Substring(0, Me.FileName.LastIndexOf("."))
                End If
                fileName = DrataVia.Library.Text.ClearString(lCount)

                fileName = fileName & extensao
            Else
                fileName = e.File.FileName
            End If

            fileURL = Me.FileURL

            ' Spaces become underscores before ClearName runs, and the name is appended to the
            ' folder URL.
            fileURL = IO.Path.Combine(fileURL, Library.Text.ClearName(fileName.Replace(" ", "_")))

            fileRename = Me.Server.MapPath(fileURL)

            ' An existing file with the same name is first renamed to .bkp. If saving the upload
            ' fails, the backup is renamed back and the error is raised again.
            If Files.FileExists(fileRename) Then
                Files.RenameFile(fileRename, fileRename + ".bkp")

                Try
                    e.File.SaveAs(fileRename)
                    Files.DeleteFile(fileRename + ".bkp", Nothing)
                Catch ex As Exception
                    Library.Files.RenameFile(fileRename + ".bkp", fileRename)
                    Throw
                End Try

            Else
                e.File.SaveAs(fileRename)
            End If

            ' The URL gets the last extension of the path EncryptFile returns. If that path ends
            ' in ".encrypted", ".../doc.pdf" becomes ".../doc.pdf.encrypted", which LoadFileInfo
            ' then recognizes.
            If IsSensibleData Then
                fileRename = Library.Encryption.EncryptFile(fileRename, True) 'faz a criptografia
                fileURL = String.Format("{0}.{1}", fileURL, fileRename.Substring(fileRename.LastIndexOf(".") + 1))
            End If

            ' Switches the control to the file view and records the new URL for the data source.
            Me.LoadFileInfo(fileURL)
        End If
    End Sub

    ''' <summary>
    ''' Configured extensions win, so "*.pdf;.docx;" gives {"pdf","docx"}. Otherwise the reader
    ''' extensions marked AllowUpload are used, and with neither, Nothing is returned.
    ''' </summary>
    Private Function GetReaderExtensions() As String()
        'Suportar todas as extensões
        If Not String.IsNullOrWhiteSpace(AllowedExtentions) Then
            Dim exts As New List(Of String)
            For Each ext In AllowedExtentions.Split(";")
                If Not String.IsNullOrWhiteSpace(ext) Then
                    exts.Add(ext.Replace("*", String.Empty).Replace(".", String.Empty))
                End If
            Next
            If exts.Any Then Return exts.ToArray
        End If

        'Suportar extensões cadastradas no Administrador de Files
        If _loadedReaders IsNot Nothing AndAlso _loadedReaders.Any() Then
            Dim extensions As List(Of String) = New List(Of String)

            For i As Integer = 0 To (_loadedReaders.Count - 1)
                If Not String.IsNullOrWhiteSpace(_loadedReaders.ElementAt(i).Value.Extention) Then

                    If _loadedReaders.ElementAt(i).Value.AllowUpload Then
                        extensions.Add(_loadedReaders.ElementAt(i).Value.Extention)
                    End If
                End If
            Next

            If extensions.Any Then Return extensions.ToArray
        End If

        'Nenhuma extensão suportada
        Return Nothing
    End Function

    Private Function GetReaderInfo(ByVal Extension As String) As ValdaRex.ValueObjects.Reader
        ' An exact key lookup with no case folding here, so whether "PDF" matches "pdf" depends on
        ' the dictionary's comparer.
        If _loadedReaders.ContainsKey(Extension) Then
            Return _loadedReaders(Extension)
        End If
        Return Nothing
    End Function

    'Retorna o GUID a ser utilizado na criação do diretório de anexos
    Private Function GetGUID() As String
        ' Walks up the parents to the first one with an interface named IFormsModel and caches its
        ' GUID in ViewState. That keeps the attachment folder stable across postbacks, and an
        ' empty string is cached when no such parent exists.
        Dim objParent As ASP.Control
        Dim sGUID As String = ""

        If Me.ViewState("GUID") Is Nothing Then
            'Verifica se o componente esta dentro de algum container
            objParent = Me.Parent

            While sGUID = "" AndAlso Not objParent Is Nothing
                ' GetInterface matches the interface by simple name, and the DirectCast then
                ' requires it to be the IFormsModel type from SelbeRa.Toolbox.Web.UI.
                If Not objParent.GetType.GetInterface("IFormsModel") Is Nothing Then
                    sGUID = DirectCast(objParent, DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel).GUID
                    objParent = Nothing
                Else
                    objParent = objParent.Parent
                End If
            End While

            Me.ViewState("GUID") = sGUID
        End If

        Return Me.ViewState("GUID")
    End Function

    Private Function GetFormID() As Integer
        ' Follows the same parent walk as GetGUID. The walk stops at the first IFormsModel even if
        ' its FormID is 0, and 0 is cached when nothing is found.
        Dim objParent As ASP.Control
        Dim iFormID As Integer = 0

        If Me.ViewState("FormId") Is Nothing Then
            'Verifica se o componente esta dentro de algum container
            objParent = Me.Parent

            While iFormID = 0 AndAlso Not objParent Is Nothing
                If Not objParent.GetType.GetInterface("IFormsModel") Is Nothing Then
                    iFormID = DirectCast(objParent, DrataVia.SelbeRa.Toolbox.Web.UI.IFormsModel).FormID
                    objParent = Nothing
                Else
                    objParent = objParent.Parent
                End If
            End While

            Me.ViewState("FormId") = iFormID
        End If

        ' The boxed Integer from ViewState is converted back to the function's Integer return
        ' type.
        Return Me.ViewState("FormId")

    End Function

End Class
End Namespace
