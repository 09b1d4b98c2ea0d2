' Extends the Telerik RadEditor for workflow pages. The constructor sets localization, upload
' limits, allowed document extensions and edit modes, and routes the image, template, flash, media
' and document dialogs through RestrictedFileProvider; BasePath then confines those dialogs to one
' folder. RestrictedFileProvider checks each directory request and upload against the configured
' folders before handing it to the Telerik file system provider. On the first Load the editor
' builds a toolbar group of workflow snippets, a process value dropdown and decision links, whose
' values a registered client script pastes as HTML. The email settings and the Initialized flag
' round-trip through view state in a wrapper object, so the toolbar setup runs on the first load
' and is skipped on later postbacks.
Imports System.Configuration
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI.Widgets
Imports System.IO
Imports DrataVia.Library
Imports Telerik.Web.UI
Imports System.ComponentModel.Design
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex.Management
Imports System.Text
Imports System.Text.RegularExpressions
Imports DrataVia.ValdaRex.ValueObjects

Namespace UI

    Public Class LorvavexHTMLEditor
        Inherits RadEditor

        ''' <summary>
        ''' Serializable so the wrapper can be stored in view state; SaveViewState creates it and
        ''' LoadViewState unpacks it.
        ''' </summary>
        <Serializable()>
        Public Class LorvavexHtmlEditorState
            ''' <summary>
            ''' Whatever RadEditor itself saved; it must be passed back to the base LoadViewState
            ''' unchanged.
            ''' </summary>
            Public Property BaseState As Object
            Public Property ApprovalEmailTitle As String
            Public Property DoNotChangeEmailTitleMessage As String
            Public Initialized As Boolean
        End Class

        ''' <summary>
        ''' Persisted through view state, so once Load has built the toolbar, later postbacks
        ''' restore True and skip that setup.
        ''' </summary>
        Public Property Initialized As Boolean = False

        ''' <summary>
        ''' The base state is wrapped in LorvavexHtmlEditorState. If the state is not that wrapper, it
        ''' goes to the base class unchanged and the custom fields keep their current values.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal state As Object)
            Dim bState As Object = state
            Dim myState As LorvavexHtmlEditorState = TryCast(state, LorvavexHtmlEditorState)
            If Not myState Is Nothing Then
                ' Only the wrapped inner state is given to the base class, which does not know the
                ' wrapper type.
                bState = myState.BaseState
                DoNotChangeEmailTitleMessage = myState.DoNotChangeEmailTitleMessage
                ApprovalEmailTitle = myState.ApprovalEmailTitle
                Initialized = myState.Initialized
            End If
            MyBase.LoadViewState(bState)
        End Sub

        ''' <summary>
        ''' Always returns the wrapper, even when the base state is Nothing, so the custom fields
        ''' survive every postback.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Dim myState As New LorvavexHtmlEditorState
            myState.BaseState = MyBase.SaveViewState()
            myState.ApprovalEmailTitle = Me.ApprovalEmailTitle
            myState.DoNotChangeEmailTitleMessage = Me.DoNotChangeEmailTitleMessage
            myState.Initialized = Me.Initialized
            Return myState
        End Function

        ''' <summary>
        ''' Named in the constructor as the content provider of every file manager, so each browse
        ''' and upload in the editor's dialogs passes through these overrides.
        ''' </summary>
        Public Class RestrictedFileProvider
            Inherits FileSystemContentProvider

            Public Sub New(context As HttpContext, searchPatterns() As String, viewPaths() As String, uploadPaths() As String, deletePaths() As String, selectedUrl As String, selectedItemTag As String)
                MyBase.New(context, searchPatterns, viewPaths, uploadPaths, deletePaths, selectedUrl, selectedItemTag)
            End Sub

            Public Overrides Function ResolveDirectory(path As String) As Widgets.DirectoryItem
                ' When this setting is True, all folder checks are skipped and the base provider
                ' resolves any path.
                If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.BypassEditorFolderCheck", False) Then
                    Return MyBase.ResolveDirectory(path)
                End If
                Dim allowed As Boolean = False
                Dim currentPath As String = HttpContext.Current.Server.MapPath(path)
                ' First test: the requested folder must lie inside at least one view path,
                ' compared as physical folders.
                For Each viewPath In ViewPaths
                    If MappedFolder(path).StartsWith(MappedFolder(viewPath)) Then
                        allowed = True
                        Exit For
                    End If
                Next
                ' Second test: the physical path is turned back into a virtual one by swapping the
                ' physical root for the virtual root and flipping backslashes. For example, with
                ' Root "/app/" and RootPhysical "D:\site\", a path mapping to D:\site\docs\x gives
                ' "/app/docs/x". The original string must match it exactly, so a path written with
                ' "~", ".." or different casing fails even when it maps to an allowed folder.
                Dim checkPath = DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & currentPath.Replace(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.RootPhysical, String.Empty).Replace("\", "/")
                If path <> checkPath Then
                    allowed = False
                End If
                If allowed Then
                    Return MyBase.ResolveDirectory(path)
                Else
                    ' A rejected path is logged as an audit event, and the exception keeps the
                    ' base provider from listing the folder.
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Audit, "HACKER ALERT", "One illegal attempt to access the path " + path + " was intercepted and corrected!", DrataVia.Monitoring.EventCodes.WFP_ILLEGAL_ACCESS, Nothing)
                    Throw New Exception("Access not granted!")
                End If
            End Function

            Public Overrides Function StoreFile(file As UploadedFile, path As String, name As String, ParamArray arguments() As String) As String
                ' The path must lie inside every upload path and contain no "..". The first failure
                ' returns Nothing and the file is not stored.
                For Each uploadPath In UploadPaths
                    If Not MappedFolder(path).StartsWith(MappedFolder(uploadPath)) OrElse path.Contains("..") Then
                        name = Nothing
                        Return name
                    End If
                Next
                Return MyBase.StoreFile(file, path, name, arguments)
            End Function

            ''' <summary>The physical folder of a virtual path, ending in a separator, so that a prefix test stops at whole folder names.</summary>
            Private Shared Function MappedFolder(path As String) As String
                ' The trailing separator keeps sibling folders apart: D:\site\files\ is not a
                ' prefix of D:\site\files2\, although D:\site\files is a prefix of D:\site\files2.
                Return HttpContext.Current.Server.MapPath(path).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            End Function
        End Class

        ''' <summary>
        ''' Defaults to True, but the constructor sets it to False on any request whose path does
        ''' not pass the "wfadmin" test; Load reads it to decide whether to build the snippet
        ''' toolbar.
        ''' </summary>
        Public Property ShowSnippets As Boolean = True

        ''' <summary>
        ''' Together with EtapaId, it must be non-zero (positive for the external variant) before
        ''' the decision dropdown is added.
        ''' </summary>
        Public Property ProcessoId As Integer = 0

        Public Property EtapaId As Integer = 0

        Public Sub New()
            Me.Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture
            Me.LocalizationPath = "~/WFResources/Process/Editor/Localization"
            ' This names the JavaScript function that RegisterScripts emits, so the two must keep
            ' the same name.
            Me.OnClientCommandExecuting = "OnClientCommandExecuting"
            If String.IsNullOrEmpty(Me.ToolsFile) Then
                Me.ToolsFile = "~/WFResources/Process/Editor/WFToolbarMin.xml"
            End If

            ' Each reader that allows uploads contributes one pattern; for example, an extension
            ' "pdf" becomes "*.pdf". If no reader allows uploads, the document manager receives an
            ' empty pattern list.
            Dim allowedExtensions As New ArrayList
            Dim myReaders As Dictionary(Of String, Reader) = DrataVia.ValdaRex.Management.Settings.Readers.GetReaders
            For Each key In myReaders.Keys
                If (myReaders(key).AllowUpload) Then
                    allowedExtensions.Add($"*.{myReaders(key).Extention}")
                End If
            Next
            Me.DocumentManager.SearchPatterns = allowedExtensions.ToArray(GetType(String))


            Me.NewLineMode = EditorNewLineModes.P

            Dim maxSize As Integer = Library.Settings.GetSetting(Of Integer)("ValdaRex.HTMLEditor.MaxUploadSize", 0)
            ' A zero or negative setting leaves the Telerik defaults in place; the media manager's
            ' limit is not set here.
            If maxSize > 0 Then
                Me.ImageManager.MaxUploadFileSize = maxSize
                Me.TemplateManager.MaxUploadFileSize = maxSize
                Me.FlashManager.MaxUploadFileSize = maxSize
                Me.DocumentManager.MaxUploadFileSize = maxSize
            End If

            ' Restrition for content providers
            Dim restrictedProviderClass = GetType(RestrictedFileProvider).AssemblyQualifiedName
            ' The assembly-qualified name lets Telerik create RestrictedFileProvider itself for
            ' each dialog.
            Me.ImageManager.ContentProviderTypeName = restrictedProviderClass
            Me.TemplateManager.ContentProviderTypeName = restrictedProviderClass
            Me.FlashManager.ContentProviderTypeName = restrictedProviderClass
            Me.MediaManager.ContentProviderTypeName = restrictedProviderClass
            Me.DocumentManager.ContentProviderTypeName = restrictedProviderClass

            Me.ImageManager.EnableImageEditor = False
            Me.EditModes = EditModes.Design Or EditModes.Html Or EditModes.Preview
            ' Xor clears the Preview bit that was just set, leaving Design and Html.
            Me.EditModes = (Me.EditModes Xor EditModes.Preview)

            ' Only becomes True when HTML tags are globally disallowed, a role id is configured
            ' and the current user belongs to that role.
            Dim allowAllTags As Boolean = False
            If Not Library.Settings.GetSetting(Of Boolean)("ValdaRex.AllowHTMLTags", True) Then
                If Not String.IsNullOrEmpty(Library.Settings.GetSetting(Of String)("ValdaRex.HTMLTagsRoleId", String.Empty)) Then
                    allowAllTags = DrataVia.ValdaRex.PortalCore.Security.User.IsInRoles(Library.Settings.GetSetting(Of String)("ValdaRex.HTMLTagsRoleId", String.Empty), True, False)
                End If
            End If

            ' IndexOf returns -1 when "wfadmin" is absent, so the test holds for any path that
            ' lacks it, and also when it starts at position 0.
            If System.Web.HttpContext.Current.Request.Path.ToLower.IndexOf("wfadmin") < 1 Then
                If Library.Settings.GetSetting(Of Boolean)("ValdaRex.RemovePublicEditHTML", True) Then
                    ' Public pages lose the HTML and Preview modes entirely when this setting is
                    ' True (the default).
                    Me.EditModes = EditModes.Design
                End If
                Me.ShowSnippets = False
            Else
                If Not Library.Settings.GetSetting(Of Boolean)("ValdaRex.AllowHTMLTags", True) AndAlso Not allowAllTags Then
                    ' At this point Html is set, so Xor removes it and only Design remains for
                    ' users without the tag role.
                    Me.EditModes = Me.EditModes Xor EditModes.Html
                End If
            End If
        End Sub

        Private Sub LorvavexHTMLEditor_Load(sender As Object, e As EventArgs) Handles Me.Load
            ' Scripts and settings are needed on every request, so these calls come before the
            ' Initialized guard.
            Me.RegisterScripts()
            ' This overwrites the two email values that LoadViewState just restored with the
            ' current settings.
            LoadSettings()
            If Me.Initialized Then
                Return
            End If
            Me.Initialized = True
            Dim processId As Integer = 0
            If Not String.IsNullOrEmpty(HttpContext.Current.Request("PROCID")) Then
                ' PROCID arrives encrypted in the query or form; Encryption.DecNumber turns it
                ' into the process id used for the value list below.
                processId = (Encryption.DecNumber(HttpContext.Current.Request("PROCID")))
            End If
            ' Clears any InsertSnippet tool that the tools file placed in a group. For each group
            ' that holds one, the tool found by the editor-wide FindTool is removed from that
            ' group, and the new group below adds its own tool.
            For index = 0 To Me.Tools.Count - 1
                Dim tool As Telerik.Web.UI.EditorTool = Me.Tools(index).FindTool("InsertSnippet")
                If tool IsNot Nothing Then
                    Me.Tools(index).Tools.Remove(Me.FindTool("InsertSnippet"))
                End If
            Next

            If (Me.ShowSnippets) Then
                Dim toolbar As New EditorToolGroup
                Me.Tools.Add(toolbar)

                Dim values As Dictionary(Of String, String) = DrataVia.WFWorkflow.Domain.Context.ContextData.ListItemContextValues
                For Each key In values.Keys
                    ' Each context value becomes a snippet labelled with a "WF - " prefix, for
                    ' example "WF - Usuario" for a key "Usuario".
                    Me.Snippets.Add("WF - " & key, values.Item(key))
                Next
                toolbar.Tools.Add(New EditorTool("InsertSnippet"))
                values = DrataVia.WFWorkflow.Domain.Tools.Dados.GetValueList(processId)
                If values.Keys.Count > 0 Then
                    ' The name "WFValues" is what the client script intercepts: choosing an item
                    ' pastes its value as HTML instead of running an editor command.
                    Dim ddtool As New EditorDropDown("WFValues")
                    ddtool.Text = "Selecione um valor"
                    ddtool.ShowText = True
                    ddtool.Attributes("width") = "200px"
                    ddtool.Attributes("popupwidth") = "220px"
                    ddtool.Attributes("popupheight") = "80px"
                    For Each key In values.Keys
                        ddtool.Items.Add(key, values.Item(key))
                    Next
                    toolbar.Tools.Add(ddtool)
                End If

                ' This adds decision links to the same group, so they appear only when snippets
                ' are shown and only on the first load.
                AddEmailApproval(toolbar)
            End If

        End Sub


        ''' <summary>
        ''' The generated handler checks the command name and, for "WFValues", pastes the item's
        ''' value at the cursor and cancels the default command. It serves the value dropdown and
        ''' both decision dropdowns, which share that name.
        ''' </summary>
        Private Sub RegisterScripts()
            Dim script As New StringBuilder
            script.AppendLine("function OnClientCommandExecuting(editor, args)")
            script.AppendLine(" {")
            script.AppendLine("     var name = args.get_name();")
            script.AppendLine("     var val = args.get_value();")
            script.AppendLine("     if (name == ""WFValues"")")
            script.AppendLine("     {")
            script.AppendLine("         editor.pasteHtml(val);")
            script.AppendLine("         args.set_cancel(true); ")
            script.AppendLine("     }")
            script.AppendLine(" }")
            ' The fixed type and key let ClientScriptManager skip duplicate registrations, so
            ' several editors on one page share a single script block.
            Page.ClientScript.RegisterClientScriptBlock(GetType(String), "WFEditor", script.ToString, True)
        End Sub

        Dim basePathValue As String
        ''' <summary>
        ''' The setter gives the same one-element array to the view, upload and delete paths of all
        ''' five managers; these are the paths the provider's ResolveDirectory and StoreFile compare
        ''' against.
        ''' </summary>
        Public Property BasePath As String
            Get
                Return basePathValue
            End Get
            Set(value As String)
                basePathValue = value
                Dim paths As String() = New String() {basePathValue}

                Me.ImageManager.ViewPaths = paths
                Me.ImageManager.UploadPaths = paths
                Me.ImageManager.DeletePaths = paths

                Me.TemplateManager.ViewPaths = paths
                Me.TemplateManager.UploadPaths = paths
                Me.TemplateManager.DeletePaths = paths

                Me.FlashManager.ViewPaths = paths
                Me.FlashManager.UploadPaths = paths
                Me.FlashManager.DeletePaths = paths

                Me.MediaManager.ViewPaths = paths
                Me.MediaManager.UploadPaths = paths
                Me.MediaManager.DeletePaths = paths

                Me.DocumentManager.ViewPaths = paths
                Me.DocumentManager.UploadPaths = paths
                Me.DocumentManager.DeletePaths = paths
            End Set
        End Property

        Public Sub ClearInterfaceSnippets()
            ' The loop runs backwards so that RemoveAt does not shift items the loop has yet to
            ' visit.
            For index As Integer = Me.Snippets.Count - 1 To 0 Step -1
                Dim snippet As EditorSnippet = Me.Snippets.Item(index)
                ' Matching ignores case, so "%%image1%%" is removed as well as "%%IMAGE1%%".
                If (snippet.Value.Equals("%%breadcrumbs%%", StringComparison.OrdinalIgnoreCase) OrElse snippet.Value.Equals("%%IMAGE1%%", StringComparison.OrdinalIgnoreCase) OrElse snippet.Value.Equals("%%IMAGE2%%", StringComparison.OrdinalIgnoreCase)) Then
                    Me.Snippets.RemoveAt(index)
                End If
            Next
        End Sub

        Public Sub LoadSettings()
            DoNotChangeEmailTitleMessage = Library.Settings.GetSetting(Of String)("WFWorkflow.ExternalEmailApproval.BodyMessage", String.Empty)
            ApprovalEmailTitle = Library.Settings.GetSetting(Of String)("WFWorkflow.ExternalEmailApproval.SubjectFormat", String.Empty)
        End Sub

        Dim _doNotChangeEmailTitleMessage As String
        Public Property DoNotChangeEmailTitleMessage As String
            Get
                ' An empty or whitespace setting falls back to the built-in Portuguese text, so
                ' the mail body is never blank.
                Return If(String.IsNullOrWhiteSpace(_doNotChangeEmailTitleMessage), "favor não alterar o assunto deste email", _doNotChangeEmailTitleMessage)
            End Get
            Set(value As String)
                _doNotChangeEmailTitleMessage = value
            End Set
        End Property

        Dim _approvalEmailTitle As String
        Public Property ApprovalEmailTitle As String
            Get
                ' The default subject template holds placeholders; ExternalEmailApproval fills
                ' only %%Decisao.Nome%% and leaves the others in the link text.
                Return If(String.IsNullOrWhiteSpace(_approvalEmailTitle), "%%Decisao.Nome%%: %%WFLParams.Etapa.Nome%% (item %%WFLParams.Processo.Id%%)", _approvalEmailTitle)
            End Get
            Set(value As String)
                _approvalEmailTitle = value
            End Set
        End Property

        Private Sub AddEmailApproval(toolbar As EditorToolGroup)
            Dim adminEmail As String = Library.Settings.GetSetting(Of String)("WFWorkflow.ExternalEmailApproval", String.Empty)
            ' The address must be letters, digits, dots, underscores or hyphens, then "@", then a
            ' domain whose last label has at least two characters, with case ignored. Any other
            ' value, including an empty one, selects the internal approval links.
            If (Not String.IsNullOrWhiteSpace(adminEmail) AndAlso Regex.IsMatch(adminEmail, "(?si)^[a-z._0-9-]+@[a-z._0-9-]+\.[a-z_0-9-]{2,}$")) Then
                Me.ExternalEmailApproval(toolbar, adminEmail)
            Else
                Me.InternalEmailApproval(toolbar)
            End If
        End Sub

        Private Sub InternalEmailApproval(toolBar As EditorToolGroup)
            ' A zero ProcessoId or EtapaId adds no dropdown.
            If (Me.ProcessoId <> 0 AndAlso Me.EtapaId <> 0) Then
                'Localizar se existe um Modulo Configurado para receber dados do Processo especificado no Content 2E1057DE-5960-400E-B946-6F8371C83413 e  GUID da Configuração
                'se existir adicionar o combo no topo apontando para o WFL.ASPX pGUID
                Dim processoBuffer As List(Of DrataVia.ValdaRex.ValueObjects.Content) = DrataVia.ValdaRex.Management.Content.ListModules("2E1057DE-5960-400E-B946-6F8371C83413", True)
                If processoBuffer IsNot Nothing Then
                    Dim pageId As Integer = 0
                    Dim defPageId As Integer = 0
                    ' A module with no configuration is kept as the fallback page, and a later one
                    ' replaces an earlier one. A module whose semicolon-separated configuration
                    ' lists the process id wins at once and ends the loop.
                    For Each item In processoBuffer
                        Dim metaValues As Hashtable = DrataVia.ValdaRex.Management.Content.GetMetaValues(item.Id)
                        If metaValues Is Nothing OrElse String.IsNullOrEmpty(metaValues("configuration")) Then
                            defPageId = item.PageId
                        Else
                            Dim lst As New List(Of String)
                            lst.AddRange(metaValues("configuration").ToString.Split(";"))
                            ' The integer ProcessoId is compared to the split strings; for
                            ' example, a configuration "12;40" matches process 40.
                            If lst.Contains(ProcessoId) Then
                                pageId = item.PageId
                                Exit For
                            End If
                        End If
                    Next
                    If pageId = 0 Then
                        pageId = defPageId
                    End If
                    If pageId <> 0 Then

                        Dim buffer As New StringBuilder
                        buffer.Append(DrataVia.ValdaRex.Management.PortalPage.GetURL(pageId))
                        ' AppendFormat uses up its own {0} for the stage id, while the literal
                        ' "{0}" appended next stays in the text as a slot that String.Format fills
                        ' with each decision id.
                        buffer.AppendFormat("?ETAPAID={0}&ITEMPRID=%%WFLParams.ItemProcesso.IdCrypt%%", DrataVia.Library.Encryption.EncNumber(EtapaId))
                        buffer.Append("&DECISAOID={0}")
                        Dim decisoesList As IEnumerable(Of Objects.Decisao) = Domain.Decisao.List(EtapaId)
                        If (decisoesList IsNot Nothing AndAlso decisoesList.Count <> 0) Then
                            Dim ddtool As New Telerik.Web.UI.EditorDropDown("WFValues")
                            ddtool.Text = "Selecione uma  decisão"
                            ddtool.ShowText = True
                            ddtool.Attributes("width") = "200px"
                            ddtool.Attributes("popupwidth") = "220px"
                            ddtool.Attributes("popupheight") = "80px"

                            For Each decisaoItem As Objects.Decisao In decisoesList
                                Dim key As String = $"Decisão: {decisaoItem.Nome}"
                                ' Each item's value is a complete anchor that the client script
                                ' pastes into the body; the ITEMPRID placeholder stays unresolved
                                ' in the link.
                                Dim link As String = $"<a href=""{String.Format(buffer.ToString, Encryption.EncNumber(decisaoItem.Id))}"">{key}</a>"
                                ddtool.Items.Add(key, link)
                            Next
                            toolBar.Tools.Add(ddtool)
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub ExternalEmailApproval(toolbar As EditorToolGroup, email As String)
            ' Both ids must be positive, which is stricter than the non-zero test in
            ' InternalEmailApproval.
            If ProcessoId > 0 AndAlso EtapaId > 0 Then
                Dim decisoesList As IEnumerable(Of Objects.Decisao) = Domain.Decisao.List(EtapaId)
                If (decisoesList IsNot Nothing AndAlso decisoesList.Any()) Then
                    Dim ddtool As New Telerik.Web.UI.EditorDropDown("WFValues")
                    ddtool.Text = "Selecione uma  decisão"
                    ddtool.ShowText = True
                    ddtool.Attributes("width") = "200px"
                    ddtool.Attributes("popupwidth") = "220px"
                    ddtool.Attributes("popupheight") = "80px"

                    For Each decisaoItem As Objects.Decisao In decisoesList
                        Dim decisaoCrypt As String = Encryption.EncNumber(decisaoItem.Id)
                        Dim etapaCrypt As String = Encryption.EncNumber(EtapaId)
                        Dim key As String = $"Decisão: {decisaoItem.Nome}"
                        ' Only the decision name is substituted, with case ignored. For example, a
                        ' decision named "Aprovar" with the default template gives the subject
                        ' "Aprovar: %%WFLParams.Etapa.Nome%% (item %%WFLParams.Processo.Id%%)".
                        Dim title As String = Regex.Replace(Me.ApprovalEmailTitle, "(?is)%%Decisao\.Nome%%", decisaoItem.Nome)
                        ' The bracketed [lorvavex:item|etapa|decisao] part of the subject carries the
                        ' ids for the reply. %3c and %3e are the URL-encoded angle brackets around
                        ' the body text.
                        Dim link As String = $"<a href='mailto:{email}?subject={title} [lorvavex:%%WFLParams.ItemProcesso.IdCrypt%%|{etapaCrypt}|{decisaoCrypt}]&body=%3c{DoNotChangeEmailTitleMessage}%3e'>{key}</a>"
                        ' As in the internal variant, the label doubles as the dropdown key, so
                        ' each decision shows as "Decisão: " plus its name.
                        ddtool.Items.Add(key, link)
                    Next

                    toolbar.Tools.Add(ddtool)
                End If
            End If

        End Sub

    End Class

End Namespace
