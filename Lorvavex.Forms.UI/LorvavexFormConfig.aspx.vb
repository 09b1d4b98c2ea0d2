Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Management
Imports Newtonsoft.Json

''' <summary>
''' Configure page of the form module (LorvavexForm.ConfigPage), opened by the content's frame in the page
''' editor: the published form the block shows, the form's sections shown (all when none is chosen) and the
''' actions run after the form is saved, each set through its own configuration control (ActionProvider).
''' The settings are kept as the content's meta value "zuriformconfig", as the module reads them.
''' </summary>
Partial Public Class LorvavexFormConfig
    Inherits System.Web.UI.Page

    Private Const ActionsPath As String = "/WFContent/Modules/LorvavexForms/Modules/"

    Private ReadOnly Property ContentId As Integer
        Get
            Return DrataVia.Library.Encryption.DecNumber(Request("ID"))
        End Get
    End Property

    ''' <summary>
    ''' The block's actions as they stand on the page.
    ''' </summary>
    Private Property Actions As List(Of ActionConfig)
        Get
            Return If(CType(ViewState("Actions"), List(Of ActionConfig)), New List(Of ActionConfig))
        End Get
        Set(value As List(Of ActionConfig))
            ViewState("Actions") = value
        End Set
    End Property

    ''' <summary>
    ''' The provider whose configuration control is open (Nothing: none), and the action it edits (empty: a new one).
    ''' </summary>
    Private Property LoadedProvider As String
        Get
            Return CStr(ViewState("LoadedProvider"))
        End Get
        Set(value As String)
            ViewState("LoadedProvider") = value
        End Set
    End Property
    Private Property EditedAction As String
        Get
            Return CStr(ViewState("EditedAction"))
        End Get
        Set(value As String)
            ViewState("EditedAction") = value
        End Set
    End Property

    Private Sub LorvavexFormConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as the content's other settings pages (ModuleConfig) check.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            TrataRegionalization()
            ' The published forms of the area of the page the block stands on.
            EditorTools.UpdateFormsDropDownList(ddlForms, DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Area.Id)
            ddlActions.DataTextField = "Title"
            ddlActions.DataValueField = "Identifier"
            ddlActions.DataSource = FormActions.ListProviders()
            ddlActions.DataBind()
            RestoreValues()
        ElseIf Not String.IsNullOrEmpty(LoadedProvider) Then
            ' The open configuration control is made again on each post-back, so that it takes back its values.
            LoadActionControl(FormActions.GetProvider(LoadedProvider))
        End If
        Page.Title = MngGlossary.GetText("form")
    End Sub

    Private Sub TrataRegionalization()
        lblFormSel.Text = MngGlossary.GetText("selectform")
        lblseldivs.Text = MngGlossary.GetText("seldivs")
        btnAddAction.Text = String.Format(Glossary.GetText("add", Nothing), "").Trim()
        btnSaveAction.Text = Glossary.GetText("save", Nothing)
        btnCancelAction.Text = Glossary.GetText("cancel", Nothing)
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
    End Sub

    Private Sub RestoreValues()
        Dim metaValues As Hashtable = DrataVia.ValdaRex.Management.Content.GetMetaValues(ContentId)
        Dim stored As String = CStr(metaValues?.Item("zuriformconfig"))
        If String.IsNullOrWhiteSpace(stored) Then Return
        Dim config As ContentModuleConfig = JsonConvert.DeserializeObject(Of ContentModuleConfig)(stored)
        If ddlForms.Items.FindByValue(config.FormAlias) IsNot Nothing Then
            ddlForms.SelectedValue = config.FormAlias
            LoadDIVs(config.SelectedDIVs)
        End If
        Actions = If(config.Actions, New List(Of ActionConfig))
        BindActions()
    End Sub

    Private Sub ddlForms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlForms.SelectedIndexChanged
        LoadDIVs(Nothing)
    End Sub

    ''' <summary>
    ''' The form's sections that a block may show, those given (identifiers separated by ";") checked.
    ''' </summary>
    Private Sub LoadDIVs(selected As String)
        chkDIVs.Items.Clear()
        Dim form As Objects.PublishedForm = Nothing
        If Not String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then form = PublishedForm.GetLastPublished(ddlForms.SelectedValue)
        If form IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(form.Configuration) Then
            Dim divs = Engine.Configuration.ConfigurationManager.GetSelectableDIVS(form)
            If divs IsNot Nothing Then
                chkDIVs.DataTextField = "Apelido"
                chkDIVs.DataValueField = "Identifier"
                chkDIVs.DataSource = divs
                chkDIVs.DataBind()
            End If
        End If
        Dim chosen = If(selected, String.Empty).Split(";"c)
        For Each item As ListItem In chkDIVs.Items
            item.Selected = chosen.Contains(item.Value, StringComparer.OrdinalIgnoreCase)
        Next
        phSelDIVs.Visible = chkDIVs.Items.Count > 0
    End Sub

    Private ReadOnly Property SelectedDIVs As String
        Get
            Return String.Join(";", chkDIVs.Items.Cast(Of ListItem).Where(Function(i) i.Selected).Select(Function(i) i.Value))
        End Get
    End Property

    Private Sub BindActions()
        grdActions.DataSource = Actions.OrderBy(Function(a) a.Order).ToList()
        grdActions.DataBind()
    End Sub

    Private Function LoadActionControl(provider As ActionProvider) As ActionProvider
        phAction.Controls.Clear()
        Dim control As ActionProvider = CType(LoadControl(ActionsPath & provider.ConfigControl), ActionProvider)
        control.ID = "ACTION_" & provider.Identifier
        phAction.Controls.Add(control)
        pnlAction.Visible = True
        Return control
    End Function

    ''' <summary>
    ''' Opens the provider's configuration control for the action given (Nothing: a new one); the control reads
    ''' its settings from the block's settings holding that action only.
    ''' </summary>
    Private Sub ShowAction(provider As ActionProvider, action As ActionConfig)
        LoadedProvider = provider.Identifier
        EditedAction = If(action?.Identifier, String.Empty)
        Dim config As New ContentModuleConfig With {.ContentId = ContentId, .FormAlias = ddlForms.SelectedValue, .SelectedDIVs = SelectedDIVs, .Actions = New List(Of ActionConfig)}
        If action IsNot Nothing Then config.Actions.Add(action)
        LoadActionControl(provider).Initialize(config)
    End Sub

    Private Sub HideAction()
        LoadedProvider = Nothing
        EditedAction = Nothing
        phAction.Controls.Clear()
        pnlAction.Visible = False
    End Sub

    Private Sub btnAddAction_Click(sender As Object, e As EventArgs) Handles btnAddAction.Click
        Dim provider As ActionProvider = FormActions.GetProvider(ddlActions.SelectedValue)
        If provider Is Nothing Then Return
        ' An action that runs once a save is not added twice; the one there is edited instead.
        Dim existing As ActionConfig = Actions.FirstOrDefault(Function(a) provider.Identifier.Equals(a.ModuleIdentifier, StringComparison.OrdinalIgnoreCase))
        If Not provider.SupportsMultipleInstance AndAlso existing IsNot Nothing Then
            ShowAction(provider, existing)
            Return
        End If
        ShowAction(provider, Nothing)
    End Sub

    Private Sub grdActions_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdActions.RowCommand
        Dim list = Actions
        Dim action As ActionConfig = list.FirstOrDefault(Function(a) a.Identifier = CStr(e.CommandArgument))
        If action Is Nothing Then Return
        Select Case e.CommandName
            Case "EditAction"
                Dim provider As ActionProvider = FormActions.GetProvider(action.ModuleIdentifier)
                If provider IsNot Nothing Then ShowAction(provider, action)
            Case "DeleteAction"
                list.Remove(action)
                Actions = list
                HideAction()
                BindActions()
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the configuration that the open control gives: a new action runs after the others.
    ''' </summary>
    Private Sub btnSaveAction_Click(sender As Object, e As EventArgs) Handles btnSaveAction.Click
        Dim provider As ActionProvider = FormActions.GetProvider(LoadedProvider)
        Dim control As ActionProvider = TryCast(If(phAction.Controls.Count > 0, phAction.Controls(0), Nothing), ActionProvider)
        If provider Is Nothing OrElse control Is Nothing Then Return
        Dim list = Actions
        Dim action As ActionConfig = list.FirstOrDefault(Function(a) a.Identifier = EditedAction)
        If action Is Nothing Then
            action = New ActionConfig With {.Identifier = Guid.NewGuid().ToString(), .ModuleIdentifier = provider.Identifier, .Title = provider.Title,
                                            .Order = If(list.Any(), list.Max(Function(a) a.Order), 0) + 1}
            list.Add(action)
        End If
        action.Configuration = control.GetConfiguration()
        Actions = list
        HideAction()
        BindActions()
    End Sub

    Private Sub btnCancelAction_Click(sender As Object, e As EventArgs) Handles btnCancelAction.Click
        HideAction()
    End Sub

    ''' <summary>
    ''' The settings are stored as the module reads them, as FormContainer1 stores the old form module's: the
    ''' content's meta values replaced by the block's settings as JSON.
    ''' </summary>
    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If String.IsNullOrWhiteSpace(ddlForms.SelectedValue) Then
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & MngGlossary.GetText("errselform") & "');", True)
            Return
        End If
        Dim config As New ContentModuleConfig With {.ContentId = ContentId, .FormAlias = ddlForms.SelectedValue, .SelectedDIVs = SelectedDIVs, .Actions = Actions}
        Dim contentConfig As DrataVia.ValdaRex.ValueObjects.ContentConfig = DrataVia.ValdaRex.Management.Content.Config.GetInfo(ContentId)
        contentConfig.MetaValues = DrataVia.Library.Objects.ConvertObjectToString(New Hashtable From {{"zuriformconfig", JsonConvert.SerializeObject(config)}}, System.Configuration.SettingsSerializeAs.Binary)
        If DrataVia.ValdaRex.Management.Content.Config.Update(contentConfig) Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
