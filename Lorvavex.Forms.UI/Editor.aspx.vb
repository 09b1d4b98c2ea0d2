' Code-behind for a page that edits a form's HTML layout in a rich text editor. On the first
' request it checks a licence feature and admin access, configures the editor, side links and
' provider styles, then loads the stored layout, migrating it first when required. The form id
' arrives encrypted in the query string and is kept decrypted in view state. The form
' configuration is fetched lazily and cached in a field, and its first successful fetch also sets
' the toolbar link state. Toolbar postbacks answer by registering startup scripts that open popups
' carrying the re-encrypted form id.
Imports Telerik.Web.UI
Imports DrataVia.ValdaRex.PortalCore
Imports Lorvavex.Forms.Providers
Imports System.Web.UI
Imports DrataVia.ValdaRex.ValueObjects.Settings
Imports DrataVia.ValdaRex.PortalCore.Security

Public Class MainEditor
    Inherits System.Web.UI.Page

#Region " Variables "

    ''' <summary>
    ''' Per-request cache behind FormConfigInfo. Nothing means either not fetched yet or not found,
    ''' so a missing form is looked up again on each read. LoadForm may replace it with the migrated
    ''' configuration.
    ''' </summary>
    Private _FormInfo As Objects.FormularioConfig = Nothing

#End Region

#Region " Properties "

    Public ReadOnly Property FormId As Integer
        Get
            ' The id query value is decrypted once and kept in view state, so postbacks still know
            ' the form without the query value. The raw encrypted value is copied into hidFormId.
            ' With no id anywhere, 0 is returned and nothing is stored, so the query is checked
            ' again on the next read.
            If Me.ViewState("FormId") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("id")) Then
                    Me.ViewState.Add("FormId", DrataVia.Library.Encryption.DecNumber(Request("id")))
                    Me.hidFormId.Value = Request("id")
                Else
                    Return 0
                End If
            End If
            Return CInt(Me.ViewState("FormId"))
        End Get
    End Property

    ''' <summary>
    ''' AreaId and PortalId fall back to 0 when no configuration is found. SetupEditor relies on
    ''' AreaId &gt; 0 to decide whether to configure the editor at all.
    ''' </summary>
    Public ReadOnly Property AreaId As Integer
        Get
            If FormConfigInfo Is Nothing Then
                Return 0
            Else
                Return FormConfigInfo.AreaId
            End If
        End Get
    End Property

    Public ReadOnly Property PortalId As Integer
        Get
            If FormConfigInfo Is Nothing Then
                Return 0
            Else
                Return FormConfigInfo.PortalId
            End If
        End Get
    End Property

    Friend ReadOnly Property FormConfigInfo As Objects.FormularioConfig
        Get
            ' The first successful fetch calls RefreshControls as a side effect. RefreshControls
            ' reads this property again, which does not recurse because the field is already set.
            If _FormInfo Is Nothing Then
                _FormInfo = Management.FormConfigManager.GetInfo(FormId)
                If _FormInfo IsNot Nothing Then RefreshControls()
            End If
            Return _FormInfo
        End Get
    End Property

    Protected Overrides ReadOnly Property PageStatePersister As PageStatePersister
        Get
            ' Picks where page state is kept from an application setting: compressed in the page,
            ' in session, or the default persister for any other value.
            Select Case DrataVia.ValdaRex.Management.Settings.AppSettings.ViewstateType
                Case DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Compressed
                    Return New CompressedStatePersister(Me)
                Case DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Session
                    Return New SessionPageStatePersister(Me)
                Case Else
                    Return MyBase.PageStatePersister
            End Select
        End Get
    End Property

#End Region

#Region " Methods "

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Setup and layout loading run only on the first request. Postbacks keep what the controls
        ' already hold, and lnkRefresh re-runs both on demand.
        If Not Page.IsPostBack Then
            ' Response.Redirect with a single argument ends the response by default, so an
            ' unlicensed request never reaches the setup below.
            If Not SELVILOR.License.Manager.IsFeatureLicensed("ED8E462C-FACD-47b0-A6E6-6B082281F43C") Then Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            ' Access is checked against the forms list admin path rather than this page's own
            ' path.
            DrataVia.ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/LorvavexForms/Formularios.aspx")
            SetupPage()
            LoadForm()
        End If
        'Inicio do Cache
        Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
        ' Together with the past expiry set above, these headers stop browsers and shared caches
        ' from storing the page, so each visit shows the current layout.
        Response.Cache.SetCacheability(HttpCacheability.Private)
        Response.Cache.SetValidUntilExpires(False)
        Response.Cache.SetNoStore()
        'Fim
    End Sub

    Private Sub SetupPage()
        SetupControlTexts()
        SetupEditor()
        SetupLinks()
        LoadStyles()
    End Sub

    Private Sub SetupControlTexts()
        ' The glossary "add" text is a format string. Formatting it with an empty argument and
        ' trimming gives the bare verb for the link, while the tooltip fills in the noun.
        lnkInsertFormula.Text = String.Format(DrataVia.Globalization.Glossary.GetText("add"), String.Empty).Trim
        lnkInsertFormula.ToolTip = String.Format(DrataVia.Globalization.Glossary.GetText("add"), Management.MngGlossary.GetText("formula")).Trim
        lnkInsertData.Text = lnkInsertFormula.Text
        lnkInsertData.ToolTip = Management.MngGlossary.GetText("insertdata")
        ltFormulas.Text = Management.MngGlossary.GetText("formulas")
        ltData.Text = Management.MngGlossary.GetText("data")
        lnkCompile.Text = Management.MngGlossary.GetText("generate")
        lnkCompile.ToolTip = Management.MngGlossary.GetText("generate")
        lnkSettings.Text = DrataVia.Globalization.Glossary.GetText("settings")
        lnkSettings.ToolTip = DrataVia.Globalization.Glossary.GetText("settings")
        lnkTest.Text = Management.MngGlossary.GetText("test")
        lnkTest.ToolTip = Management.MngGlossary.GetText("openedit")
        lnkView.Text = Management.MngGlossary.GetText("opencurrent")
        lnkView.ToolTip = Management.MngGlossary.GetText("openlastpub")
        Dim oForm As Objects.Formulario = Management.FormManagement.GetInfo(FormId)
        ' A form that cannot be found shows an empty name instead of failing.
        ltName.Text = If(oForm?.Titulo, String.Empty)
        Page.Title = Management.MngGlossary.GetText("T58")
        ltTitle.Text = Page.Title
        EditDialog.Title = Management.MngGlossary.GetText("fieldconfigs")
    End Sub

    Private Sub SetupEditor()
        ' File managers, filters and client hooks are set only for forms with an area, because
        ' every manager is tied to that area's folder. Without an area, the editor keeps its
        ' markup defaults and no control toolbar is built.
        If AreaId > 0 Then
            Dim Paths(0) As String
            Paths(0) = DrataVia.ValdaRex.Management.Area.GetPath(AreaId)

            With HTMLContent
                ' One single-folder array backs view, upload and delete for the image, Flash,
                ' media, document and template managers, pointing each of them at only the area's
                ' folder.
                .ImageManager = New ImageManagerDialogConfiguration With {.DeletePaths = Paths, .UploadPaths = Paths, .ViewPaths = Paths}
                .FlashManager.ViewPaths = Paths
                .FlashManager.DeletePaths = Paths
                .FlashManager.UploadPaths = Paths

                .MediaManager.ViewPaths = Paths
                .MediaManager.DeletePaths = Paths
                .MediaManager.UploadPaths = Paths

                .DocumentManager.ViewPaths = Paths
                .DocumentManager.DeletePaths = Paths
                .DocumentManager.UploadPaths = Paths

                .TemplateManager.ViewPaths = Paths
                .TemplateManager.DeletePaths = Paths
                .TemplateManager.UploadPaths = Paths

                .Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture

                .SpellCheckSettings.AllowAddCustom = False

                .ValidateRequestMode = ValidateRequestMode.Disabled ' Do not process / validate values
                .NewLineMode = EditorNewLineModes.P
                .Language = DrataVia.ValdaRex.Management.Settings.Request.CurrentCulture

                .EnableFilter(EditorFilters.ConvertToXhtml)
                .EnableFilter(EditorFilters.IndentHTMLContent)
                .EnableFilter(EditorFilters.ConvertCharactersToEntities)
                .EnableFilter(EditorFilters.FixNestedLists)
                .EnableFilter(EditorFilters.RemoveExtraBrakes)
                ' With script removal and encoding off, script content in the layout passes
                ' through the editor's filters unchanged.
                .DisableFilter(EditorFilters.RemoveScripts)
                .DisableFilter(EditorFilters.EncodeScripts)

                .EnableResize = False
                .EditModes = Telerik.Web.UI.EditModes.Design Or Telerik.Web.UI.EditModes.Html
                .ToolbarMode = EditorToolbarMode.Floating

                .LocalizationPath = "/WFResources/FormsWeb/Editor/Localization/"
                .ToolsFile = "/WFResources/FormsWeb/Editor/SelbeRaToolbar.xml"

                ' These are names of client-side functions that the page's script must define.
                .OnClientLoad = "OnClientLoad"
                .OnClientSelectionChange = "OnClientSelectionChange"
                .OnClientPasteHtml = "OnClientPasteHtml"
                .OnClientModeChange = "OnClientModeChange"
            End With

            AddToolbars()
        End If
    End Sub

    Private Sub AddToolbars()
        ' Tools go into the group tagged WFControls from the tools file. It is filled only when
        ' found and still empty; otherwise no tools are added and no script is emitted.
        Me.HTMLContent.Modules.Clear()

        Dim ClickFunctions As New System.Text.StringBuilder

        Dim cModules As IEnumerable(Of ControlProviderBase) = Management.FormModule.ListModules(False)
        If cModules IsNot Nothing AndAlso cModules.Any() Then
            ' Every top-level entry is cast to EditorToolGroup, so an entry of another type in the
            ' tools file would throw here.
            Dim toolGroup As Telerik.Web.UI.EditorToolGroup = Me.HTMLContent.Tools.Cast(Of Object).Where(Function(t) DirectCast(t, Telerik.Web.UI.EditorToolGroup).Tag.Equals("WFControls", StringComparison.OrdinalIgnoreCase)).Select(Function(t) DirectCast(t, Telerik.Web.UI.EditorToolGroup)).FirstOrDefault()
            If toolGroup IsNot Nothing AndAlso toolGroup.Tools.Count <= 0 Then
                ' Ordering by category and then item order sets the button order on the toolbar.
                For Each cMod As ControlProviderBase In (From cm As ControlProviderBase In cModules Order By cm.Category, cm.ItemOrder)
                    Dim ImgPath As String = String.Format("/WFResources/FormsWeb/Tools/Icons/{0}", cMod.Icone)
                    ' The tool name is the cleaned control name. The same cleaned name keys the
                    ' client command below, and the two must match for the button to do anything.
                    toolGroup.Tools.Add(New Telerik.Web.UI.EditorTool(DrataVia.Library.Text.ClearString(cMod.NomeControle)) With {.ImageUrl = ImgPath, .Text = cMod.Titulo})
                    Dim cImg As String = String.Format("/WFResources/FormsWeb/Tools/{0}", cMod.ImagemControle)
                    Dim cEdit As New System.Text.StringBuilder
                    ' A module named DIV (any case) is inserted as an editable div. Every other
                    ' module becomes a placeholder image carrying the module identifier and type.
                    If cMod.NomeControle.ToUpper = "DIV" Then
                        cEdit.Append(String.Format("<div moditemid=""{0}"" ", cMod.Identifier))
                        ' The id value closes and reopens a single-quoted JavaScript string, so
                        ' the browser calls GetNewControlId at insert time. For a control named
                        ' Text, the markup holds id="' + GetNewControlId('Text') + '".
                        cEdit.Append(String.Format(" tipo=""{0}"" id=""' +  GetNewControlId('{1}') + '""", cMod.NomeControle, cMod.NomeControle))
                        ' The trailing &nbsp; leaves a place for the caret after the inserted
                        ' block.
                        cEdit.Append(" class=""divEditorStyle"">&nbsp;</div>&nbsp;")
                    Else
                        cEdit.Append(String.Format("<img moditemid=""{0}"" ", cMod.Identifier))
                        cEdit.Append(String.Format(" tipo=""{0}"" id=""' +  GetNewControlId('{1}') + '""", cMod.NomeControle, cMod.NomeControle))
                        cEdit.Append(String.Format(" src=""{0}"" />", cImg))
                    End If
                    ' The markup is placed inside single quotes in the AddHTMLBlock call, which is
                    ' why the id fragment above breaks out of those quotes.
                    ClickFunctions.AppendLine(String.Format("   Telerik.Web.UI.Editor.CommandList[""{0}""] = function(commandName, editor, args) {{AddHTMLBlock(editor,'{1}');}}", DrataVia.Library.Text.ClearString(cMod.NomeControle), cEdit))
                Next
                ' All command registrations are sent in one script block added to the placeholder.
                Me.phEditorScripts.Controls.Add(New LiteralControl($"<script type=""text/javascript"">{ClickFunctions}</script>"))
            End If
        End If
    End Sub

    Private Sub SetupLinks()
        lnkInsertFormula.Target = "_blank"
        ' Both data links open DSConfiguration in the EditDialog window through radopen and return
        ' false to cancel normal navigation. The formula link also adds ConfigFormulas=true.
        ' Titles are JS-encoded because they sit inside a quoted string literal.
        lnkInsertFormula.NavigateUrl = String.Format("./Popups/DSConfiguration.aspx?FormId={0}&ConfigFormulas=true", DrataVia.Library.Encryption.EncNumber(FormId))
        lnkInsertFormula.Attributes.Add("onclick", $"var ow = window.radopen(this.href, 'EditDialog');ow.set_title('{HttpUtility.JavaScriptStringEncode(Management.MngGlossary.GetText("frmgridFormula"))}');return false;")

        lnkInsertData.Target = "_blank"
        lnkInsertData.NavigateUrl = String.Format("./Popups/DSConfiguration.aspx?FormId={0}", DrataVia.Library.Encryption.EncNumber(FormId))
        lnkInsertData.Attributes.Add("onclick", $"var ow = window.radopen(this.href, 'EditDialog');ow.set_title('{HttpUtility.JavaScriptStringEncode(Management.MngGlossary.GetText("dsconfigs"))}');return false;")

        lnkSettings.NavigateUrl = "javascript:ToggleConfig();"
    End Sub

    Private Sub LoadStyles()
        ' Writes one CSS rule per data source provider, using the provider identifier as a class
        ' name. For example, identifier sql with icon /i/sql.png gives li.sql > label {
        ' background: url('/i/sql.png') top center no-repeat; }. With no providers, the
        ' placeholder is left untouched.
        Dim Providers As IEnumerable(Of DataSourceProvider) = Management.FormsDataSources.ListProviders
        If Providers IsNot Nothing AndAlso Providers.Any() Then
            Dim sbBuffer As System.Text.StringBuilder

            Me.phStyles.Controls.Clear()

            Me.phStyles.Controls.Add(New LiteralControl("<style>"))
            For Each Prov As DataSourceProvider In Providers
                sbBuffer = New System.Text.StringBuilder
                sbBuffer.AppendLine()
                sbBuffer.AppendLine($"    .wf-designer.forms-designer menu#toolbar .content .data-sources li.{Prov.Identifier} > label {{")
                sbBuffer.AppendLine($"        background: url('{Prov.Icon}') top center no-repeat;")
                sbBuffer.AppendLine("    }")
                Me.phStyles.Controls.Add(New LiteralControl(sbBuffer.ToString))
            Next
            Me.phStyles.Controls.Add(New LiteralControl("</style>"))
        End If
    End Sub

    Private Sub LoadForm()
        ' The migrated configuration replaces the cached one before the layout is read, so the
        ' editor shows the migrated layout. A failed migration alerts its message on the client,
        ' yet the result's configuration is still assigned.
        If IsMigrationPending() Then
            Dim oResult = Engine.Compatibility.Migration.MigrateForm(FormConfigInfo.Id)
            If oResult.MigrationOK = False Then Page.ClientScript.RegisterStartupScript(GetType(String), "MIGRATIONERROR", $"alert('{System.Web.HttpUtility.JavaScriptStringEncode(oResult.ErrorMessage)}');", True)
            _FormInfo = oResult.ConfigInfo
        End If
        ' A missing configuration or an empty layout gives a single line break as content. If
        ' cleaning a non-empty layout returns blank, the editor content is left as it was.
        If FormConfigInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(FormConfigInfo.FormLayout) Then
            Dim cHTML As String = Engine.FormsCompiler.HTMLTools.FixHTMLContent(FormConfigInfo.FormLayout)
            If Not String.IsNullOrWhiteSpace(cHTML) Then
                HTMLContent.Content = cHTML
            End If
        Else
            HTMLContent.Content = "<br />"
        End If
    End Sub

    Private Function IsMigrationPending() As Boolean
        ' Returns false whenever the AutomaticMigration setting is true. Otherwise migration is
        ' pending only for a found configuration with an empty layout whose Editor is missing or
        ' 0. For example, with an empty layout, Editor = 0 gives true and Editor = 2 gives false;
        ' a non-empty layout gives false whatever Editor holds.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.AutomaticMigration", False) Then
            Return False
        Else
            Return If(FormConfigInfo Is Nothing OrElse Not String.IsNullOrWhiteSpace(FormConfigInfo.FormLayout), False, If(FormConfigInfo.Editor.HasValue, FormConfigInfo.Editor = 0, True))
        End If
    End Function

    Private Sub btnRefreshDataSources_Click(sender As Object, e As EventArgs) Handles btnRefreshDataSources.Click
        ' These buttons reload one frame's content without rebuilding the page.
        dataSourcesFrame.RefreshContent()
    End Sub

    Private Sub btnRefreshFormulas_Click(sender As Object, e As EventArgs) Handles btnRefreshFormulas.Click
        formulasFrame.RefreshContent()
    End Sub

    Private Sub btnRefreshToolbar_Click(sender As Object, e As EventArgs) Handles btnRefreshToolbar.Click
        RefreshControls()
    End Sub

    Friend Sub ShowFormConfig()
        ' Registering through ScriptManager on pnlToolbar lets the script run on partial postbacks
        ' that update that panel. The key OpenWindow is shared with the popup handlers below, so
        ' only one script with that key is emitted per response.
        ScriptManager.RegisterStartupScript(Me.pnlToolbar, GetType(String), "OpenWindow", "ToggleConfig();", True)
    End Sub

    Friend Sub RefreshPage()
        ScriptManager.RegisterStartupScript(Me.pnlToolbar, GetType(String), "REFRESHPAGE", "RefreshPage();", True)
    End Sub

#End Region

#Region " Traditional Buttons "

    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        ' Rebuilds texts, editor, links and styles, then replaces the editor content with the
        ' stored layout.
        SetupPage()
        LoadForm()
    End Sub

#End Region

#Region " Toolbar "

    Private Sub RefreshControls()
        If FormConfigInfo IsNot Nothing Then
            ' The view link is enabled only when the form has a publication date. In that case the
            ' compile button's background is also moved to position -40px.
            lnkView.Enabled = FormConfigInfo.DataPublicacao.HasValue
            If lnkView.Enabled Then lnkCompile.Attributes.Add("style", "background-position-y:-40px;")
        End If
    End Sub

    Private Sub lnkCompile_Click(sender As Object, e As EventArgs) Handles lnkCompile.Click
        ' Each popup handler re-encrypts the form id for the query string and JS-encodes the
        ' glossary title before passing both to the client OpenPopUp function.
        ScriptManager.RegisterStartupScript(Me.pnlToolbar, GetType(String), "OpenWindow", String.Format("OpenPopUp('./Popups/FormCompile.aspx?FormId={0}','{1}');", DrataVia.Library.Encryption.EncNumber(FormId), HttpUtility.JavaScriptStringEncode(Management.MngGlossary.GetText("frmpublish"))), True)
    End Sub

    Private Sub lnkTest_Click(sender As Object, e As EventArgs) Handles lnkTest.Click
        ScriptManager.RegisterStartupScript(Me.pnlToolbar, GetType(String), "OpenWindow", String.Format("OpenPopUp('/WFAdmin/LorvavexForms/Tests/FormTest.aspx?FormId={0}','{1}');", DrataVia.Library.Encryption.EncNumber(FormId), HttpUtility.JavaScriptStringEncode(Management.MngGlossary.GetText("frmtest"))), True)
    End Sub

    Private Sub lnkView_Click(sender As Object, e As EventArgs) Handles lnkView.Click
        ' Opens the same test page as lnkTest, with VIEWCURRENT=TRUE added.
        ScriptManager.RegisterStartupScript(Me.pnlToolbar, GetType(String), "OpenWindow", String.Format("OpenPopUp('/WFAdmin/LorvavexForms/Tests/FormTest.aspx?FormId={0}&VIEWCURRENT=TRUE','{1}');", DrataVia.Library.Encryption.EncNumber(FormId), HttpUtility.JavaScriptStringEncode(Management.MngGlossary.GetText("frmtest"))), True)
    End Sub

#End Region

End Class
