' A portal content module that shows a published form and, after a save, runs the form's
' configured post-save actions in order. On the first request it checks licensing. It then sets up
' the form container from the module's JSON metadata and the query string: alias, version, hidden
' sections and which item to open. Actions whose provider has no execution control run inline. The
' first one that has an execution control switches to a pending list kept in ViewState, and its
' control is rebuilt on each postback until it calls ActionExecReturn. When nothing is left,
' either a close panel or a delayed client redirect back to the page ends the flow.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.PortalCore.ObjectsManagement
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Engine
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Engine.FormControl
Imports Lorvavex.Forms.Objects.FormItem
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Toolbox
Imports SELVILOR.License
Imports Lorvavex.Forms.Providers

Imports DrataVia.Library
Imports System.Collections.Generic
Imports System.Web.UI
Imports Lorvavex.Forms.Engine.ServerControls
Imports MngGlossary = Lorvavex.Forms.Management.MngGlossary

Public Class LorvavexForm
    Inherits ModulesFactory
    Implements ILicensedModule
    Implements IActionExecutionController

    <Serializable()>
    Public Class PendingActionDefs
        Public Property FormData As IFormsDataObject
        Public Property IsPartial As Boolean
        Public Property Actions As List(Of ActionConfig)
    End Class
    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "351A6EC9-1362-456B-B827-7406D72D0CE8"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return $"{GetText(Category)} | {GetText("form")}"
        End Get
    End Property
    Public Overrides ReadOnly Property Category As String
        Get
            Return "selbera"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleOwner As String
        Get
            Return "96907245-3529-4D2A-A8AC-26FA7510A0D7"
        End Get
    End Property
    Public Overrides ReadOnly Property ConfigPage As String
        Get
            Return "LorvavexForm.aspx"
        End Get
    End Property
    Public Overrides ReadOnly Property HideMetadataEditor As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of Metadata)
        Get
            Dim _ListMeta = New List(Of Metadata)
            ' Binds the metadata key whose string value ModuleConfig reads back and deserializes
            ' as JSON.
            Me.AddMetaData(_ListMeta, Metadata.InputTypes.BindControl, "zuriformconfig", "zuriformconfig", "")
            Return _ListMeta
        End Get
    End Property
    Public Function LicenseOK() As Boolean Implements ILicensedModule.LicenseOK
        ' When the setting is missing it defaults to False, so the module reports unlicensed
        ' before the feature check is even made.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.UseLorvavexForms", False) = False Then Return False
        Return Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96")
    End Function
    Public Overrides Function GetText(ByVal nameKey As String) As String
        Dim _Val = MngGlossary.GetText(nameKey)
        ' Falls back to the key itself when the glossary has no text for it. With no translations,
        ' ModuleName would read "selbera | form".
        Return IIf(String.IsNullOrWhiteSpace(_Val), nameKey, _Val)
    End Function
    Private ReadOnly Property ModuleConfig As Lorvavex.Forms.Structs.ContentModuleConfig
        Get
            ' Deserialized once and cached in ViewState. Blank metadata returns Nothing without
            ' caching, so every access re-reads the metadata until a value exists.
            If ViewState("ModuleConfig") Is Nothing Then
                Dim _Cfg As String = GetMetaValue("zuriformconfig")
                If String.IsNullOrWhiteSpace(_Cfg) Then Return Nothing
                ViewState.Add("ModuleConfig", Newtonsoft.Json.JsonConvert.DeserializeObject(Of Lorvavex.Forms.Structs.ContentModuleConfig)(_Cfg))
            End If
            Return DirectCast(ViewState("ModuleConfig"), Lorvavex.Forms.Structs.ContentModuleConfig)
        End Get
    End Property
    Private ReadOnly Property FormItemId As Integer
        Get
            If ViewState("FormItemId") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("FORMITEMID")) Then
                    ' The decoded value is signed, and LoadForm relies on the sign: positive opens
                    ' the item for editing and negative opens it disabled. When the parameter is
                    ' absent, 0 is cached.
                    ViewState.Add("FormItemId", DrataVia.Library.Encryption.DecNumber(Request("FORMITEMID")))
                Else
                    ViewState.Add("FormItemId", 0)
                End If
            End If
            Return CInt(ViewState("FormItemId"))
        End Get
    End Property
    Friend ReadOnly Property FormItemGUID As String
        Get
            If ViewState("FormItemGUID") Is Nothing Then
                ' Taken raw from the query string without decoding. An empty string is cached when
                ' the parameter is absent.
                If Not String.IsNullOrWhiteSpace(Request("FRMGUID")) Then
                    ViewState.Add("FormItemGUID", Request("FRMGUID"))
                Else
                    ViewState.Add("FormItemGUID", String.Empty)
                End If
            End If
            Return CStr(ViewState("FormItemGUID"))
        End Get
    End Property
    Friend ReadOnly Property ItemWorkflowId As Integer
        Get
            If ViewState("ItemWorkflowId") Is Nothing Then
                If Not String.IsNullOrWhiteSpace(Request("FRMITEMID")) Then
                    ' Read from FRMITEMID, a different parameter from FORMITEMID. It is decoded
                    ' the same way and falls back to 0.
                    ViewState.Add("ItemWorkflowId", DrataVia.Library.Encryption.DecNumber(Request("FRMITEMID")))
                Else
                    ViewState.Add("ItemWorkflowId", 0)
                End If
            End If
            Return CInt(ViewState("ItemWorkflowId"))
        End Get
    End Property

    ''' <summary>
    ''' A non-empty path means an action control is waiting for the user. LoadActionControl rebuilds
    ''' it from this path and LoadedCFGControlId on every request, and ProcessPendingActions treats
    ''' an empty path as meaning all work is done.
    ''' </summary>
    Private Property LoadedCFGControlPath As String
        Get
            Return ViewState("LoadedCFGControlPath")
        End Get
        Set(value As String)
            ViewState.Add("LoadedCFGControlPath", value)
        End Set
    End Property
    Private Property LoadedCFGControlId As String
        Get
            Return ViewState("LoadedCFGControlId")
        End Get
        Set(value As String)
            ViewState.Add("LoadedCFGControlId", value)
        End Set
    End Property
    ''' <summary>
    ''' Nothing until an action with an execution control is reached after a save.
    ''' FormControlDataSaved uses that to decide whether to show the close panel itself.
    ''' </summary>
    Private Property PendingActions As PendingActionDefs
        Get
            If ViewState("PendingActions") Is Nothing Then Return Nothing
            Return ViewState("PendingActions")
        End Get
        Set(value As PendingActionDefs)
            ViewState.Add("PendingActions", value)
        End Set
    End Property
    ''' <summary>
    ''' Captured at save time so that the close button and the final client redirect return to the
    ''' same portal page.
    ''' </summary>
    Private Property FormURL As String
        Get
            Return ViewState("FormURL")
        End Get
        Set(value As String)
            ViewState.Add("FormURL", value)
        End Set
    End Property

    ''' <summary>
    ''' The license check here calls Manager.IsFeatureLicensed directly and does not consult the
    ''' setting used by LicenseOK.
    ''' </summary>
    Private Sub LorvavexForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            If Not Manager.IsFeatureLicensed("502B4428-8C02-4fcf-AC19-A0CC2505BD96") Then
                DrataVia.Monitoring.Events.Raise(EventTypes.Error, "SelbeRa Container", "Client license not found for SelbeRa module", EventCodes.Generic, Nothing)
                Me.HideMe()
                Exit Sub
            End If
            If ModuleConfig IsNot Nothing Then LoadForm()
        End If
        ' These run on every request, postbacks included, because dynamically loaded controls and
        ' handlers added with AddHandler are not restored by ASP.NET on their own.
        LoadActionControl()
        AddHandler LorvavexFormContainer.FormDataSaved, AddressOf FormControlDataSaved
    End Sub

    Private Sub LoadForm()
        LorvavexFormContainer.FormAlias = ModuleConfig.FormAlias
        ' In portal edit mode the form is rendered but disabled.
        LorvavexFormContainer.Enabled = Not DrataVia.ValdaRex.Management.Settings.Request.IsEditMode
        Dim _Form As Objects.PublishedForm = Management.PublishedForm.GetLastPublished(ModuleConfig.FormAlias)
        If _Form IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_Form.Configuration) Then
            LorvavexFormContainer.FormId = _Form.FormId
            LorvavexFormContainer.FormVersion = _Form.Version
            If Not String.IsNullOrWhiteSpace(ModuleConfig.SelectedDIVs) Then
                Dim _ListOfContainers As IEnumerable(Of ControlConfig) = Engine.Configuration.ConfigurationManager.GetSelectableDIVS(_Form)
                ' SelectedDIVs is a semicolon list matched without regard to case. For example,
                ' "Header;Main;" gives {"header","main"}, so a selectable section "Footer" ends up
                ' in HiddenSections. A blank list hides nothing.
                Dim _DIVS = ModuleConfig.SelectedDIVs.Split(";"c).Where(Function(d) Not String.IsNullOrWhiteSpace(d)).Select(Function(d) d.ToLower)
                LorvavexFormContainer.HiddenSections = _ListOfContainers.Where(Function(d) Not _DIVS.Contains(d.Identifier.ToLower)).Select(Function(d) d.Identifier).ToList
            End If
        Else
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning,
                         "Lorvavex.Portal.FormControl",
                         $"The form {ModuleConfig.FormAlias} does not havbe a published version!",
                         EventCodes.Generic,
                         Nothing)
            Me.Visible = False
            Exit Sub
        End If
        ' A GUID takes precedence over the numeric id. With no GUID, 42 edits item 42, -42 opens
        ' item 42 disabled, and 0 leaves FormItemId unset so a new item is entered.
        If String.IsNullOrWhiteSpace(FormItemGUID) Then
            If FormItemId > 0 Then
                LorvavexFormContainer.FormItemId = FormItemId
            ElseIf FormItemId < 0 Then
                LorvavexFormContainer.FormItemId = -1 * FormItemId
                LorvavexFormContainer.Enabled = False
            End If
        Else
            Dim _Frm As Objects.PublishedForm = Management.PublishedForm.GetLastPublished(ModuleConfig.FormAlias)
            ' The GUID is resolved against the latest published form id and version to get the
            ' numeric item id the container needs.
            Dim _FrmData As IFormsDataObject = New DataManager(_Frm.FormId, _Frm.Version).GetInfobyGUID(FormItemGUID)
            LorvavexFormContainer.FormItemId = _FrmData.Id
        End If
        ' Called last, once alias, id, version, hidden sections and item id have all been set.
        LorvavexFormContainer.Initialize()
    End Sub

    ''' <summary>
    ''' Hides and clears the container so the saved form is not rendered again, then runs the
    ''' actions.
    ''' </summary>
    Private Sub FormControlDataSaved(formData As IFormsDataObject, isPartial As Boolean)
        LorvavexFormContainer.FormId = 0
        LorvavexFormContainer.FormAlias = Nothing
        LorvavexFormContainer.Enabled = False
        LorvavexFormContainer.Visible = False
        FormURL = DrataVia.ValdaRex.Management.PortalPage.GetURL(DrataVia.ValdaRex.Management.Settings.Request.CurrentPage.Id)
        If ModuleConfig?.Actions?.Any Then

            'Pending actions mode
            Try
                ' Actions run in ascending Order. For orders 1 (inline), 2 (with execution
                ' control) and 3 (inline), action 1 runs here and the pending list becomes [2, 3],
                ' since it takes every action whose Order is at least the current one.
                For Each _Action In ModuleConfig.Actions.Select(Function(a) a).OrderBy(Function(a) a.Order).ToList
                    Try
                        Dim _Provider = FormActions.GetProvider(_Action.ModuleIdentifier)

                        If String.IsNullOrWhiteSpace(_Provider.ExecutionControl) Then
                            'sequential mode
                            LoadedCFGControlPath = $"/WFContent/Modules/LorvavexForms/Modules/{_Provider.ConfigControl}"
                            LoadedCFGControlId = $"{_Provider.Identifier}_{_Action.Order}"
                            Dim _execMod As IActionExecutionModule = DirectCast(Page.LoadControl(LoadedCFGControlPath), IActionExecutionModule)
                            DirectCast(_execMod, UserControl).ID = LoadedCFGControlId
                            _execMod.Execute(formData, isPartial, _Action.Configuration, Page, _Action.Identifier)
                            LoadedCFGControlPath = String.Empty
                            LoadedCFGControlId = String.Empty
                        Else
                            'asyncronous mode
                            LoadedCFGControlPath = String.Empty
                            LoadedCFGControlId = String.Empty
                            PendingActions = New PendingActionDefs With {
                                .FormData = formData,
                                .IsPartial = isPartial,
                                .Actions = (From a In ModuleConfig.Actions Where a.Order >= _Action.Order Select a).OrderBy(Function(a) a.Order).ToList
                            }
                            ' ProcessPendingActions takes over from here, so the loop must stop
                            ' and not run the later actions a second time.
                            ProcessPendingActions()
                            Exit Sub
                        End If
                    Catch ex As Exception
                        ' Any failure abandons the remaining actions, logs an error event and
                        ' shows the error text on the close panel.
                        LoadedCFGControlPath = String.Empty
                        LoadedCFGControlId = String.Empty
                        DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Forms.PageModule.FormControlDataSaved", ex.ToString, EventCodes.Generic, Nothing)
                        ShowClose(True)
                        Exit Sub
                    End Try
                Next
            Finally

            End Try
        End If

        'No more actions...
        If PendingActions Is Nothing Then
            ' Reached only when no action handed control to a pending list, including the case of
            ' no configured actions at all.
            ShowClose()
        End If
    End Sub


    Private Sub ShowClose(Optional ByVal isError As Boolean = False)
        ' Removes any action control so that only the message panel and its button remain. The
        ' glossary key depends on isError.
        phActions.Controls.Clear()
        phActions.Visible = False
        pnlClose.Visible = True
        If isError Then
            lblClose.Text = Lorvavex.Forms.Management.MngGlossary.GetText("erractions")
        Else
            lblClose.Text = Lorvavex.Forms.Management.MngGlossary.GetText("datasaved")
        End If
        btnClose.Text = Lorvavex.Forms.Management.MngGlossary.GetText("B1")
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' FormURL was stored during the save, so this works on the later postback raised by the
        ' button.
        Response.Redirect(FormURL)
    End Sub

    Private Sub ProcessPendingActions()
        If PendingActions.Actions?.Any Then 'Usless check, jus in case
            ' ToList iterates a copy, which allows inline actions to be removed from
            ' PendingActions.Actions inside the loop.
            For Each _Action In PendingActions.Actions.ToList
                Try
                    phActions.Controls.Clear()
                    Dim _Provider = FormActions.GetProvider(_Action.ModuleIdentifier)
                    LoadedCFGControlId = $"{_Provider.Identifier}_{_Action.Order}"


                    If String.IsNullOrWhiteSpace(_Provider.ExecutionControl) Then
                        'sequential mode
                        LoadedCFGControlPath = $"/WFContent/Modules/LorvavexForms/Modules/{_Provider.ConfigControl}"
                        Dim _execMod As IActionExecutionModule = DirectCast(Page.LoadControl(LoadedCFGControlPath), IActionExecutionModule)
                        DirectCast(_execMod, UserControl).ID = LoadedCFGControlId
                        _execMod.Execute(PendingActions.FormData, PendingActions.IsPartial, _Action.Configuration, Page, _Action.Identifier)
                        LoadedCFGControlPath = String.Empty
                        LoadedCFGControlId = String.Empty
                        ' Only inline actions are removed here. An action with an execution
                        ' control stays in the list until ActionExecReturn removes it.
                        PendingActions.Actions.Remove(_Action)

                    Else
                        'asyncronous mode
                        LoadedCFGControlPath = $"/WFContent/Modules/LorvavexForms/Modules/{_Provider.ExecutionControl}"
                        Dim _execMod As IActionExecutionModule = DirectCast(Page.LoadControl(LoadedCFGControlPath), IActionExecutionModule)
                        DirectCast(_execMod, UserControl).ID = LoadedCFGControlId
                        phActions.Controls.Add(_execMod)
                        _execMod.Execute(PendingActions.FormData, PendingActions.IsPartial, _Action.Configuration, Page, _Action.Identifier)
                        ' Stops and waits for the control to report back through ActionExecReturn.
                        ' Later actions stay pending.
                        Exit For
                    End If
                Catch ex As Exception
                    LoadedCFGControlPath = String.Empty
                    LoadedCFGControlId = String.Empty
                    ' Logged as a warning here, whereas the same failure in FormControlDataSaved
                    ' is logged as an error. Both paths show the error panel.
                    DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "Forms.PageModule.ProcessPendingActions", ex.ToString, EventCodes.Generic, Nothing)
                    ShowClose(True)
                    Exit Sub
                End Try
            Next
        End If

        ' Empty means the loop finished without leaving a waiting control. The browser is then
        ' redirected to FormURL after 1000 ms, and no close panel is shown on this path.
        If String.IsNullOrWhiteSpace(LoadedCFGControlPath) Then
            'No more actions (or there were none)
            Page.ClientScript.RegisterStartupScript(GetType(String), "REDIRECTPAGE", $"setTimeout(function(){{window.location.href=""{FormURL}"";}},1000);", True)
        End If

    End Sub

    Private Sub LoadActionControl()
        If Not String.IsNullOrWhiteSpace(LoadedCFGControlPath) Then
            ' Uses the same ID as when the control was first added, so that its state and events
            ' line up on the postback.
            Dim _Ctrl As UserControl = CType(Page.LoadControl(LoadedCFGControlPath), UserControl)
            _Ctrl.ID = LoadedCFGControlId
            phActions.Controls.Clear()
            phActions.Controls.Add(_Ctrl)
        End If
    End Sub

    ''' <summary>
    ''' Called by a waiting action control once it has finished.
    ''' </summary>
    Public Sub ActionExecReturn(identifier As String) Implements IActionExecutionController.ActionExecReturn
        LoadedCFGControlPath = String.Empty
        LoadedCFGControlId = String.Empty
        Dim _pendingActions = PendingActions
        With _pendingActions
            ' The identifier is matched without regard to case. First throws if no pending action
            ' has that identifier.
            Dim _act = (From _t In .Actions Where _t.Identifier.Equals(identifier, StringComparison.OrdinalIgnoreCase) Select _t).First
            .Actions.Remove(_act)
        End With
        ' Writes the changed definitions back to ViewState before continuing with the remaining
        ' actions.
        PendingActions = _pendingActions
        ProcessPendingActions()
    End Sub


End Class
